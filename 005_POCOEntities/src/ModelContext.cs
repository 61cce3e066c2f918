/*
 * Exposes an Entity Framework ObjectContext over the ModelContext entity container, with one typed
 * ObjectSet property per entity set. Each of the three constructors passes a connection source and
 * the container name to the base ObjectContext, then turns lazy loading on, so an instance behaves
 * the same whichever constructor built it. Each set property creates its ObjectSet on first read
 * by passing the entity set name as a string to CreateObjectSet. It keeps that set in a private
 * field and returns the same instance on later reads. Queries, added objects and change tracking
 * all go through one context instance, so every set taken from it shares its connection and its
 * tracked state.
 */
using System.Data.Objects;
using System.Data.EntityClient;
namespace POCO_Entities
{
    public partial class ModelContext : ObjectContext
    {
        /// <summary>
        /// Uses the name= form, so the entity connection string is read from the application
        /// configuration entry called ModelContext instead of being given inline. If no such entry
        /// exists, the base context cannot build its connection.
        /// </summary>
        public const string ConnectionString = "name=ModelContext";
        /// <summary>
        /// Passed to every base constructor as the default container name. This lets the
        /// CreateObjectSet calls below name a set such as "Inspections" without prefixing it with
        /// the container. It must match the container name in the model metadata.
        /// </summary>
        public const string ContainerName = "ModelContext";

        /// <summary>
        /// Relies on the configuration entry named by ConnectionString, so it suits code that runs
        /// with that entry in place.
        /// </summary>
        public ModelContext()
            : base(ConnectionString, ContainerName)
        {
            // Set in each constructor because each one runs only its own body after the base call.
            // Dropping it from one constructor would leave contexts built that way at the base
            // context's own lazy loading setting.
            this.ContextOptions.LazyLoadingEnabled = true;
        }

        /// <summary>
        /// Takes a full entity connection string, or a name= reference to another entry, from the
        /// caller; only the container name stays fixed.
        /// </summary>
        public ModelContext(string connectionString)
            : base(connectionString, ContainerName)
        {
            // Repeated here for the same reason as in the parameterless constructor: without it
            // this path would differ in lazy loading behaviour.
            this.ContextOptions.LazyLoadingEnabled = true;
        }

        /// <summary>
        /// Builds the context on a caller-supplied EntityConnection. That connection's metadata
        /// must contain the ModelContext container, or set lookups by name will fail.
        /// </summary>
        public ModelContext(EntityConnection connection)
            : base(connection, ContainerName)
        {
            // Keeps lazy loading consistent with the other two constructors.
            this.ContextOptions.LazyLoadingEnabled = true;
        }


        public ObjectSet<POCO_Entities.Inspection> Inspections
        {
            // On the first read _inspections is null, so CreateObjectSet builds the set and the
            // assignment stores it; the value of the whole expression is that stored set. On a
            // second read the field is non-null and is returned at once, so both reads give the
            // same ObjectSet instance. Every property below follows this pattern.
            get { return _inspections  ?? (_inspections = CreateObjectSet<POCO_Entities.Inspection>("Inspections")); }
        }

        public ObjectSet<POCO_Entities.Inspector> Inspectors
        {
            // Only the string argument ties this property to the model. Renaming the property or
            // the field leaves the mapping intact, but changing the string changes which entity
            // set is looked up.
            get { return _inspectors  ?? (_inspectors = CreateObjectSet<POCO_Entities.Inspector>("Inspectors")); }
        }

        public ObjectSet<POCO_Entities.Customer> Customers
        {
            // An ObjectSet supports LINQ queries as well as AddObject, Attach and DeleteObject.
            // Changes made through it reach the database only when SaveChanges is called on this
            // context.
            get { return _customers  ?? (_customers = CreateObjectSet<POCO_Entities.Customer>("Customers")); }
        }

        public ObjectSet<POCO_Entities.Payment> Payments
        {
            // Reading this property only builds or returns the cached set. A query written against
            // it runs against the database when it is enumerated, not when the property is read.
            get { return _payments  ?? (_payments = CreateObjectSet<POCO_Entities.Payment>("Payments")); }
        }

        public ObjectSet<POCO_Entities.CALLENIX922Data_notCurrentlyUsed> CALLENIX922Data_notCurrentlyUsed
        {
            // Property, field, element type and set name all share one spelling here. The string
            // passed to CreateObjectSet is the part that must match the model's entity set name.
            get { return _calleNix922Data_notCurrentlyUsed  ?? (_calleNix922Data_notCurrentlyUsed = CreateObjectSet<POCO_Entities.CALLENIX922Data_notCurrentlyUsed>("CALLENIX922Data_notCurrentlyUsed")); }
        }

        public ObjectSet<POCO_Entities.ServicePoint> ServicePoints
        {
            get { return _servicePoints  ?? (_servicePoints = CreateObjectSet<POCO_Entities.ServicePoint>("ServicePoints")); }
        }

        public ObjectSet<POCO_Entities.Consignee> Consignees
        {
            get { return _consignees  ?? (_consignees = CreateObjectSet<POCO_Entities.Consignee>("Consignees")); }
        }

        public ObjectSet<POCO_Entities.GrainCarrier> GrainCarriers
        {
            get { return _grainCarriers  ?? (_grainCarriers = CreateObjectSet<POCO_Entities.GrainCarrier>("GrainCarriers")); }
        }

        public ObjectSet<POCO_Entities.ResultSentLog> ResultSentLogs
        {
            get { return _resultSentLogs  ?? (_resultSentLogs = CreateObjectSet<POCO_Entities.ResultSentLog>("ResultSentLogs")); }
        }

        public ObjectSet<POCO_Entities.User> Users
        {
            // With lazy loading on, reading a navigation property on an entity returned from this
            // or any other set can issue a further query. That query needs this context to still
            // be undisposed.
            get { return _users  ?? (_users = CreateObjectSet<POCO_Entities.User>("Users")); }
        }

        public ObjectSet<POCO_Entities.RightsDefinition> RightsDefinitions
        {
            get { return _rightsDefinitions  ?? (_rightsDefinitions = CreateObjectSet<POCO_Entities.RightsDefinition>("RightsDefinitions")); }
        }

        public ObjectSet<POCO_Entities.UserRight> UserRights
        {
            get { return _userRights  ?? (_userRights = CreateObjectSet<POCO_Entities.UserRight>("UserRights")); }
        }

        public ObjectSet<POCO_Entities.IDWStat> IDWStats
        {
            get { return _iDWStats  ?? (_iDWStats = CreateObjectSet<POCO_Entities.IDWStat>("IDWStats")); }
        }

        public ObjectSet<POCO_Entities.CustomerConfig> CustomerConfigs
        {
            get { return _customerConfigs  ?? (_customerConfigs = CreateObjectSet<POCO_Entities.CustomerConfig>("CustomerConfigs")); }
        }

        public ObjectSet<POCO_Entities.GrainBillingCode> GrainBillingCodes
        {
            get { return _grainBillingCodes  ?? (_grainBillingCodes = CreateObjectSet<POCO_Entities.GrainBillingCode>("GrainBillingCodes")); }
        }

        public ObjectSet<POCO_Entities.FeeDefinition> FeeDefinitions
        {
            get { return _feeDefinitions  ?? (_feeDefinitions = CreateObjectSet<POCO_Entities.FeeDefinition>("FeeDefinitions")); }
        }

        public ObjectSet<POCO_Entities.InspectionCompany> InspectionCompanies
        {
            get { return _inspectionCompanies  ?? (_inspectionCompanies = CreateObjectSet<POCO_Entities.InspectionCompany>("InspectionCompanies")); }
        }

        public ObjectSet<POCO_Entities.Product> Products
        {
            get { return _products  ?? (_products = CreateObjectSet<POCO_Entities.Product>("Products")); }
        }

        public ObjectSet<POCO_Entities.Commodity> Commodities
        {
            get { return _commodities  ?? (_commodities = CreateObjectSet<POCO_Entities.Commodity>("Commodities")); }
        }

        public ObjectSet<POCO_Entities.Class> Classes
        {
            get { return _classes  ?? (_classes = CreateObjectSet<POCO_Entities.Class>("Classes")); }
        }

        public ObjectSet<POCO_Entities.Subclass> Subclasses
        {
            get { return _subclasses  ?? (_subclasses = CreateObjectSet<POCO_Entities.Subclass>("Subclasses")); }
        }

        public ObjectSet<POCO_Entities.ACCAbbreviation> ACCAbbreviations
        {
            get { return _aCCAbbreviations  ?? (_aCCAbbreviations = CreateObjectSet<POCO_Entities.ACCAbbreviation>("ACCAbbreviations")); }
        }

        public ObjectSet<POCO_Entities.CommodityAnalyticalFactor> CommodityAnalyticalFactors
        {
            get { return _commodityAnalyticalFactors  ?? (_commodityAnalyticalFactors = CreateObjectSet<POCO_Entities.CommodityAnalyticalFactor>("CommodityAnalyticalFactors")); }
        }

        public ObjectSet<POCO_Entities.Limit> Limits
        {
            // The string must name an entity set whose element type is Limit. A wrong name or type
            // makes CreateObjectSet throw on the first read of this property, not when the context
            // is constructed, because the set is created lazily.
            get { return _limits  ?? (_limits = CreateObjectSet<POCO_Entities.Limit>("Limits")); }
        }

        public ObjectSet<POCO_Entities.Factor> Factors
        {
            get { return _factors  ?? (_factors = CreateObjectSet<POCO_Entities.Factor>("Factors")); }
        }

        public ObjectSet<POCO_Entities.ServiceType> ServiceTypes
        {
            get { return _serviceTypes  ?? (_serviceTypes = CreateObjectSet<POCO_Entities.ServiceType>("ServiceTypes")); }
        }

        public ObjectSet<POCO_Entities.InspectionFactorData> InspectionFactorDatas
        {
            get { return _inspectionFactorDatas  ?? (_inspectionFactorDatas = CreateObjectSet<POCO_Entities.InspectionFactorData>("InspectionFactorDatas")); }
        }

        public ObjectSet<POCO_Entities.CompanyCarrierSampleMethod> CompanyCarrierSampleMethods
        {
            get { return _companyCarrierSampleMethods  ?? (_companyCarrierSampleMethods = CreateObjectSet<POCO_Entities.CompanyCarrierSampleMethod>("CompanyCarrierSampleMethods")); }
        }

        public ObjectSet<POCO_Entities.SampleMethod> SampleMethods
        {
            get { return _sampleMethods  ?? (_sampleMethods = CreateObjectSet<POCO_Entities.SampleMethod>("SampleMethods")); }
        }

        public ObjectSet<POCO_Entities.CertificateType> CertificateTypes
        {
            get { return _certificateTypes  ?? (_certificateTypes = CreateObjectSet<POCO_Entities.CertificateType>("CertificateTypes")); }
        }

        public ObjectSet<POCO_Entities.InspectionRemarksSpecialGrades> InspectionRemarksSpecialGrades
        {
            get { return _inspectionRemarksSpecialGrades  ?? (_inspectionRemarksSpecialGrades = CreateObjectSet<POCO_Entities.InspectionRemarksSpecialGrades>("InspectionRemarksSpecialGrades")); }
        }

        public ObjectSet<POCO_Entities.CertificateTypeServiceType> CertificateTypeServiceTypes
        {
            get { return _certificateTypeServiceTypes  ?? (_certificateTypeServiceTypes = CreateObjectSet<POCO_Entities.CertificateTypeServiceType>("CertificateTypeServiceTypes")); }
        }

        public ObjectSet<POCO_Entities.InspectionCompanyConfig> InspectionCompanyConfigs
        {
            get { return _inspectionCompanyConfigs  ?? (_inspectionCompanyConfigs = CreateObjectSet<POCO_Entities.InspectionCompanyConfig>("InspectionCompanyConfigs")); }
        }

        public ObjectSet<POCO_Entities.RemarkKeyword> RemarkKeywords
        {
            get { return _remarkKeywords  ?? (_remarkKeywords = CreateObjectSet<POCO_Entities.RemarkKeyword>("RemarkKeywords")); }
        }

        public ObjectSet<POCO_Entities.InspectionType> InspectionTypes
        {
            get { return _inspectionTypes  ?? (_inspectionTypes = CreateObjectSet<POCO_Entities.InspectionType>("InspectionTypes")); }
        }

        public ObjectSet<POCO_Entities.SalesTax> SalesTaxes
        {
            get { return _salesTaxes  ?? (_salesTaxes = CreateObjectSet<POCO_Entities.SalesTax>("SalesTaxes")); }
        }

        public ObjectSet<POCO_Entities.Invoice> Invoices
        {
            // Entities read through different sets of the same context are tracked together. A
            // single SaveChanges call therefore writes pending changes to, for example, an Invoice
            // and its InvoiceLineItems at once.
            get { return _invoices  ?? (_invoices = CreateObjectSet<POCO_Entities.Invoice>("Invoices")); }
        }

        public ObjectSet<POCO_Entities.InvoiceLineItem> InvoiceLineItems
        {
            get { return _invoiceLineItems  ?? (_invoiceLineItems = CreateObjectSet<POCO_Entities.InvoiceLineItem>("InvoiceLineItems")); }
        }

        public ObjectSet<POCO_Entities.FeeCondition> FeeConditions
        {
            get { return _feeConditions  ?? (_feeConditions = CreateObjectSet<POCO_Entities.FeeCondition>("FeeConditions")); }
        }

        public ObjectSet<POCO_Entities.FeeAction> FeeActions
        {
            get { return _feeActions  ?? (_feeActions = CreateObjectSet<POCO_Entities.FeeAction>("FeeActions")); }
        }

        public ObjectSet<POCO_Entities.ExportCountry> ExportCountries
        {
            get { return _exportCountries  ?? (_exportCountries = CreateObjectSet<POCO_Entities.ExportCountry>("ExportCountries")); }
        }

        public ObjectSet<POCO_Entities.Shortcuts> Shortcuts
        {
            get { return _shortcuts  ?? (_shortcuts = CreateObjectSet<POCO_Entities.Shortcuts>("Shortcuts")); }
        }

        public ObjectSet<POCO_Entities.Statement> Statements
        {
            get { return _statements  ?? (_statements = CreateObjectSet<POCO_Entities.Statement>("Statements")); }
        }

        public ObjectSet<POCO_Entities.ConsigneeResultSentLog> ConsigneeResultSentLogs
        {
            get { return _consigneeResultSentLogs  ?? (_consigneeResultSentLogs = CreateObjectSet<POCO_Entities.ConsigneeResultSentLog>("ConsigneeResultSentLogs")); }
        }

        public ObjectSet<POCO_Entities.Grade> Grades
        {
            get { return _grades  ?? (_grades = CreateObjectSet<POCO_Entities.Grade>("Grades")); }
        }

        public ObjectSet<POCO_Entities.News> News
        {
            // The set name is "News", the same as the element type name. CreateObjectSet uses the
            // string exactly as given and does not derive plural names from types, so no plural
            // form is expected.
            get { return _news  ?? (_news = CreateObjectSet<POCO_Entities.News>("News")); }
        }

        public ObjectSet<POCO_Entities.AflatoxinRemarks> AflatoxinRemarks
        {
            get { return _aflatoxinRemarks  ?? (_aflatoxinRemarks = CreateObjectSet<POCO_Entities.AflatoxinRemarks>("AflatoxinRemarks")); }
        }

        public ObjectSet<POCO_Entities.CertificateNotification> CertificateNotifications
        {
            get { return _certificateNotifications  ?? (_certificateNotifications = CreateObjectSet<POCO_Entities.CertificateNotification>("CertificateNotifications")); }
        }

        public ObjectSet<POCO_Entities.ActiveSession> ActiveSessions
        {
            // Each context instance has its own cache fields. Two ModelContext objects therefore
            // give separate ObjectSet instances and separate change tracking for the same set.
            get { return _activeSessions  ?? (_activeSessions = CreateObjectSet<POCO_Entities.ActiveSession>("ActiveSessions")); }
        }

        public ObjectSet<POCO_Entities.GIGUser> GIGUsers
        {
            get { return _gIGUsers  ?? (_gIGUsers = CreateObjectSet<POCO_Entities.GIGUser>("GIGUsers")); }
        }

        public ObjectSet<POCO_Entities.GIGMember> GIGMembers
        {
            get { return _gIGMembers  ?? (_gIGMembers = CreateObjectSet<POCO_Entities.GIGMember>("GIGMembers")); }
        }

        public ObjectSet<POCO_Entities.VomitoxinRemarks> VomitoxinRemarks
        {
            get { return _vomitoxinRemarks  ?? (_vomitoxinRemarks = CreateObjectSet<POCO_Entities.VomitoxinRemarks>("VomitoxinRemarks")); }
        }

        public ObjectSet<POCO_Entities.EmailStatement> EmailStatements
        {
            get { return _emailStatements  ?? (_emailStatements = CreateObjectSet<POCO_Entities.EmailStatement>("EmailStatements")); }
        }

        public ObjectSet<POCO_Entities.InspectionCompanyRight> InspectionCompanyRights
        {
            get { return _inspectionCompanyRights  ?? (_inspectionCompanyRights = CreateObjectSet<POCO_Entities.InspectionCompanyRight>("InspectionCompanyRights")); }
        }

        public ObjectSet<POCO_Entities.ConsigneeConfig> ConsigneeConfigs
        {
            get { return _consigneeConfigs  ?? (_consigneeConfigs = CreateObjectSet<POCO_Entities.ConsigneeConfig>("ConsigneeConfigs")); }
        }

        /// <summary>
        /// The set name "CertNumberNDGIs" is what CreateObjectSet looks up in the model, while
        /// CertNumberBRIROTOR is only the element type. The string has to keep matching the model's
        /// set name even if the property or the type is renamed.
        /// </summary>
        public ObjectSet<POCO_Entities.CertNumberBRIROTOR> CertNumberNDGIs
        {
            get { return _certNumberNDGIs  ?? (_certNumberNDGIs = CreateObjectSet<POCO_Entities.CertNumberBRIROTOR>("CertNumberNDGIs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberABER> CertNumberABERs
        {
            // Each CertNumber set here is typed to its own element class, and no shared base type
            // is declared for them in this class. Code that picks one must therefore name the
            // matching property.
            get { return _certNumberABERs  ?? (_certNumberABERs = CreateObjectSet<POCO_Entities.CertNumberABER>("CertNumberABERs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberAMAR> CertNumberAMARs
        {
            get { return _certNumberAMARs  ?? (_certNumberAMARs = CreateObjectSet<POCO_Entities.CertNumberAMAR>("CertNumberAMARs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberCHAMP> CertNumberCHAMPs
        {
            get { return _certNumberCHAMPs  ?? (_certNumberCHAMPs = CreateObjectSet<POCO_Entities.CertNumberCHAMP>("CertNumberCHAMPs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberVELTALIN> CertNumberCIOWAs
        {
            // As with CertNumberNDGIs, the element type CertNumberVELTALIN differs from the set
            // name. The set is found through the string "CertNumberCIOWAs" alone.
            get { return _certNumberCIOWAs  ?? (_certNumberCIOWAs = CreateObjectSet<POCO_Entities.CertNumberVELTALIN>("CertNumberCIOWAs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberENID> CertNumberENIDs
        {
            get { return _certNumberENIDs  ?? (_certNumberENIDs = CreateObjectSet<POCO_Entities.CertNumberENID>("CertNumberENIDs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberFARW> CertNumberFARWs
        {
            get { return _certNumberFARWs  ?? (_certNumberFARWs = CreateObjectSet<POCO_Entities.CertNumberFARW>("CertNumberFARWs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberFREM> CertNumberFREMs
        {
            get { return _certNumberFREMs  ?? (_certNumberFREMs = CreateObjectSet<POCO_Entities.CertNumberFREM>("CertNumberFREMs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberHAST> CertNumberHASTs
        {
            get { return _certNumberHASTs  ?? (_certNumberHASTs = CreateObjectSet<POCO_Entities.CertNumberHAST>("CertNumberHASTs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberIDAHO> CertNumberIDAHOs
        {
            get { return _certNumberIDAHOs  ?? (_certNumberIDAHOs = CreateObjectSet<POCO_Entities.CertNumberIDAHO>("CertNumberIDAHOs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberIOGI> CertNumberIOGIs
        {
            get { return _certNumberIOGIs  ?? (_certNumberIOGIs = CreateObjectSet<POCO_Entities.CertNumberIOGI>("CertNumberIOGIs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberJAME> CertNumberJAMEs
        {
            get { return _certNumberJAMEs  ?? (_certNumberJAMEs = CreateObjectSet<POCO_Entities.CertNumberJAME>("CertNumberJAMEs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberKEOK> CertNumberKEOKs
        {
            get { return _certNumberKEOKs  ?? (_certNumberKEOKs = CreateObjectSet<POCO_Entities.CertNumberKEOK>("CertNumberKEOKs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberLINC> CertNumberLINCs
        {
            get { return _certNumberLINCs  ?? (_certNumberLINCs = CreateObjectSet<POCO_Entities.CertNumberLINC>("CertNumberLINCs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberMINOT> CertNumberMINOTs
        {
            get { return _certNumberMINOTs  ?? (_certNumberMINOTs = CreateObjectSet<POCO_Entities.CertNumberMINOT>("CertNumberMINOTs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberNPGI> CertNumberNPGIs
        {
            get { return _certNumberNPGIs  ?? (_certNumberNPGIs = CreateObjectSet<POCO_Entities.CertNumberNPGI>("CertNumberNPGIs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberOMAHA> CertNumberOMAHAs
        {
            get { return _certNumberOMAHAs  ?? (_certNumberOMAHAs = CreateObjectSet<POCO_Entities.CertNumberOMAHA>("CertNumberOMAHAs")); }
        }

        public ObjectSet<POCO_Entities.CertNumberSPRNG> CertNumberSPRNGs
        {
            get { return _certNumberSPRNGs  ?? (_certNumberSPRNGs = CreateObjectSet<POCO_Entities.CertNumberSPRNG>("CertNumberSPRNGs")); }
        }

        public ObjectSet<POCO_Entities.CALLENIX922AdditionalItem> CALLENIX922AdditionalItem
        {
            // Here the set name is singular and equals the property name, unlike most sets in this
            // class. The string still has to equal the model's set name exactly.
            get { return _calleNix922AdditionalItem  ?? (_calleNix922AdditionalItem = CreateObjectSet<POCO_Entities.CALLENIX922AdditionalItem>("CALLENIX922AdditionalItem")); }
        }

        public ObjectSet<POCO_Entities.WebCertificateNotification> WebCertificateNotifications
        {
            // A new entity set needs a property of this shape plus a backing field below, with the
            // string matching the model's set name.
            get { return _webCertificateNotifications  ?? (_webCertificateNotifications = CreateObjectSet<POCO_Entities.WebCertificateNotification>("WebCertificateNotifications")); }
        }

        /// <summary>
        /// Cache fields for the properties above, one per set. Each stays null until its property
        /// is first read and is assigned nowhere else in this declaration, so each cached set lives
        /// as long as the context that created it.
        /// </summary>
        private ObjectSet<POCO_Entities.Inspection> _inspections;
        private ObjectSet<POCO_Entities.Inspector> _inspectors;
        private ObjectSet<POCO_Entities.Customer> _customers;
        private ObjectSet<POCO_Entities.Payment> _payments;
        private ObjectSet<POCO_Entities.CALLENIX922Data_notCurrentlyUsed> _calleNix922Data_notCurrentlyUsed;
        private ObjectSet<POCO_Entities.ServicePoint> _servicePoints;
        private ObjectSet<POCO_Entities.Consignee> _consignees;
        private ObjectSet<POCO_Entities.GrainCarrier> _grainCarriers;
        private ObjectSet<POCO_Entities.ResultSentLog> _resultSentLogs;
        private ObjectSet<POCO_Entities.User> _users;
        private ObjectSet<POCO_Entities.RightsDefinition> _rightsDefinitions;
        private ObjectSet<POCO_Entities.UserRight> _userRights;
        private ObjectSet<POCO_Entities.IDWStat> _iDWStats;
        private ObjectSet<POCO_Entities.CustomerConfig> _customerConfigs;
        private ObjectSet<POCO_Entities.GrainBillingCode> _grainBillingCodes;
        private ObjectSet<POCO_Entities.FeeDefinition> _feeDefinitions;
        private ObjectSet<POCO_Entities.InspectionCompany> _inspectionCompanies;
        private ObjectSet<POCO_Entities.Product> _products;
        private ObjectSet<POCO_Entities.Commodity> _commodities;
        private ObjectSet<POCO_Entities.Class> _classes;
        private ObjectSet<POCO_Entities.Subclass> _subclasses;
        private ObjectSet<POCO_Entities.ACCAbbreviation> _aCCAbbreviations;
        private ObjectSet<POCO_Entities.CommodityAnalyticalFactor> _commodityAnalyticalFactors;
        private ObjectSet<POCO_Entities.Limit> _limits;
        private ObjectSet<POCO_Entities.Factor> _factors;
        private ObjectSet<POCO_Entities.ServiceType> _serviceTypes;
        private ObjectSet<POCO_Entities.InspectionFactorData> _inspectionFactorDatas;
        private ObjectSet<POCO_Entities.CompanyCarrierSampleMethod> _companyCarrierSampleMethods;
        private ObjectSet<POCO_Entities.SampleMethod> _sampleMethods;
        private ObjectSet<POCO_Entities.CertificateType> _certificateTypes;
        private ObjectSet<POCO_Entities.InspectionRemarksSpecialGrades> _inspectionRemarksSpecialGrades;
        private ObjectSet<POCO_Entities.CertificateTypeServiceType> _certificateTypeServiceTypes;
        private ObjectSet<POCO_Entities.InspectionCompanyConfig> _inspectionCompanyConfigs;
        private ObjectSet<POCO_Entities.RemarkKeyword> _remarkKeywords;
        private ObjectSet<POCO_Entities.InspectionType> _inspectionTypes;
        private ObjectSet<POCO_Entities.SalesTax> _salesTaxes;
        private ObjectSet<POCO_Entities.Invoice> _invoices;
        private ObjectSet<POCO_Entities.InvoiceLineItem> _invoiceLineItems;
        private ObjectSet<POCO_Entities.FeeCondition> _feeConditions;
        private ObjectSet<POCO_Entities.FeeAction> _feeActions;
        private ObjectSet<POCO_Entities.ExportCountry> _exportCountries;
        private ObjectSet<POCO_Entities.Shortcuts> _shortcuts;
        private ObjectSet<POCO_Entities.Statement> _statements;
        private ObjectSet<POCO_Entities.ConsigneeResultSentLog> _consigneeResultSentLogs;
        private ObjectSet<POCO_Entities.Grade> _grades;
        private ObjectSet<POCO_Entities.News> _news;
        private ObjectSet<POCO_Entities.AflatoxinRemarks> _aflatoxinRemarks;
        private ObjectSet<POCO_Entities.CertificateNotification> _certificateNotifications;
        private ObjectSet<POCO_Entities.ActiveSession> _activeSessions;
        private ObjectSet<POCO_Entities.GIGUser> _gIGUsers;
        private ObjectSet<POCO_Entities.GIGMember> _gIGMembers;
        private ObjectSet<POCO_Entities.VomitoxinRemarks> _vomitoxinRemarks;
        private ObjectSet<POCO_Entities.EmailStatement> _emailStatements;
        private ObjectSet<POCO_Entities.InspectionCompanyRight> _inspectionCompanyRights;
        private ObjectSet<POCO_Entities.ConsigneeConfig> _consigneeConfigs;
        /// <summary>
        /// Named after the set it backs, CertNumberNDGIs, and not after its element type
        /// CertNumberBRIROTOR.
        /// </summary>
        private ObjectSet<POCO_Entities.CertNumberBRIROTOR> _certNumberNDGIs;
        private ObjectSet<POCO_Entities.CertNumberABER> _certNumberABERs;
        private ObjectSet<POCO_Entities.CertNumberAMAR> _certNumberAMARs;
        private ObjectSet<POCO_Entities.CertNumberCHAMP> _certNumberCHAMPs;
        /// <summary>
        /// Named after the CertNumberCIOWAs set it backs, while its element type is
        /// CertNumberVELTALIN.
        /// </summary>
        private ObjectSet<POCO_Entities.CertNumberVELTALIN> _certNumberCIOWAs;
        private ObjectSet<POCO_Entities.CertNumberENID> _certNumberENIDs;
        private ObjectSet<POCO_Entities.CertNumberFARW> _certNumberFARWs;
        private ObjectSet<POCO_Entities.CertNumberFREM> _certNumberFREMs;
        private ObjectSet<POCO_Entities.CertNumberHAST> _certNumberHASTs;
        private ObjectSet<POCO_Entities.CertNumberIDAHO> _certNumberIDAHOs;
        private ObjectSet<POCO_Entities.CertNumberIOGI> _certNumberIOGIs;
        private ObjectSet<POCO_Entities.CertNumberJAME> _certNumberJAMEs;
        private ObjectSet<POCO_Entities.CertNumberKEOK> _certNumberKEOKs;
        private ObjectSet<POCO_Entities.CertNumberLINC> _certNumberLINCs;
        private ObjectSet<POCO_Entities.CertNumberMINOT> _certNumberMINOTs;
        private ObjectSet<POCO_Entities.CertNumberNPGI> _certNumberNPGIs;
        private ObjectSet<POCO_Entities.CertNumberOMAHA> _certNumberOMAHAs;
        private ObjectSet<POCO_Entities.CertNumberSPRNG> _certNumberSPRNGs;
        /// <summary>
        /// Follows the property's singular set name, not the plural form most other fields use.
        /// </summary>
        private ObjectSet<POCO_Entities.CALLENIX922AdditionalItem> _calleNix922AdditionalItem;
        /// <summary>
        /// Stays null until WebCertificateNotifications is first read, like every other cache field
        /// here.
        /// </summary>
        private ObjectSet<POCO_Entities.WebCertificateNotification> _webCertificateNotifications;
    }

}
