/*
 * Loads the reference data the window needs after login, caches it in App.myGlobals and reports
 * progress to a loading popup. It first resolves the user's company configuration, retrying once,
 * then asks the service for the size of every resource set so their sum can act as the progress
 * denominator. Each set is then read from a BinaryFormatter file under the Data folder or fetched
 * from the service, linked to the sets it refers to, and added to the running count. Sets load in
 * dependency order, and any uncaught failure ends in the exit menu handler.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Printing;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Shapes;
using System.Windows.Threading;
using POCO_Entities;
using Telerik.Windows.Controls;
using System.Threading;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        #region Methods
        /// <summary>
        /// The parameter is ignored; its Object shape matches WaitCallback. Every touch of a
        /// window, cursor or popup goes through this.Dispatcher, so the loading work can run off
        /// the UI thread.
        /// </summary>
        private void LoadResourcesBackground(Object state)
        {
            try
            {
                // Every data file is read from a Data folder beside the executable; concatenating
                // a file name onto this path relies on its trailing backslash.
                string path =
                            System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data\\");
                App.myGlobals.logger.LogDebug(path);

                // The cursor changes are posted with BeginInvoke, so the loading below does not
                // wait for them to take effect.
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.AppStarting; // Set Cursor
                }));
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    App.myGlobals.LoadingPopup.Cursor = Cursors.AppStarting; // Set Cursor
                }));
                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground()");


                // Load the current company config for the user 
                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Get Current Inspection Company for user that is logged in");
                // The company config lookup is tried twice. The first failure is only logged; a
                // second failure sets globalIsError, closes the loading popup with the exception
                // text and returns before any other resource is loaded.
                bool isError = false;
                try
                {
                    App.myGlobals.currentCompanyConfig = App.WCFClient.getCompanyConfigByUsername(App.myGlobals.username, App.myGlobals.session.ActiveSessionId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.LogException("Error calling getCustomerByUsername() WCF Service", ex);
                    isError = true;
                }

                if (isError)
                {
                    try
                    {
                        App.myGlobals.currentCompanyConfig = App.WCFClient.getCompanyConfigByUsername(App.myGlobals.username, App.myGlobals.session.ActiveSessionId);
                    }
                    catch (Exception ex)
                    {
                        App.myGlobals.LogException("Error calling getCompanyByUsername() WCF Service the second time", ex);
                        globalIsError = true;
                        // Invoke is synchronous, so the popup is hidden before the method returns.
                        this.Dispatcher.Invoke(DispatcherPriority.Normal,
                            new WaitCallback(HideLoadingPopup), ex.ToString());
                        return;
                    }
                }
                // An obsolete company config gets an alert naming the company, and then
                // application shutdown is requested.
                if (App.myGlobals.currentCompanyConfig.BoolObsolete == true)
                {
                    RadWindow.Alert(new DialogParameters
                    {
                        Content = App.myGlobals.currentCompanyConfig.Name.ToString()
                            + " is no longer a customer of Sample Services.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                    Application.Current.Shutdown();
                }

                // Everything after this point reads currentCompanyConfig, so it must have been set
                // by one of the two attempts above.
                App.myGlobals.inspectionCompanyConfigList = App.WCFClient.getAllInspectionCompanyConfigs(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Counting Resources");
                // The counts are doubles so that currentCount / totalCount divides in floating
                // point; with integers every step below the total would give 0. For example, 250
                // items loaded of 1000 gives 0.25, which becomes 25 percent.
                double currentCount = 0;
                double totalCount = 0;
                //Main Menu Resources
                totalCount = totalCount + App.WCFClient.CountCertificateTypes(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountConsignees(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountExportCountries(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountGrainCarriers(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountSampleMethods(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountCompanyCarrierSampleMethodsByCompany(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountInspectionTypes(App.myGlobals.session.ActiveSessionId);
                // The customer count is kept apart from the total because it also bounds the paged
                // customer download below.
                Int32 customerCount = Convert.ToInt32(App.WCFClient.CountCustomerConfigbyInspectionCompany(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId));
                totalCount = totalCount + customerCount;
                totalCount = totalCount + App.WCFClient.CountInspectorsbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountServicePointsbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);

                //GridColumn Resources
                totalCount = totalCount + App.WCFClient.CountProducts(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountCommodities(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountUnofficialCommodities(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountClasses(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountSubclasses(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountACCAbbreviations(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountUnofficialACCAbbreviations(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountGrades(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountUnofficialGrades(App.myGlobals.session.ActiveSessionId);
                // The CAF and limit counts are kept as locals but, in this method, only feed the
                // total.
                Int32 cafCount = Convert.ToInt32(App.WCFClient.getCAFCount(App.myGlobals.session.ActiveSessionId));
                totalCount = totalCount + cafCount;
                totalCount = totalCount + App.WCFClient.CountFactors(App.myGlobals.session.ActiveSessionId);
                Int32 limitCount = Convert.ToInt32(App.WCFClient.CountLimits(App.myGlobals.session.ActiveSessionId));
                totalCount = totalCount + limitCount;
                //Fees
                totalCount = totalCount + App.WCFClient.CountFeeDefinitionsForCompany(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                //Shortcuts
                totalCount = totalCount + App.WCFClient.CountRemarkShortcuts(App.myGlobals.currentUser.UserId, App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountShortcuts(App.myGlobals.currentUser.UserId, App.myGlobals.session.ActiveSessionId);
                //Remarks
                totalCount = totalCount + App.WCFClient.CountAflatoxinRemarks(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountRightsDefinitions(App.myGlobals.session.ActiveSessionId);
                totalCount = totalCount + App.WCFClient.CountVomitoxinRemarks(App.myGlobals.session.ActiveSessionId);

                //Get main resources
                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading CertificateTypes");
                // Each section first shows its name in the popup. Invoke blocks until the UI
                // thread has applied the message, so the text and the bar stay in step with the
                // work.
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "CertificateTypes");
                // A missing or unreadable data file throws here, and the outer catch then logs it
                // and triggers the exit handler; the same holds for every File.Open below.
                FileStream reading = File.Open(path + "CertificateTypeServiceTypes.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                BinaryFormatter formatter = new BinaryFormatter();
                // The file must contain a serialized List<CertificateTypeServiceType>; any other
                // content makes the cast or Deserialize throw.
                App.myGlobals.certificateTypeList = (List<CertificateTypeServiceType>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();

                reading = File.Open(path + "CertificateTypes.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                List<CertificateType> certTypesList = (List<CertificateType>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();

                reading = File.Open(path + "ServiceTypes.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                List<ServiceType> servTypesList = (List<ServiceType>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();

                // Certificate types and service types are read only to attach them to each
                // combined entry, so they are not kept globally. An id with no match leaves that
                // reference null.
                foreach (CertificateTypeServiceType type in App.myGlobals.certificateTypeList)
                {
                    type.CertificateType = certTypesList.Where(x => x.CertificateTypeId == type.CertificateTypeId).FirstOrDefault();
                    type.ServiceType = servTypesList.Where(x => x.ServiceTypeId == type.ServiceTypeId).FirstOrDefault();
                }

                currentCount = currentCount + App.myGlobals.certificateTypeList.Count();
                // The bar value is the running share of the total as a whole percent; the cast
                // truncates, so 999 of 1000 shows 99.
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Consignees");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Consignees");
                // The full consignee list is fetched once and used as a local lookup; only
                // consignees that appear in the company's consignee configs end up in the global
                // list.
                List<Consignee> allConsignees = new List<Consignee>();
                allConsignees = App.WCFClient.getAllConsignees(App.myGlobals.session.ActiveSessionId);
                allConsignees.OrderBy(x => x.Name);
                currentCount = currentCount + allConsignees.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                // Consignee configs are selected by the current user's inspection company id,
                // while most other company-scoped calls here use currentCompanyConfig.
                App.myGlobals.consigneeConfigList = App.WCFClient.GetConsigneeConfigsByCompany(App.myGlobals.currentUser.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                App.myGlobals.consigneeList = new List<Consignee>();
                foreach (ConsigneeConfig config in App.myGlobals.consigneeConfigList)
                {
                    // A config whose consignee is not in the full list is fetched on its own and
                    // is dropped if that fetch returns null. Two configs with the same consignee
                    // id add that consignee twice.
                    Consignee c = allConsignees.Where(x => x.ConsigneeId == config.ConsigneeId).FirstOrDefault();
                    if (c == null)
                    {
                        Consignee addC = App.WCFClient.getConsignee(config.ConsigneeId, App.myGlobals.session.ActiveSessionId);
                        if (addC != null)
                        {
                            App.myGlobals.consigneeList.Add(addC);
                        }
                    }
                    else
                    {
                        App.myGlobals.consigneeList.Add(c);
                    }
                }

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Export Countries");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Export Countries");
                reading = File.Open(path + "ExportCountries.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.ExportCountryList = (List<ExportCountry>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                App.myGlobals.ExportCountryList.OrderBy(x => x.Country);
                currentCount = currentCount + App.myGlobals.ExportCountryList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Grain Carriers");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Grain Carriers");
                reading = File.Open(path + "GrainCarriers.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.carrierList = (List<GrainCarrier>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                App.myGlobals.carrierList.OrderBy(x => x.CarrierType);
                currentCount = currentCount + App.myGlobals.carrierList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Sample Methods");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Sample Methods");
                reading = File.Open(path + "SampleMethods.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.sampleMethodList = (List<SampleMethod>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                App.myGlobals.sampleMethodList.OrderBy(x => x.ProbeMethod);
                currentCount = currentCount + App.myGlobals.sampleMethodList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Sample Method Info");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Sample Method Info");
                App.myGlobals.companyCarrierSampleMethodList = App.WCFClient.getAllCompanyCarrierSampleMethodsByInspectionCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                // This linking step needs carrierList and sampleMethodList, so it must stay after
                // both files are read.
                foreach (CompanyCarrierSampleMethod c in App.myGlobals.companyCarrierSampleMethodList)
                {
                    c.GrainCarrier = App.myGlobals.carrierList.Where(x => x.GrainCarrierId == c.GrainCarrierId).FirstOrDefault();
                    c.SampleMethod = App.myGlobals.sampleMethodList.Where(x => x.SampleMethodId == c.SampleMethodId).FirstOrDefault();
                }
                currentCount = currentCount + App.myGlobals.companyCarrierSampleMethodList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Customers");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Customers");
                // Customer configs are downloaded in pages of at most 500, using the current list
                // size as the offset. With 1200 customers the calls ask for 500 at offset 0, 500
                // at offset 500, then the remaining 200 at offset 1000.
                App.myGlobals.customerList = new List<CustomerConfig>();
                int previousCustomerCount;
                // The loop ends once the list reaches the reported count, or when a page adds
                // nothing, which keeps a short server answer from repeating forever.
                do
                {
                    previousCustomerCount = App.myGlobals.customerList.Count;
                    // When fewer than 500 remain, only the remainder is requested.
                    if (customerCount - App.myGlobals.customerList.Count < 500)
                    {
                        App.myGlobals.customerList.AddRange(App.WCFClient.getAllCustomerConfigsbyCompany
                            (App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.customerList.Count, (customerCount - App.myGlobals.customerList.Count),
                            App.myGlobals.session.ActiveSessionId));
                        // This remainder is measured after AddRange has already grown the list.
                        currentCount = currentCount + (customerCount - App.myGlobals.customerList.Count);
                    }
                    else
                    {
                        App.myGlobals.customerList.AddRange(App.WCFClient.getAllCustomerConfigsbyCompany
                            (App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.customerList.Count, 500,
                            App.myGlobals.session.ActiveSessionId));
                        currentCount = currentCount + 500;
                    }
                    this.Dispatcher.Invoke(DispatcherPriority.Normal,
                        new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));
                }
                while (App.myGlobals.customerList.Count < customerCount && App.myGlobals.customerList.Count > previousCustomerCount);
                App.myGlobals.customerList.OrderBy(x => x.Location);
                // Every config without an attached Customer gets one fetched from the service, one
                // call per config; later code reads the customer through CustomerConfig.Customer.
                foreach (CustomerConfig config in App.myGlobals.customerList)
                {
                    if (config.Customer == null)
                    {
                        config.Customer = App.WCFClient.getCustomer(config.CustomerId, App.myGlobals.session.ActiveSessionId);
                    }
                }

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Inspectors");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Inspectors");
                // Inspectors, service points and fee definitions are scoped by the
                // InspectionCompany object of currentCompanyConfig, so that object must have been
                // loaded with the config.
                App.myGlobals.inspectorList = App.WCFClient.getAllInspectorsbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                App.myGlobals.inspectorList.OrderBy(x => x.Name);
                currentCount = currentCount + App.myGlobals.inspectorList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Service Points");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Service Points");
                App.myGlobals.servicePointList = App.WCFClient.getAllServicePointsbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                App.myGlobals.servicePointList.OrderBy(x => x.FullAddress.City);
                currentCount = currentCount + App.myGlobals.servicePointList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Inspection Types");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Inspection Types");
                reading = File.Open(path + "InspectionTypes.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.inspectionTypeList = (List<InspectionType>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                currentCount = currentCount + App.myGlobals.inspectionTypeList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                // The inspection cache is reset to empty with no refresh time, and the refresh
                // text is updated asynchronously with a null time.
                App.myGlobals.lastInspectionRefreshTime = null;;
                App.myGlobals.inspectionList = new List<POCO_Entities.Inspection>();
                Action delegateUpdateRefresh = () => UpdateRefreshText(null);
                Dispatcher.BeginInvoke(delegateUpdateRefresh);

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Agricultural Product Standards");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Agricultural Product Standards");
                reading = File.Open(path + "Products.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.productList = (List<Product>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                currentCount = currentCount + App.myGlobals.productList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                // Unofficial commodities from the service are appended to the file list, so
                // classes and ACC abbreviations below can link to either kind, and both are
                // counted.
                reading = File.Open(path + "Commodities.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.commodityList = (List<Commodity>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                App.myGlobals.commodityList.AddRange(App.WCFClient.getUnofficialCommodities(App.myGlobals.session.ActiveSessionId));
                currentCount = currentCount + App.myGlobals.commodityList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                reading = File.Open(path + "Classes.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.classList = (List<Class>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                currentCount = currentCount + App.myGlobals.classList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                reading = File.Open(path + "Subclasses.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.subclassList = (List<Subclass>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                currentCount = currentCount + App.myGlobals.subclassList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                // Links are built bottom up: subclass to class, class to commodity, commodity to
                // product, all after the four lists are loaded. SingleOrDefault throws when an id
                // matches more than one entry, and that exception reaches the outer catch.
                foreach (Subclass s in App.myGlobals.subclassList)
                {
                    s.Class = App.myGlobals.classList.Where(x => x.ClassId == s.ClassId).SingleOrDefault();
                }
                foreach (POCO_Entities.Class c in App.myGlobals.classList)
                {
                    c.Commodity = App.myGlobals.commodityList.Where(x => x.CommodityId == c.CommodityId).SingleOrDefault();
                }
                foreach (Commodity c in App.myGlobals.commodityList)
                {
                    c.Product = App.myGlobals.productList.Where(x => x.ProductId == c.ProductId).SingleOrDefault();
                }

                reading = File.Open(path + "ACCAbbreviations.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.accAbbreviationList = (List<ACCAbbreviation>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                App.myGlobals.accAbbreviationList.AddRange(App.WCFClient.getUnofficialACCAbbreviations(App.myGlobals.session.ActiveSessionId));
                currentCount = currentCount + App.myGlobals.accAbbreviationList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));
                // Abbreviations link only the levels whose ids are set, so one can point at a
                // commodity alone, or also at a class and a subclass.
                foreach (ACCAbbreviation acc in App.myGlobals.accAbbreviationList)
                {
                    if (acc.CommodityId.HasValue)
                        acc.Commodity = App.myGlobals.commodityList.Where(x => x.CommodityId == acc.CommodityId).SingleOrDefault();
                    if (acc.ClassId.HasValue)
                        acc.Class = App.myGlobals.classList.Where(x => x.ClassId == acc.ClassId).SingleOrDefault();
                    if (acc.SubclassId.HasValue)
                        acc.Subclass = App.myGlobals.subclassList.Where(x => x.SubclassId == acc.SubclassId).SingleOrDefault();
                }

                reading = File.Open(path + "Grades.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.gradeList = (List<Grade>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                // Grades take the same official-plus-unofficial merge as commodities and
                // abbreviations.
                App.myGlobals.gradeList.AddRange(App.WCFClient.getUnofficialGrades(App.myGlobals.session.ActiveSessionId));
                currentCount = currentCount + App.myGlobals.gradeList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                reading = File.Open(path + "CAFs.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.cafList = (List<CommodityAnalyticalFactor>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                currentCount = currentCount + App.myGlobals.cafList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Factors");
                reading = File.Open(path + "Factors.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.factorList = (List<Factor>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                currentCount = currentCount + App.myGlobals.factorList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                // Analytical factors are linked after both the factor list and the merged
                // abbreviation list exist; unmatched ids leave null references.
                foreach (CommodityAnalyticalFactor caf in App.myGlobals.cafList)
                {
                    caf.Factor = App.myGlobals.factorList.Where(x => x.FactorId == caf.FactorId).FirstOrDefault();
                    caf.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == caf.ACCAbbreviationId).FirstOrDefault();
                }

                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Factor Limits");
                reading = File.Open(path + "Limits.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.limitList = (List<Limit>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                currentCount = currentCount + App.myGlobals.limitList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Initializing Grade Calculator");
                // The grade calculator gets references to the cached lists rather than copies, so
                // later changes to those lists are visible to it.
                App.myGlobals.grain_factor_definitions = new GradeCalculation.GrainFactorData();
                App.myGlobals.grain_factor_definitions.productTypes = App.myGlobals.productList;
                App.myGlobals.grain_factor_definitions.commodityTypes = App.myGlobals.commodityList;
                App.myGlobals.grain_factor_definitions.classTypes = App.myGlobals.classList;
                App.myGlobals.grain_factor_definitions.subclassTypes = App.myGlobals.subclassList;
                App.myGlobals.grain_factor_definitions.accAbreviationTypes = App.myGlobals.accAbbreviationList;
                App.myGlobals.grain_factor_definitions.cafTypes = App.myGlobals.cafList;
                App.myGlobals.grain_factor_definitions.factors = App.myGlobals.factorList;
                App.myGlobals.grain_factor_definitions.factorLimits = App.myGlobals.limitList;

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Initializing Inspection Data");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Initializing Inspection Data");
                // Each cached inspection is resolved against the lists loaded above; ids not in
                // the cache are fetched from the service where a fetch is shown, and other misses
                // stay null.
                foreach (Inspection i in App.myGlobals.inspectionList)
                {
                    i.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == i.ACCAbbreviationId).FirstOrDefault();
                    i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault();
                    if (i.CustomerConfig == null)
                        i.CustomerConfig = App.WCFClient.getCustomerConfig(i.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                    if (i.CustomerConfig != null && i.CustomerConfig.Customer == null)
                        i.CustomerConfig.Customer = App.WCFClient.getCustomer(i.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                    i.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigLocationId).FirstOrDefault();
                    if (i.CustomerConfigLocation == null)
                        i.CustomerConfigLocation = App.WCFClient.getCustomerConfig(i.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);
                    if (i.CustomerConfigLocation != null && i.CustomerConfigLocation.Customer == null)
                        i.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(i.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
                    i.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == i.CompanyCarrierSampleMethodId).FirstOrDefault();
                    i.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId).FirstOrDefault();
                    i.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.InspectionTypeId == i.InspectionTypeId).FirstOrDefault();
                    i.Consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == i.ConsigneeId).FirstOrDefault();
                    i.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == i.InspectorId).FirstOrDefault();
                    i.InspectionCompanyConfig = App.myGlobals.inspectionCompanyConfigList.Where(x => x.InspectionCompanyConfigId == i.InspectionCompanyConfigId).FirstOrDefault();
                    if (i.InspectionCompanyConfig == null)
                        i.InspectionCompanyConfig = App.WCFClient.getInspectionCompanyConfig(i.InspectionCompanyConfigId, App.myGlobals.session.ActiveSessionId);
                    if (i.InspectionCompanyConfig != null)
                        i.InspectionCompanyConfig.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
                    i.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == i.ServicePointId).FirstOrDefault();
                    // A service point is fetched only for a nonzero id, so an inspection with
                    // ServicePointId 0 keeps a null ServicePoint without a service call.
                    if (i.ServicePoint == null && i.ServicePointId != 0)
                    {
                        i.ServicePoint = App.WCFClient.getServicePoint(i.ServicePointId, App.myGlobals.session.ActiveSessionId);
                    }

                    // Factor references are reattached for any factor data already on the
                    // inspection; no factor data is fetched here.
                    foreach (InspectionFactorData data in i.InspectionFactorDatas)
                    {
                        data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                    }
                }

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Fee Definitions");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Fee Definitions");
                App.myGlobals.feeList = App.WCFClient.getFeeDefinitionsByCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                currentCount = currentCount + App.myGlobals.feeList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Shortcuts");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Shortcuts");
                // Remark shortcuts are requested by company while user shortcuts are requested by
                // user. Their counts enter currentCount without a bar update here; the next update
                // includes them.
                App.myGlobals.remarksShortcutList = App.WCFClient.getRemarksShortcuts(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                currentCount = currentCount + App.myGlobals.remarksShortcutList.Count();
                App.myGlobals.shortcutList = App.WCFClient.getShortcutsForUser(App.myGlobals.currentUser.UserId, App.myGlobals.session.ActiveSessionId);
                currentCount = currentCount + App.myGlobals.shortcutList.Count();

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Aflatoxin Remarks");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Aflatoxin Remarks");
                reading = File.Open(path + "AflatoxinRemarks.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.aflatoxinRemarksList = (List<AflatoxinRemarks>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                App.myGlobals.aflatoxinRemarksList.OrderBy(x => x.TestMethod);
                currentCount = currentCount + App.myGlobals.aflatoxinRemarksList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Rights Definitions");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Rights Definitions");
                reading = File.Open(path + "RightsDefinitions.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.rightsDefinitionsList = (List<RightsDefinition>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                currentCount = currentCount + App.myGlobals.rightsDefinitionsList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: LoadResourcesBackground(): Loading Vomitoxin Remarks");
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateLoadingMessage), "Vomitoxin Remarks");
                reading = File.Open(path + "VomitoxinRemarks.xml", FileMode.Open,
                    FileAccess.Read, FileShare.None);
                formatter = new BinaryFormatter();
                App.myGlobals.vomitoxinRemarksList = (List<VomitoxinRemarks>)formatter.Deserialize(reading);
                if (reading != null)
                    reading.Close();
                App.myGlobals.vomitoxinRemarksList.OrderBy(x => x.VomitoxinRemarksId);
                currentCount = currentCount + App.myGlobals.vomitoxinRemarksList.Count();
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), (int)((currentCount / totalCount) * 100));

                // The bar is forced to 100 before the popup is hidden, whatever the running count
                // reached.
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(UpdateProgressBar), 100);
                this.Dispatcher.Invoke(DispatcherPriority.Normal,
                    new WaitCallback(HideLoadingPopup), null);

                // IsResourcesLoaded is set only after every section above has finished, and after
                // the popup is closed.
                App.myGlobals.IsResourcesLoaded = true;
                // The INI settings are loaded only if the configured file exists; otherwise
                // configSource keeps its previous value.
                if (File.Exists(App.myGlobals.configFile))
                {
                    App.myGlobals.configSource = new Nini.Config.IniConfigSource(App.myGlobals.configFile);
                }
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Arrow; // Set Cursor
                }));
            }
            catch (Exception ex)
            {
                // Any exception that escapes the steps above, including file, deserialization and
                // service errors, is logged as critical.
                App.myGlobals.logger.LogCritical(ex.ToString());
                // Posts the exit menu handler to the UI thread with null arguments, so a failed
                // load ends in the same path as choosing Exit.
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    App.myGlobals.BRIROTORMainWindow.RadMenuItem_Exit_Click(null, null);
                }));
            }
        }
        #endregion
    }
}
