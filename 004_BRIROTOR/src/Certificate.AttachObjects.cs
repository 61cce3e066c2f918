/*
 * Fills in an Inspection's related objects from cached lookup lists in App.myGlobals, and calls
 * the WCF service when an item is not cached or a child collection is empty. Customer configs are
 * resolved first, and their Customer records are loaded for the business rules engine. Simple
 * lookups and the inspection company config follow, then factor data, special-grade remarks and
 * invoices with their line items. Any exception is logged and swallowed, which can leave the
 * inspection partly attached. Memory use is logged afterwards on both paths.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Security.Cryptography;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using POCO_Entities;
using BRIROTOR;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : Page
    {

        public void getHeight()
        {
        }

        /// <summary>
        /// Sets the navigation properties on i in place and returns nothing; the caller sees
        /// results only through i.
        /// </summary>
        public void AttachObjects(Inspection i)
        {
            // One try covers every step, so the first failure skips all later steps while earlier
            // assignments stay set.
            try
            {
                //use to check config as it gets loaded and make sure current config is in the list
                i.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == i.ACCAbbreviationId).FirstOrDefault();

                // FirstOrDefault gives null when the id is not in the cached list, and that null
                // starts the service fallback below.
                i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();

                //if not there then do a one off
                if (i.CustomerConfig == null)
                {
                    //get the config
                    CustomerConfig tempConfig = App.WCFClient.getCustomerConfig(i.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                    // The fetched config is not attached itself; instead the cache is searched for
                    // the first non-obsolete config of the same CustomerId. The attached config
                    // can therefore differ from CustomerConfigId, or stay null if the customer has
                    // no such config.
                    if (tempConfig != null)
                    {
                        //get the configs that this customer has
                        i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerId == tempConfig.CustomerId && x.BoolObsolete == false).FirstOrDefault();
                    }
                }
                //see if config exists for Business Rules Engine (need customer values)
                if (i.CustomerConfig != null && i.CustomerConfig.Customer == null)
                {
                    // Customer is fetched only when it is not already set on the config.
                    i.CustomerConfig.Customer = App.WCFClient.getCustomer(i.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                }

                //use to check configlocation as it gets loaded and make sure current configlocation is in the list
                i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigLocationId).FirstOrDefault();

                //if not there then do a one off
                if (i.CustomerConfigLocation == null)
                {
                    //get the config
                    CustomerConfig tempConfigLocation = App.WCFClient.getCustomerConfig(i.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);
                    if (tempConfigLocation != null)
                    {
                        //get the configs that this customer has
                        i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerId == tempConfigLocation.CustomerId && x.BoolObsolete == false).FirstOrDefault();
                    }
                }

                //see if configlocation exists for Business Rules Engine (need customer values)
                if (i.CustomerConfigLocation != null && i.CustomerConfigLocation.Customer == null)
                {
                    i.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(i.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
                }

                // These lookups have no service fallback, so an id missing from its cached list
                // leaves that property null.
                i.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == i.CompanyCarrierSampleMethodId).FirstOrDefault();

                i.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId).FirstOrDefault();

                i.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.InspectionTypeId == i.InspectionTypeId).FirstOrDefault();
                i.Consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == i.ConsigneeId).FirstOrDefault();

                i.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == i.InspectorId).FirstOrDefault();

                i.InspectionCompanyConfig = App.myGlobals.inspectionCompanyConfigList.Where(x => x.InspectionCompanyConfigId == i.InspectionCompanyConfigId).FirstOrDefault();

                if (i.InspectionCompanyConfig == null)
                {
                    // Unlike the lookups above, a missing company config is fetched directly and
                    // attached as returned.
                    i.InspectionCompanyConfig = App.WCFClient.getInspectionCompanyConfig(i.InspectionCompanyConfigId, App.myGlobals.session.ActiveSessionId);
                }

                if (i.InspectionCompanyConfig != null)
                {
                    // Whatever the source, InspectionCompany is overwritten with the current
                    // company config's InspectionCompany; this is skipped when the config is still
                    // null.
                    i.InspectionCompanyConfig.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
                }

                i.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == i.ServicePointId).FirstOrDefault();

                 //attach the factor type to the inspectionfactordata object
                if (i.InspectionFactorDatas.Count() == 0)
                {
                    // Factor data is fetched only when the collection is empty, so existing items
                    // are never replaced or merged.
                    List<InspectionFactorData> factorDatas = App.WCFClient.GetInspectionFactorData(i.InspectionId,App.myGlobals.session.ActiveSessionId);
                    foreach (InspectionFactorData item in factorDatas)
                    {
                        i.InspectionFactorDatas.Add(item);
                    }
                }
                // Factor is resolved for every item, including items already present; an unknown
                // FactorId sets it to null.
                foreach (InspectionFactorData data in i.InspectionFactorDatas)
                {
                    data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                }

                // Remarks follow the same rule: they are loaded from the service only when none
                // are attached.
                if (i.InspectionRemarksSpecialGrades.Count == 0)
                {
                    List<InspectionRemarksSpecialGrades> irsgList = App.WCFClient.GetInspectionRemarksSpecialGrades(i.InspectionId, App.myGlobals.session.ActiveSessionId);
                    foreach(InspectionRemarksSpecialGrades irsg in irsgList)
                    {
                        i.InspectionRemarksSpecialGrades.Add(irsg);
                    }
                }

                //add invoice data to the prop (if they don't have an invoice)
                if (i.Invoices.Count == 0)
                {
                    //this is the same as invoice.getInvoice but without the object
                    List<Invoice> invoiceList = App.WCFClient.GetInvoicesByInspection(i.InspectionId, App.myGlobals.session.ActiveSessionId);

                    // Every header returned is added to i.Invoices, whether or not its lines were
                    // loaded.
                    foreach (Invoice invoiceHdr in invoiceList)
                    {
                        // The full invoice is fetched only for headers that arrive without lines,
                        // and its lines are then copied onto the header.
                        if (invoiceHdr.InvoiceLineItems.Count <= 0)
                        {
                            //get the lines
                            Invoice fullInvoice = App.WCFClient.GetInvoice(invoiceHdr.InvoiceId, App.myGlobals.session.ActiveSessionId);

                            if (fullInvoice != null)
                            {
                                // The loop runs over a ToList snapshot of the fetched invoice's
                                // lines.
                                foreach (InvoiceLineItem il in fullInvoice.InvoiceLineItems.ToList())
                                {
                                    //set the fee setup
                                    if (il.FeeDefinition == null)
                                    {
                                        // The fee definition is filled from the cache only when
                                        // missing; an unknown id leaves it null.
                                        il.FeeDefinition = App.myGlobals.feeList.Where(x => x.FeeDefinitionId == il.FeeDefinitionId).FirstOrDefault();
                                    }
                                    invoiceHdr.InvoiceLineItems.Add(il);
                                }
                            }
                        }
                        i.Invoices.Add(invoiceHdr);
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is logged but not rethrown, so the caller cannot tell that attaching
                // stopped part way.
                App.myGlobals.logger.LogCritical("ERROR IN ATTACH OBJECTS: " + ex.ToString());
            }

            #region measure memory
            Process currentProc = Process.GetCurrentProcess();
            // This runs after the catch, so it logs on success and failure alike. Integer division
            // turns bytes into whole megabytes; for example 157,286,400 / 1024 / 1024 = 150.
            App.myGlobals.logger.LogStatus("AttachObjects - End - Current Memory: " + currentProc.PrivateMemorySize64 / 1024 / 1024);
            #endregion
        }
    }
}
