/*
 * Models one inspection company as a serializable object that holds scalar settings and thirty
 * child collections, and keeps each collection in step with its children's InspectionCompany
 * back-reference. Each collection property returns a FixupCollection that is created on first
 * read, with a private handler attached to its CollectionChanged event. The property's setter
 * moves that handler from the old collection to the new one. When items are added, the handler
 * points them at this company. When items are removed, it clears their reference only if the
 * reference still points here. The link is therefore kept only for changes made through a
 * collection while this company holds it.
 */
#pragma warning disable 1591

namespace POCO_Entities
{
    using System;
    
    /// <summary>
    /// Marks the type for runtime serialization, which covers the private backing fields below as
    /// well as the auto-property values. A collection field still null at that point stays null and
    /// is filled by its getter on first read.
    /// </summary>
    [Serializable]
    public class InspectionCompany
    {
        /// <summary>
        /// Backing stores for the child collections. Each stays null until its property is first
        /// read or assigned. From then on it carries this company's matching Fixup handler on its
        /// CollectionChanged event, unless a caller assigns null through the setter, in which case
        /// the next read builds a new one.
        /// </summary>
        private FixupCollection<Inspector> _inspectors;
        private FixupCollection<ServicePoint> _servicePoints;
        private FixupCollection<CompanyCarrierSampleMethod> _companyCarrierSampleMethods;
        private FixupCollection<FeeDefinition> _feeDefinitions;
        private FixupCollection<RemarkKeyword> _remarkKeywords;
        private FixupCollection<Customer> _customers;
        private FixupCollection<User> _users;
        private FixupCollection<InspectionCompanyConfig> _inspectionCompanyConfigs;
        private FixupCollection<ActiveSession> _activeSessions;
        private FixupCollection<InspectionCompanyRight> _inspectionCompanyRights;
        private FixupCollection<ConsigneeConfig> _consigneeConfigs;
        private FixupCollection<Consignee> _consignees;
        private FixupCollection<CertNumberABER> _certNumberABERs;
        /// <summary>
        /// This field holds CertNumberBRIROTOR items although it, its property and its handler are
        /// named NDGIs. The members pair up by that name, so edits must keep the name and the
        /// element type together.
        /// </summary>
        private FixupCollection<CertNumberBRIROTOR> _certNumberNDGIs;
        private FixupCollection<CertNumberAMAR> _certNumberAMARs;
        private FixupCollection<CertNumberCHAMP> _certNumberCHAMPs;
        /// <summary>
        /// This field holds CertNumberVELTALIN items under the CIOWAs name, and its property and
        /// its handler use the same pairing.
        /// </summary>
        private FixupCollection<CertNumberVELTALIN> _certNumberCIOWAs;
        private FixupCollection<CertNumberENID> _certNumberENIDs;
        private FixupCollection<CertNumberFARW> _certNumberFARWs;
        private FixupCollection<CertNumberFREM> _certNumberFREMs;
        private FixupCollection<CertNumberHAST> _certNumberHASTs;
        private FixupCollection<CertNumberIDAHO> _certNumberIDAHOes;
        private FixupCollection<CertNumberIOGI> _certNumberIOGIs;
        private FixupCollection<CertNumberJAME> _certNumberJAMEs;
        private FixupCollection<CertNumberLINC> _certNumberLINCs;
        private FixupCollection<CertNumberKEOK> _certNumberKEOKs;
        private FixupCollection<CertNumberMINOT> _certNumberMINOTs;
        private FixupCollection<CertNumberNPGI> _certNumberNPGIs;
        private FixupCollection<CertNumberOMAHA> _certNumberOMAHAs;
        private FixupCollection<CertNumberSPRNG> _certNumberSPRNGs;
    
        /// <summary>
        /// Plain scalar values start here. Nothing in this class reads or writes them, and none of
        /// them takes part in the collection fixup below.
        /// </summary>
        public virtual int InspectionCompanyId { get; set; }
        public virtual string Phone { get; set; }
        public virtual string Fax { get; set; }
        public virtual string FieldOffice { get; set; }
        public virtual string IDWUsername { get; set; }
        public virtual string IDWPassword { get; set; }
        public virtual string StatementNumber { get; set; }
        public virtual string OfficialCertCopies { get; set; }
        public virtual string Email { get; set; }
        public virtual string StatementComment { get; set; }
        public virtual string Website { get; set; }
        public virtual string InvoiceNumber { get; set; }
        public virtual string ResultsFax { get; set; }
        public virtual string ResultsFaxReturn { get; set; }
        public virtual string ResultsEmailReturn { get; set; }
        /// <summary>
        /// Nullable counts, so a missing value (null) stays distinct from an explicit 0.
        /// </summary>
        public virtual Nullable<int> GIGLicenseCount { get; set; }
        public virtual Nullable<int> GIPLicenseCount { get; set; }
        /// <summary>
        /// Null means no statement date has been set. A non-null value is stored as given, and no
        /// time zone or kind is imposed here.
        /// </summary>
        public virtual Nullable<System.DateTime> DateOfLastStatement { get; set; }
        public virtual string StatementLegalComment { get; set; }
        public virtual string AflatoxinKit { get; set; }
        /// <summary>
        /// A nullable id kept separately from the ServicePoints collection. Nothing in this class
        /// keeps the two consistent with each other.
        /// </summary>
        public virtual Nullable<int> ServicePointId { get; set; }
        /// <summary>
        /// A non-nullable long, so a new instance starts at 0 rather than null.
        /// </summary>
        public virtual long FumKitThreshold { get; set; }
    
        /// <summary>
        /// Inspectors of this company. Reading never yields null, because a missing collection is
        /// created on demand. Assigning replaces the stored instance and rewires FixupInspectors.
        /// Items already inside an assigned collection are not touched, so their InspectionCompany
        /// is set only when they are later added through it.
        /// </summary>
        public virtual FixupCollection<Inspector> Inspectors
        {
            get
            {
                // This branch runs on the first read, and also on a read after null was assigned.
                // The handler is attached before the field is stored, so every later add or remove
                // on the new collection is observed.
                if (_inspectors == null)
                {
                    var newCollection = new FixupCollection<Inspector>();
                    newCollection.CollectionChanged += FixupInspectors;
                    _inspectors = newCollection;
                }
                return _inspectors;
            }
            set
            {
                // Assigning the instance already held skips the rewiring. Any other value,
                // including null, goes through it.
                if (!ReferenceEquals(_inspectors, value))
                {
                    var previousValue = _inspectors;
                    if (previousValue != null)
                    {
                        // Detaching the old collection matters. Without this step, later adds to a
                        // collection this company no longer holds would still point items at this
                        // company.
                        previousValue.CollectionChanged -= FixupInspectors;
                    }
                    // Storing null is allowed. The next read then replaces it with a fresh empty
                    // collection.
                    _inspectors = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInspectors;
                    }
                }
            }
        }
    
        /// <summary>
        /// Service points of this company, with the same lazy-create and rewire rules as
        /// Inspectors. Changes go to FixupServicePoints. Example: on a fresh instance,
        /// company.ServicePoints.Add(sp) first makes the getter create and subscribe a collection,
        /// and the add then sets sp.InspectionCompany to this company.
        /// </summary>
        public virtual FixupCollection<ServicePoint> ServicePoints
        {
            get
            {
                if (_servicePoints == null)
                {
                    var newCollection = new FixupCollection<ServicePoint>();
                    newCollection.CollectionChanged += FixupServicePoints;
                    _servicePoints = newCollection;
                }
                return _servicePoints;
            }
            set
            {
                // Example: assigning collection L twice in a row leaves exactly one subscription
                // on L, because the second assignment fails this test and does nothing.
                if (!ReferenceEquals(_servicePoints, value))
                {
                    var previousValue = _servicePoints;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupServicePoints;
                    }
                    // From here on, this company's handler follows the assigned collection. The
                    // old collection and its items are left as they are: items already in it still
                    // reference this company.
                    _servicePoints = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupServicePoints;
                    }
                }
            }
        }
    
        /// <summary>
        /// Sample method entries of this company. Suppose collection P is replaced by collection N.
        /// Items in P keep their InspectionCompany pointing here. Later edits to P reach no handler
        /// of this company, while edits to N do.
        /// </summary>
        public virtual FixupCollection<CompanyCarrierSampleMethod> CompanyCarrierSampleMethods
        {
            get
            {
                // The getter is the only place a missing collection is created. Code that writes
                // the backing field directly must attach FixupCompanyCarrierSampleMethods itself,
                // or adds will not set the back-reference.
                if (_companyCarrierSampleMethods == null)
                {
                    var newCollection = new FixupCollection<CompanyCarrierSampleMethod>();
                    newCollection.CollectionChanged += FixupCompanyCarrierSampleMethods;
                    _companyCarrierSampleMethods = newCollection;
                }
                return _companyCarrierSampleMethods;
            }
            set
            {
                if (!ReferenceEquals(_companyCarrierSampleMethods, value))
                {
                    var previousValue = _companyCarrierSampleMethods;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCompanyCarrierSampleMethods;
                    }
                    _companyCarrierSampleMethods = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCompanyCarrierSampleMethods;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fee definitions of this company. Setting null and then reading yields a different, empty
        /// instance. A caller that cached the earlier reference still holds the old collection,
        /// which no longer has this company's handler, so adds to it leave InspectionCompany
        /// untouched.
        /// </summary>
        public virtual FixupCollection<FeeDefinition> FeeDefinitions
        {
            get
            {
                if (_feeDefinitions == null)
                {
                    var newCollection = new FixupCollection<FeeDefinition>();
                    newCollection.CollectionChanged += FixupFeeDefinitions;
                    _feeDefinitions = newCollection;
                }
                return _feeDefinitions;
            }
            set
            {
                // A null-to-null assignment also fails this test, so it neither subscribes nor
                // unsubscribes anything.
                if (!ReferenceEquals(_feeDefinitions, value))
                {
                    var previousValue = _feeDefinitions;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupFeeDefinitions;
                    }
                    _feeDefinitions = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupFeeDefinitions;
                    }
                }
            }
        }
    
        /// <summary>
        /// Remark keywords of this company. The subscription is added when the getter creates a
        /// collection or the setter stores one, and removed only by the setter. A collection held
        /// here therefore stays subscribed for as long as this company holds it.
        /// </summary>
        public virtual FixupCollection<RemarkKeyword> RemarkKeywords
        {
            get
            {
                if (_remarkKeywords == null)
                {
                    var newCollection = new FixupCollection<RemarkKeyword>();
                    newCollection.CollectionChanged += FixupRemarkKeywords;
                    _remarkKeywords = newCollection;
                }
                return _remarkKeywords;
            }
            set
            {
                // The test uses reference identity, so a different collection with the same
                // contents is still treated as a replacement and rewired.
                if (!ReferenceEquals(_remarkKeywords, value))
                {
                    var previousValue = _remarkKeywords;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupRemarkKeywords;
                    }
                    _remarkKeywords = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupRemarkKeywords;
                    }
                }
            }
        }
    
        /// <summary>
        /// Customers of this company. Adding a customer that currently belongs to another company
        /// re-points it here. The other company's collection still lists that customer until it is
        /// removed there, and that removal leaves the link to this company intact because the
        /// handler checks identity first.
        /// </summary>
        public virtual FixupCollection<Customer> Customers
        {
            get
            {
                if (_customers == null)
                {
                    var newCollection = new FixupCollection<Customer>();
                    newCollection.CollectionChanged += FixupCustomers;
                    _customers = newCollection;
                }
                return _customers;
            }
            set
            {
                if (!ReferenceEquals(_customers, value))
                {
                    var previousValue = _customers;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCustomers;
                    }
                    _customers = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCustomers;
                    }
                }
            }
        }
    
        /// <summary>
        /// Users of this company. The handler is an instance method of this object, so each
        /// collection held here refers back to this company through its event until the setter
        /// detaches it.
        /// </summary>
        public virtual FixupCollection<User> Users
        {
            get
            {
                if (_users == null)
                {
                    var newCollection = new FixupCollection<User>();
                    newCollection.CollectionChanged += FixupUsers;
                    _users = newCollection;
                }
                return _users;
            }
            set
            {
                // When a replacement happens, the previous collection is unsubscribed before the
                // field changes, and the new one is subscribed after it.
                if (!ReferenceEquals(_users, value))
                {
                    var previousValue = _users;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupUsers;
                    }
                    _users = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupUsers;
                    }
                }
            }
        }
    
        /// <summary>
        /// Configuration entries of this company. Adding an entry sets its InspectionCompany here.
        /// Removing it clears that reference only while it still names this company.
        /// </summary>
        public virtual FixupCollection<InspectionCompanyConfig> InspectionCompanyConfigs
        {
            get
            {
                if (_inspectionCompanyConfigs == null)
                {
                    var newCollection = new FixupCollection<InspectionCompanyConfig>();
                    newCollection.CollectionChanged += FixupInspectionCompanyConfigs;
                    _inspectionCompanyConfigs = newCollection;
                }
                return _inspectionCompanyConfigs;
            }
            set
            {
                if (!ReferenceEquals(_inspectionCompanyConfigs, value))
                {
                    var previousValue = _inspectionCompanyConfigs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInspectionCompanyConfigs;
                    }
                    _inspectionCompanyConfigs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInspectionCompanyConfigs;
                    }
                }
            }
        }
    
        /// <summary>
        /// Sessions attached to this company. Removal through this collection clears a session's
        /// InspectionCompany only while it still names this company, so a session that was
        /// reassigned elsewhere first is not disturbed.
        /// </summary>
        public virtual FixupCollection<ActiveSession> ActiveSessions
        {
            get
            {
                if (_activeSessions == null)
                {
                    var newCollection = new FixupCollection<ActiveSession>();
                    newCollection.CollectionChanged += FixupActiveSessions;
                    _activeSessions = newCollection;
                }
                return _activeSessions;
            }
            set
            {
                if (!ReferenceEquals(_activeSessions, value))
                {
                    var previousValue = _activeSessions;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupActiveSessions;
                    }
                    _activeSessions = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupActiveSessions;
                    }
                }
            }
        }
    
        /// <summary>
        /// Rights granted to this company. Example: assigning a collection that already holds
        /// rights R1 and R2 subscribes the handler but leaves both back-references as they were.
        /// Removing R1 afterwards clears R1's reference only if it happened to point here already.
        /// </summary>
        public virtual FixupCollection<InspectionCompanyRight> InspectionCompanyRights
        {
            get
            {
                if (_inspectionCompanyRights == null)
                {
                    var newCollection = new FixupCollection<InspectionCompanyRight>();
                    newCollection.CollectionChanged += FixupInspectionCompanyRights;
                    _inspectionCompanyRights = newCollection;
                }
                return _inspectionCompanyRights;
            }
            set
            {
                if (!ReferenceEquals(_inspectionCompanyRights, value))
                {
                    var previousValue = _inspectionCompanyRights;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInspectionCompanyRights;
                    }
                    _inspectionCompanyRights = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInspectionCompanyRights;
                    }
                }
            }
        }
    
        /// <summary>
        /// Consignee configuration entries of this company. Only adds and removes made after this
        /// collection is in place reach FixupConsigneeConfigs.
        /// </summary>
        public virtual FixupCollection<ConsigneeConfig> ConsigneeConfigs
        {
            get
            {
                if (_consigneeConfigs == null)
                {
                    var newCollection = new FixupCollection<ConsigneeConfig>();
                    newCollection.CollectionChanged += FixupConsigneeConfigs;
                    _consigneeConfigs = newCollection;
                }
                return _consigneeConfigs;
            }
            set
            {
                // Skipping the identical instance keeps the subscription count at one. A
                // minus-then-plus pair would give the same count, so this guard only avoids
                // redundant work.
                if (!ReferenceEquals(_consigneeConfigs, value))
                {
                    var previousValue = _consigneeConfigs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupConsigneeConfigs;
                    }
                    _consigneeConfigs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupConsigneeConfigs;
                    }
                }
            }
        }
    
        /// <summary>
        /// Consignees of this company. Reads create the collection on demand. Assignment moves the
        /// FixupConsignees subscription to the new value, or drops it if the value is null.
        /// </summary>
        public virtual FixupCollection<Consignee> Consignees
        {
            get
            {
                if (_consignees == null)
                {
                    var newCollection = new FixupCollection<Consignee>();
                    newCollection.CollectionChanged += FixupConsignees;
                    _consignees = newCollection;
                }
                return _consignees;
            }
            set
            {
                if (!ReferenceEquals(_consignees, value))
                {
                    var previousValue = _consignees;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupConsignees;
                    }
                    _consignees = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupConsignees;
                    }
                }
            }
        }
    
        /// <summary>
        /// This is the first of the CertNumber collections. Each one follows the same lazy-create
        /// and rewire rules and has its own handler, which sets and clears InspectionCompany on the
        /// item type it holds.
        /// </summary>
        public virtual FixupCollection<CertNumberABER> CertNumberABERs
        {
            get
            {
                if (_certNumberABERs == null)
                {
                    var newCollection = new FixupCollection<CertNumberABER>();
                    newCollection.CollectionChanged += FixupCertNumberABERs;
                    _certNumberABERs = newCollection;
                }
                return _certNumberABERs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberABERs, value))
                {
                    var previousValue = _certNumberABERs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberABERs;
                    }
                    _certNumberABERs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberABERs;
                    }
                }
            }
        }
    
        /// <summary>
        /// The element type is CertNumberBRIROTOR. The getter, the setter and FixupCertNumberNDGIs
        /// all use that type, and the generic parameter stops other types from being added at
        /// compile time.
        /// </summary>
        public virtual FixupCollection<CertNumberBRIROTOR> CertNumberNDGIs
        {
            get
            {
                if (_certNumberNDGIs == null)
                {
                    // The collection is built with the BRIROTOR element type even though the
                    // property is named NDGIs.
                    var newCollection = new FixupCollection<CertNumberBRIROTOR>();
                    newCollection.CollectionChanged += FixupCertNumberNDGIs;
                    _certNumberNDGIs = newCollection;
                }
                return _certNumberNDGIs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberNDGIs, value))
                {
                    var previousValue = _certNumberNDGIs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberNDGIs;
                    }
                    _certNumberNDGIs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberNDGIs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberAMAR entries of this company. Example: after Add(x), x.InspectionCompany is
        /// this company. After Remove(x), it is null, unless something pointed x at another company
        /// in between.
        /// </summary>
        public virtual FixupCollection<CertNumberAMAR> CertNumberAMARs
        {
            get
            {
                if (_certNumberAMARs == null)
                {
                    var newCollection = new FixupCollection<CertNumberAMAR>();
                    newCollection.CollectionChanged += FixupCertNumberAMARs;
                    _certNumberAMARs = newCollection;
                }
                return _certNumberAMARs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberAMARs, value))
                {
                    var previousValue = _certNumberAMARs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberAMARs;
                    }
                    _certNumberAMARs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberAMARs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberCHAMP entries of this company. As with every collection here, the setter does
        /// not copy or inspect the contents of the assigned collection. It only moves the event
        /// subscription.
        /// </summary>
        public virtual FixupCollection<CertNumberCHAMP> CertNumberCHAMPs
        {
            get
            {
                if (_certNumberCHAMPs == null)
                {
                    var newCollection = new FixupCollection<CertNumberCHAMP>();
                    newCollection.CollectionChanged += FixupCertNumberCHAMPs;
                    _certNumberCHAMPs = newCollection;
                }
                return _certNumberCHAMPs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberCHAMPs, value))
                {
                    var previousValue = _certNumberCHAMPs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberCHAMPs;
                    }
                    _certNumberCHAMPs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberCHAMPs;
                    }
                }
            }
        }
    
        /// <summary>
        /// Holds CertNumberVELTALIN items under the CIOWAs name. The getter, the setter and
        /// FixupCertNumberCIOWAs all agree on that element type.
        /// </summary>
        public virtual FixupCollection<CertNumberVELTALIN> CertNumberCIOWAs
        {
            get
            {
                if (_certNumberCIOWAs == null)
                {
                    // The collection is created with the VELTALIN element type to match the field
                    // and the handler's casts.
                    var newCollection = new FixupCollection<CertNumberVELTALIN>();
                    newCollection.CollectionChanged += FixupCertNumberCIOWAs;
                    _certNumberCIOWAs = newCollection;
                }
                return _certNumberCIOWAs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberCIOWAs, value))
                {
                    var previousValue = _certNumberCIOWAs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberCIOWAs;
                    }
                    _certNumberCIOWAs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberCIOWAs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberENID entries of this company. After null is assigned, this company holds no
        /// collection and no subscription until the next read creates both.
        /// </summary>
        public virtual FixupCollection<CertNumberENID> CertNumberENIDs
        {
            get
            {
                if (_certNumberENIDs == null)
                {
                    var newCollection = new FixupCollection<CertNumberENID>();
                    newCollection.CollectionChanged += FixupCertNumberENIDs;
                    _certNumberENIDs = newCollection;
                }
                return _certNumberENIDs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberENIDs, value))
                {
                    var previousValue = _certNumberENIDs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberENIDs;
                    }
                    _certNumberENIDs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberENIDs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberFARW entries of this company. Replacing the collection does not clear the
        /// back-references of the items in the outgoing collection.
        /// </summary>
        public virtual FixupCollection<CertNumberFARW> CertNumberFARWs
        {
            get
            {
                if (_certNumberFARWs == null)
                {
                    var newCollection = new FixupCollection<CertNumberFARW>();
                    newCollection.CollectionChanged += FixupCertNumberFARWs;
                    _certNumberFARWs = newCollection;
                }
                return _certNumberFARWs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberFARWs, value))
                {
                    var previousValue = _certNumberFARWs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberFARWs;
                    }
                    _certNumberFARWs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberFARWs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberFREM entries of this company. A read never returns null, so callers can add
        /// without checking first.
        /// </summary>
        public virtual FixupCollection<CertNumberFREM> CertNumberFREMs
        {
            get
            {
                if (_certNumberFREMs == null)
                {
                    var newCollection = new FixupCollection<CertNumberFREM>();
                    newCollection.CollectionChanged += FixupCertNumberFREMs;
                    _certNumberFREMs = newCollection;
                }
                return _certNumberFREMs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberFREMs, value))
                {
                    var previousValue = _certNumberFREMs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberFREMs;
                    }
                    _certNumberFREMs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberFREMs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberHAST entries of this company. Only one collection is subscribed at a time,
        /// because the setter unsubscribes the previous value before it subscribes the new one.
        /// </summary>
        public virtual FixupCollection<CertNumberHAST> CertNumberHASTs
        {
            get
            {
                if (_certNumberHASTs == null)
                {
                    var newCollection = new FixupCollection<CertNumberHAST>();
                    newCollection.CollectionChanged += FixupCertNumberHASTs;
                    _certNumberHASTs = newCollection;
                }
                return _certNumberHASTs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberHASTs, value))
                {
                    var previousValue = _certNumberHASTs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberHASTs;
                    }
                    _certNumberHASTs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberHASTs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberIDAHO entries of this company. The property name carries an "es" plural, and
        /// the field and the handler use the same spelling.
        /// </summary>
        public virtual FixupCollection<CertNumberIDAHO> CertNumberIDAHOes
        {
            get
            {
                if (_certNumberIDAHOes == null)
                {
                    var newCollection = new FixupCollection<CertNumberIDAHO>();
                    newCollection.CollectionChanged += FixupCertNumberIDAHOes;
                    _certNumberIDAHOes = newCollection;
                }
                return _certNumberIDAHOes;
            }
            set
            {
                if (!ReferenceEquals(_certNumberIDAHOes, value))
                {
                    var previousValue = _certNumberIDAHOes;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberIDAHOes;
                    }
                    _certNumberIDAHOes = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberIDAHOes;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberIOGI entries of this company. Back-references change only through
        /// FixupCertNumberIOGIs, in response to events from the collection held here.
        /// </summary>
        public virtual FixupCollection<CertNumberIOGI> CertNumberIOGIs
        {
            get
            {
                if (_certNumberIOGIs == null)
                {
                    var newCollection = new FixupCollection<CertNumberIOGI>();
                    newCollection.CollectionChanged += FixupCertNumberIOGIs;
                    _certNumberIOGIs = newCollection;
                }
                return _certNumberIOGIs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberIOGIs, value))
                {
                    var previousValue = _certNumberIOGIs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberIOGIs;
                    }
                    _certNumberIOGIs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberIOGIs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberJAME entries of this company. Assigning the same collection instance again
        /// changes nothing, including the subscription.
        /// </summary>
        public virtual FixupCollection<CertNumberJAME> CertNumberJAMEs
        {
            get
            {
                if (_certNumberJAMEs == null)
                {
                    var newCollection = new FixupCollection<CertNumberJAME>();
                    newCollection.CollectionChanged += FixupCertNumberJAMEs;
                    _certNumberJAMEs = newCollection;
                }
                return _certNumberJAMEs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberJAMEs, value))
                {
                    var previousValue = _certNumberJAMEs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberJAMEs;
                    }
                    _certNumberJAMEs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberJAMEs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberLINC entries of this company. Items already present in an assigned collection
        /// keep whatever InspectionCompany they had.
        /// </summary>
        public virtual FixupCollection<CertNumberLINC> CertNumberLINCs
        {
            get
            {
                if (_certNumberLINCs == null)
                {
                    var newCollection = new FixupCollection<CertNumberLINC>();
                    newCollection.CollectionChanged += FixupCertNumberLINCs;
                    _certNumberLINCs = newCollection;
                }
                return _certNumberLINCs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberLINCs, value))
                {
                    var previousValue = _certNumberLINCs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberLINCs;
                    }
                    _certNumberLINCs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberLINCs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberKEOK entries of this company. Reading creates and subscribes the collection
        /// when the field is null. Writing swaps the subscription to the new value.
        /// </summary>
        public virtual FixupCollection<CertNumberKEOK> CertNumberKEOKs
        {
            get
            {
                if (_certNumberKEOKs == null)
                {
                    var newCollection = new FixupCollection<CertNumberKEOK>();
                    newCollection.CollectionChanged += FixupCertNumberKEOKs;
                    _certNumberKEOKs = newCollection;
                }
                return _certNumberKEOKs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberKEOKs, value))
                {
                    var previousValue = _certNumberKEOKs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberKEOKs;
                    }
                    _certNumberKEOKs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberKEOKs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberMINOT entries of this company. The old collection is unsubscribed before the
        /// field is overwritten, so both collections are never subscribed at once.
        /// </summary>
        public virtual FixupCollection<CertNumberMINOT> CertNumberMINOTs
        {
            get
            {
                if (_certNumberMINOTs == null)
                {
                    var newCollection = new FixupCollection<CertNumberMINOT>();
                    newCollection.CollectionChanged += FixupCertNumberMINOTs;
                    _certNumberMINOTs = newCollection;
                }
                return _certNumberMINOTs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberMINOTs, value))
                {
                    var previousValue = _certNumberMINOTs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberMINOTs;
                    }
                    _certNumberMINOTs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberMINOTs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberNPGI entries of this company. This property is distinct from CertNumberNDGIs:
        /// the two use different element types and different handlers.
        /// </summary>
        public virtual FixupCollection<CertNumberNPGI> CertNumberNPGIs
        {
            get
            {
                if (_certNumberNPGIs == null)
                {
                    var newCollection = new FixupCollection<CertNumberNPGI>();
                    newCollection.CollectionChanged += FixupCertNumberNPGIs;
                    _certNumberNPGIs = newCollection;
                }
                return _certNumberNPGIs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberNPGIs, value))
                {
                    var previousValue = _certNumberNPGIs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberNPGIs;
                    }
                    _certNumberNPGIs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberNPGIs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberOMAHA entries of this company. Null is a permitted stored value, but it is
        /// never returned, because the getter replaces it on read.
        /// </summary>
        public virtual FixupCollection<CertNumberOMAHA> CertNumberOMAHAs
        {
            get
            {
                if (_certNumberOMAHAs == null)
                {
                    var newCollection = new FixupCollection<CertNumberOMAHA>();
                    newCollection.CollectionChanged += FixupCertNumberOMAHAs;
                    _certNumberOMAHAs = newCollection;
                }
                return _certNumberOMAHAs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberOMAHAs, value))
                {
                    var previousValue = _certNumberOMAHAs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberOMAHAs;
                    }
                    _certNumberOMAHAs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberOMAHAs;
                    }
                }
            }
        }
    
        /// <summary>
        /// CertNumberSPRNG entries of this company. This is the last of the thirty properties, and
        /// it follows the same pattern as the rest.
        /// </summary>
        public virtual FixupCollection<CertNumberSPRNG> CertNumberSPRNGs
        {
            get
            {
                if (_certNumberSPRNGs == null)
                {
                    var newCollection = new FixupCollection<CertNumberSPRNG>();
                    newCollection.CollectionChanged += FixupCertNumberSPRNGs;
                    _certNumberSPRNGs = newCollection;
                }
                return _certNumberSPRNGs;
            }
            set
            {
                if (!ReferenceEquals(_certNumberSPRNGs, value))
                {
                    var previousValue = _certNumberSPRNGs;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupCertNumberSPRNGs;
                    }
                    _certNumberSPRNGs = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupCertNumberSPRNGs;
                    }
                }
            }
        }

        private void FixupInspectors(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            // NewItems is null for events that add nothing, such as a pure removal, so this check
            // avoids iterating null.
            if (e.NewItems != null)
            {
                // The typed foreach casts each element. A non-Inspector element would throw
                // InvalidCastException, and a null element would throw when its property is set.
                foreach (Inspector item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            // An event whose OldItems is null, such as a reset that does not list the removed
            // items, detaches nothing.
            if (e.OldItems != null)
            {
                foreach (Inspector item in e.OldItems)
                {
                    // The comparison is by reference, not Equals, so a different company object
                    // that merely compares equal is never cleared.
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Keeps ServicePoint back-references in step with the ServicePoints collection. When an
        /// event carries both lists, new items are processed before old ones.
        /// </summary>
        private void FixupServicePoints(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (ServicePoint item in e.NewItems)
                {
                    // The reference is overwritten without checking the previous value, so a point
                    // belonging to another company is taken over.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (ServicePoint item in e.OldItems)
                {
                    // The identity check leaves alone a point that was handed to another company
                    // before it was removed here.
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CompanyCarrierSampleMethods. It sets InspectionCompany on added entries and
        /// clears it on removed entries that still reference this company. The handler raises no
        /// events of its own.
        /// </summary>
        private void FixupCompanyCarrierSampleMethods(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CompanyCarrierSampleMethod item in e.NewItems)
                {
                    // Whatever the item's InspectionCompany setter does in turn happens inside
                    // this event, while the collection is raising CollectionChanged.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CompanyCarrierSampleMethod item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for FeeDefinitions. Example: removing fee definition F whose InspectionCompany is
        /// already null leaves it null, because the identity test fails and nothing is written.
        /// </summary>
        private void FixupFeeDefinitions(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                // Every added element must be a FeeDefinition, or the cast in this loop throws.
                foreach (FeeDefinition item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (FeeDefinition item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for RemarkKeywords. Adds set the back-reference, and removes clear it only while
        /// it still names this company.
        /// </summary>
        private void FixupRemarkKeywords(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (RemarkKeyword item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (RemarkKeyword item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // Clearing to null detaches the keyword from every company, so it no
                        // longer refers to any company.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for Customers. A customer added here is re-pointed to this company right away,
        /// even if another company's collection still lists it.
        /// </summary>
        private void FixupCustomers(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Customer item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (Customer item in e.OldItems)
                {
                    // This test keeps a move between companies from ending in null when the old
                    // company's removal happens last.
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for Users. It relies only on the event arguments, never on the sender, so it acts
        /// the same for any collection it happens to be attached to.
        /// </summary>
        private void FixupUsers(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (User item in e.NewItems)
                {
                    // This assignment runs once for each added user, in the order NewItems lists
                    // them.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (User item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for InspectionCompanyConfigs. Added configs get this company as their owner. A
        /// removed config loses its owner only if the owner is this company.
        /// </summary>
        private void FixupInspectionCompanyConfigs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (InspectionCompanyConfig item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (InspectionCompanyConfig item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // After this step, the config is left without any company reference.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for ActiveSessions. It makes no changes when an event lists neither new nor old
        /// items.
        /// </summary>
        private void FixupActiveSessions(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (ActiveSession item in e.NewItems)
                {
                    // Each added session is pointed at this company, whatever its previous owner
                    // was.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (ActiveSession item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for InspectionCompanyRights. The added items are walked first, then the removed
        /// ones, each list only when it is non-null.
        /// </summary>
        private void FixupInspectionCompanyRights(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (InspectionCompanyRight item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (InspectionCompanyRight item in e.OldItems)
                {
                    // This check skips rights that already point elsewhere or have no company at
                    // all.
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for ConsigneeConfigs. It updates each item's InspectionCompany and does not change
        /// the collection itself.
        /// </summary>
        private void FixupConsigneeConfigs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (ConsigneeConfig item in e.NewItems)
                {
                    // Adding the same config twice simply assigns this company twice, with no
                    // other effect here.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (ConsigneeConfig item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for Consignees. Example: if consignee C is added to this company's collection and
        /// C.InspectionCompany was company X, it becomes this company, and X's own collection is
        /// not edited here.
        /// </summary>
        private void FixupConsignees(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Consignee item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (Consignee item in e.OldItems)
                {
                    // Only a consignee that still references this company is cleared, which leaves
                    // reassigned consignees alone.
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberABERs. Added entries are bound to this company, and removed entries
        /// are unbound only if they are still bound here.
        /// </summary>
        private void FixupCertNumberABERs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberABER item in e.NewItems)
                {
                    // The entry is bound without regard to its earlier company.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberABER item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for the NDGIs collection. Its loops cast to CertNumberBRIROTOR, matching the
        /// element type that field holds.
        /// </summary>
        private void FixupCertNumberNDGIs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberBRIROTOR item in e.NewItems)
                {
                    // Each added BRIROTOR entry is pointed at this company.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                // Each removed entry goes through the same BRIROTOR cast, and an element of
                // another type throws.
                foreach (CertNumberBRIROTOR item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberAMARs. Removal through this collection ends with the entry detached,
        /// unless another company claimed it first.
        /// </summary>
        private void FixupCertNumberAMARs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberAMAR item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberAMAR item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // The entry is set to null, not to any other company.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberCHAMPs. Each non-null list in the event is walked once.
        /// </summary>
        private void FixupCertNumberCHAMPs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberCHAMP item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberCHAMP item in e.OldItems)
                {
                    // Reference identity decides this, so only this exact object counts as the
                    // current owner.
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for the CIOWAs collection. Its loops cast to CertNumberVELTALIN, matching what
        /// that field holds.
        /// </summary>
        private void FixupCertNumberCIOWAs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberVELTALIN item in e.NewItems)
                {
                    // Each added VELTALIN entry is bound to this company.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberVELTALIN item in e.OldItems)
                {
                    // A removed VELTALIN entry is unbound only while it still references this
                    // company.
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberENIDs. An event with both lists null, if one occurs, leaves every
        /// entry unchanged.
        /// </summary>
        private void FixupCertNumberENIDs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberENID item in e.NewItems)
                {
                    // Adding the same entry again re-sets the same value.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberENID item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberFARWs. Example: if entry E is removed while E.InspectionCompany is
        /// another company Y, E stays with Y.
        /// </summary>
        private void FixupCertNumberFARWs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberFARW item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberFARW item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // Only entries that still point here reach this assignment.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberFREMs. It sets the owner on add and clears it on remove, guarded by
        /// identity.
        /// </summary>
        private void FixupCertNumberFREMs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberFREM item in e.NewItems)
                {
                    // A null element in NewItems would throw here, on the property write.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberFREM item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberHASTs. The new items are handled before the old ones within a single
        /// event.
        /// </summary>
        private void FixupCertNumberHASTs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberHAST item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberHAST item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // After this, the entry references no company.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberIDAHOes. It uses the same plural spelling as the property that
        /// subscribes it.
        /// </summary>
        private void FixupCertNumberIDAHOes(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberIDAHO item in e.NewItems)
                {
                    // Each added entry is bound to this company.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberIDAHO item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberIOGIs. Removed entries are examined one by one, each with its own
        /// identity test.
        /// </summary>
        private void FixupCertNumberIOGIs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberIOGI item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberIOGI item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // The entry is detached only after the identity check passes.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberJAMEs. Adding binds the entry to this company, and removing unbinds
        /// it only while this company owns it.
        /// </summary>
        private void FixupCertNumberJAMEs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberJAME item in e.NewItems)
                {
                    // The previous owner is overwritten here, not cleared first.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberJAME item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberLINCs. The handler is attached only to the collection currently held
        /// in _certNumberLINCs.
        /// </summary>
        private void FixupCertNumberLINCs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberLINC item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberLINC item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // Clearing the owner here keeps a removed entry from still pointing at
                        // this company.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberKEOKs. It updates back-references and nothing else.
        /// </summary>
        private void FixupCertNumberKEOKs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberKEOK item in e.NewItems)
                {
                    // Each added KEOK entry gets this company as its owner.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberKEOK item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberMINOTs. Example: if entry M is added and then removed in two
        /// separate events, M.InspectionCompany goes from this company back to null.
        /// </summary>
        private void FixupCertNumberMINOTs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberMINOT item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberMINOT item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // This runs only when M still points at this company at the time of
                        // removal.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberNPGIs. It is separate from the NDGIs handler and casts to
        /// CertNumberNPGI.
        /// </summary>
        private void FixupCertNumberNPGIs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberNPGI item in e.NewItems)
                {
                    // Each added NPGI entry is bound here.
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberNPGI item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberOMAHAs. Entries listed in OldItems but owned elsewhere are skipped.
        /// </summary>
        private void FixupCertNumberOMAHAs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberOMAHA item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberOMAHA item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // Only entries still owned here are cleared.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    
        /// <summary>
        /// Fixup for CertNumberSPRNGs, the last handler. It follows the same add-binds,
        /// remove-unbinds-if-owned rule as all the others.
        /// </summary>
        private void FixupCertNumberSPRNGs(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (CertNumberSPRNG item in e.NewItems)
                {
                    item.InspectionCompany = this;
                }
            }
            if (e.OldItems != null)
            {
                foreach (CertNumberSPRNG item in e.OldItems)
                {
                    if (ReferenceEquals(item.InspectionCompany, this))
                    {
                        // The entry ends up with no company once it is removed from this company's
                        // own collection.
                        item.InspectionCompany = null;
                    }
                }
            }
        }
    }
}
