/*
 * Fills in the related objects of an Inspection by matching its id fields against lookup lists
 * cached in App.myGlobals. It calls the WCF service, using the current session id, when a lookup
 * finds nothing or a child collection is empty. The page also holds state for its popups, focus
 * handling and inspection selection. Errors during attaching are logged and swallowed, so a caller
 * gets back a partly filled inspection rather than an exception.
 */
using Nini.Config;
using POCO_Entities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Telerik.Windows.Controls;


namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for WeightCertificate.xaml
    /// </summary>

    public partial class WeightCertificate : Page
    {
        private bool AltKeyPressed;
        public List<long> reqFactors;
        public TextBox txtbox;
        public Control certFocus;
        public CommodityAnalyticalFactor caf;
        MainWindow mainWindow;
        public Inspection publicInspection;
        public FeeDefinition feeToBeSelected;
        public bool isF12Pressed;
        public string certType;
        public string mode;
        Inspection importedInspection;
        public int yes;


        System.Windows.Media.BrushConverter bc;
        public Inspection mostRecentOld;

        Brush brush;
        public bool pulled;
        public Inspection selectedInspectionFromDuplicates;
        public bool finishMakingRemark;

        private bool inspectorBool;

        RadWindow rxcxPopup;
        RadWindow statementPopup;
        RadWindow invoicePopup;
        RadWindow duplicatePopup;
        RadWindow remarksPopup;

        /// <summary>
        /// This method will attach the objects to the inspection dto.
        /// </summary>
        /// <param name="i">The inspection dto.</param>
        public void AttachObjects(Inspection i)
        {
            // All steps share one try block, so an exception at any step skips every later lookup
            // and leaves those properties as they were.
            try
            {
                // Each FirstOrDefault leaves the property null when no cached entry has a matching
                // id.
                i.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == i.ACCAbbreviationId).FirstOrDefault();
                i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();
                if (i.CustomerConfig == null)
                {
                    // On a miss, the config is fetched by id and then replaced by a cached config
                    // for the same customer whose BoolObsolete is explicitly false. For example, a
                    // config id missing from the cache that belongs to customer 3 resolves to
                    // customer 3's active cached config. If no such config is cached, the property
                    // stays null.
                    CustomerConfig tempConfig = App.WCFClient.getCustomerConfig(i.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                    if (tempConfig != null)
                        i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerId == tempConfig.CustomerId && x.BoolObsolete == false && x.BoolObsolete != null).FirstOrDefault();
                }
                // The Customer is loaded from the service only when the chosen config lacks one,
                // and it is stored on the config object returned from customerList.
                if (i.CustomerConfig != null && i.CustomerConfig.Customer == null)
                    i.CustomerConfig.Customer = App.WCFClient.getCustomer(i.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                // The location follows the same cache, service and active-config fallback, matched
                // by CustomerConfigLocationId against the same customer list.
                i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigLocationId).FirstOrDefault();
                if (i.CustomerConfigLocation == null)
                {
                    CustomerConfig tempConfigLocation = App.WCFClient.getCustomerConfig(i.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);
                    if (tempConfigLocation != null)
                        i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerId == tempConfigLocation.CustomerId && x.BoolObsolete == false && x.BoolObsolete != null).FirstOrDefault();
                }
                if (i.CustomerConfigLocation != null && i.CustomerConfigLocation.Customer == null)
                    i.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(i.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
                i.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == i.CompanyCarrierSampleMethodId).FirstOrDefault();
                i.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId).FirstOrDefault();
                i.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.InspectionTypeId == i.InspectionTypeId).FirstOrDefault();
                i.Consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == i.ConsigneeId).FirstOrDefault();
                i.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == i.InspectorId).FirstOrDefault();
                i.InspectionCompanyConfig = App.myGlobals.inspectionCompanyConfigList.Where(x => x.InspectionCompanyConfigId == i.InspectionCompanyConfigId).FirstOrDefault();
                // Unlike the customer configs, the object returned by the service is used here as
                // it is.
                if (i.InspectionCompanyConfig == null)
                    i.InspectionCompanyConfig = App.WCFClient.getInspectionCompanyConfig(i.InspectionCompanyConfigId, App.myGlobals.session.ActiveSessionId);
                // InspectionCompany is always replaced by the one on the current company config,
                // whatever the found config held.
                if (i.InspectionCompanyConfig != null)
                    i.InspectionCompanyConfig.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
                i.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == i.ServicePointId).FirstOrDefault();

                // Factor data is fetched only when none is attached. Items that are already
                // present are kept and not merged with server data.
                if (i.InspectionFactorDatas.Count() == 0)
                {
                    List<InspectionFactorData> factors = App.WCFClient.GetInspectionFactorData(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                    foreach (InspectionFactorData IFD in factors)
                    {
                        i.InspectionFactorDatas.Add(IFD);
                    }
                }
                // Runs over fetched and pre-existing items alike; a FactorId with no cached factor
                // sets Factor to null.
                foreach (InspectionFactorData data in i.InspectionFactorDatas)
                {
                    data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                }
                // Special grades follow the same rule and are fetched only when the collection is
                // empty.
                if (i.InspectionRemarksSpecialGrades.Count == 0)
                {
                    List<InspectionRemarksSpecialGrades> specialGrades = App.WCFClient.GetInspectionRemarksSpecialGrades(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                    foreach (InspectionRemarksSpecialGrades sg in specialGrades)
                    {
                        i.InspectionRemarksSpecialGrades.Add(sg);
                    }
                }

                // Invoices are fetched only when the inspection has none attached.
                if (i.Invoices.Count == 0)
                {
                    List<Invoice> invoices = App.WCFClient.GetInvoicesByInspection(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                    foreach (Invoice invoice in invoices)
                    {
                        // An invoice that arrives with no line items gets them from a full fetch
                        // of the same invoice id. The items are copied into the invoice object
                        // from the list, not the fetched one.
                        if (invoice.InvoiceLineItems.Count() <= 0)
                        {
                            Invoice inv = App.WCFClient.GetInvoice(invoice.InvoiceId, App.myGlobals.session.ActiveSessionId);
                            if (inv != null)
                            {
                                foreach (InvoiceLineItem il in inv.InvoiceLineItems.ToList())
                                {
                                    if (il.FeeDefinition == null)
                                    {
                                        // A line item that arrives without a FeeDefinition gets one
                                        // from the cached fee list. If the fee id is not cached,
                                        // FeeDefinition stays null.
                                        il.FeeDefinition = App.myGlobals.feeList.Where(x => x.FeeDefinitionId == il.FeeDefinitionId).FirstOrDefault();
                                    }
                                    invoice.InvoiceLineItems.Add(il);
                                } 
                            }
                            
                        }
                        
                        // Added whether or not the full fetch succeeded, so an invoice may end up
                        // with no line items.
                        i.Invoices.Add(invoice);
                    }
                }
               

  
            }
            catch(Exception ex) {
                // Only logged, not rethrown, so callers cannot tell a complete inspection from a
                // partly attached one.
                App.myGlobals.logger.LogCritical("ERROR IN ATTACH OBJECTS: " + ex.ToString());
            }
        }

    }
}
