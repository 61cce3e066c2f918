/*
 * Performs an inspection search and reports the outcome to the main window through its dispatcher.
 * Search reads the filter values from the shared SearchThreadData and asks the WCF service how
 * many inspections match. It then fetches the matches in one call or in pages of up to 100,
 * storing them in the data object's results. Each result's related objects are filled from the
 * application's cached lookup lists. Customer configs missing from the cache are fetched from the
 * service, and so is every company config. SearchBtnComplete then receives "Finished" or "Error".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Threading;
using POCO_Entities;
using System.Threading;

namespace BRIROTOR
{
    public class SearchThread
    {
        public SearchThreadData searchThreadData;
        public MainWindow mainWindowSearchPage;

        /// <summary>
        /// Both references are kept as given, so Search writes numInsp and results into the same
        /// SearchThreadData object the caller holds.
        /// </summary>
        public SearchThread(SearchThreadData data, MainWindow classInstance)
        {
            this.searchThreadData = data;
            this.mainWindowSearchPage = classInstance;
        }

        public void Search()
        {
            // The filters are copied to locals once, so the count call and every page request use
            // the same values.
            int inspectionCompanyId = searchThreadData.inspectionCompanyId;
            string identification = searchThreadData.identification;
            string panTicketNumber = searchThreadData.panTicketNumber;
            string certNumber = searchThreadData.certNumber;
            ServicePoint servicePoint = searchThreadData.servicePoint;
            CustomerConfig customerConfig = searchThreadData.customerConfig;
            CertificateTypeServiceType certType = searchThreadData.certType;
            bool? isProofed = searchThreadData.isProofed;
            bool? isPrinted = searchThreadData.isPrinted;
            DateTime? startDate = searchThreadData.startDate;
            DateTime? endDate = searchThreadData.endDate;
            App.myGlobals.logger.LogStatus("SearchThread.cs: SearchBtn_Click: send items to wcf - SearchInspectionsCount");
            try
            {
                // A failure of the count call, the later fetches or the lookups is reported as "Error".
                searchThreadData.numInsp = App.WCFClient.SearchInspectionsCount(inspectionCompanyId, identification, panTicketNumber, certNumber, servicePoint, customerConfig, certType, isProofed, isPrinted, startDate, endDate, App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception)
            {
                mainWindowSearchPage.Dispatcher.BeginInvoke(new Action(() => { mainWindowSearchPage.SearchBtnComplete("Error"); }));
                return;
            }
            try
            {
            List<Inspection> FinalResultList = new List<Inspection>();
            int searchLimit = 100;
            // With at most 100 matches, including zero, a single call is made from offset 0 with
            // -1 as the count, and results is set even if the list stays empty.
            if (searchThreadData.numInsp <= searchLimit)
            {
                FinalResultList.AddRange(App.WCFClient.SearchInspections(inspectionCompanyId, identification, panTicketNumber, certNumber, servicePoint, customerConfig, certType, isProofed, isPrinted, startDate, endDate, FinalResultList.Count(), -1, App.myGlobals.session.ActiveSessionId));
                searchThreadData.results = FinalResultList;
            }

            else
            {
                // Example: 250 matches gives a request for 100 at offset 0, then 100 at offset
                // 100, then the remaining 50 at offset 200, after which the count reaches 250 and
                // the loop ends.
                do
                {
                    int countBefore = FinalResultList.Count();
                    // When fewer than 100 remain, only the exact remainder is requested, with the
                    // long count cast to int.
                    if (((searchThreadData.numInsp - FinalResultList.Count()) < searchLimit))
                    {
                        FinalResultList.AddRange(App.WCFClient.SearchInspections(inspectionCompanyId, identification, panTicketNumber, certNumber, servicePoint, customerConfig, certType, isProofed, isPrinted, startDate, endDate, FinalResultList.Count(), (int)(searchThreadData.numInsp - FinalResultList.Count()), App.myGlobals.session.ActiveSessionId));
                        searchThreadData.results = FinalResultList;
                    }
                    else
                    {
                        FinalResultList.AddRange(App.WCFClient.SearchInspections(inspectionCompanyId, identification, panTicketNumber, certNumber, servicePoint, customerConfig, certType, isProofed, isPrinted, startDate, endDate, FinalResultList.Count(), searchLimit, App.myGlobals.session.ActiveSessionId));
                        searchThreadData.results = FinalResultList;
                    }
                    // Stops when a call adds nothing, so a count that no longer matches the
                    // server's data cannot loop forever; results then holds whatever was fetched.
                    if (FinalResultList.Count() == countBefore)
                        break;
                } while (FinalResultList.Count() < searchThreadData.numInsp);
            }

            // results is the same list object as FinalResultList, so the items are completed in
            // place.
            foreach (Inspection item in searchThreadData.results)
            {
                // FirstOrDefault leaves a reference null when its id is not in the cached list;
                // only the two customer fields fall back to a service call.
                item.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == item.ACCAbbreviationId).FirstOrDefault();
                item.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == item.CustomerConfigId).FirstOrDefault();

 
                if (item.CustomerConfig == null)
                    item.CustomerConfig = App.WCFClient.getCustomerConfig(item.CustomerConfigId, App.myGlobals.session.ActiveSessionId);

                item.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == item.CustomerConfigLocationId).FirstOrDefault();
                if (item.CustomerConfigLocation == null)
                    item.CustomerConfigLocation = App.WCFClient.getCustomerConfig(item.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);

                item.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == item.CompanyCarrierSampleMethodId).FirstOrDefault();


                item.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == item.CertificateTypeServiceTypeId).FirstOrDefault();
                item.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.InspectionTypeId == item.InspectionTypeId).FirstOrDefault();
                item.Consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == item.ConsigneeId).FirstOrDefault();
                item.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == item.InspectorId).FirstOrDefault();
                // This is fetched from the service for every result, so each inspection costs at
                // least one extra call.
                item.InspectionCompanyConfig = App.WCFClient.getInspectionCompanyConfig(item.InspectionCompanyConfigId, App.myGlobals.session.ActiveSessionId);
                item.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == item.ServicePointId).FirstOrDefault();
                
                // Each factor entry gets its Factor from the cached list; a null
                // InspectionFactorDatas throws, and the catch below reports that as Error.
                foreach (InspectionFactorData data in item.InspectionFactorDatas)
                {
                    data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                }
            }
            }
            catch (Exception)
            {
                // Results already stored stay in searchThreadData.results when Error is reported.
                mainWindowSearchPage.Dispatcher.BeginInvoke(new Action(() => { mainWindowSearchPage.SearchBtnComplete("Error"); }));
                return;
            }
            // BeginInvoke queues the completion call on the window's dispatcher thread and returns
            // without waiting for it.
            mainWindowSearchPage.Dispatcher.BeginInvoke(new Action(() => { mainWindowSearchPage.SearchBtnComplete("Finished"); }));
        }
    }

    /// <summary>
    /// Shared between the caller and SearchThread: the caller fills in the filters, and Search
    /// fills in numInsp and results.
    /// </summary>
    public class SearchThreadData
    {
        public int inspectionCompanyId;
        public string identification;
        public string panTicketNumber;
        public string certNumber;
        public ServicePoint servicePoint;
        public CustomerConfig customerConfig;
        public CertificateTypeServiceType certType;
        public bool? isProofed;
        public bool? isPrinted;
        public DateTime? startDate;
        public DateTime? endDate;
        public int startpoint;
        public int endpoint;
        /// <summary>
        /// Held as a long, compared with list counts and cast to int when the final page is
        /// requested.
        /// </summary>
        public long numInsp;
        public List<Inspection> results;
        public bool isThreadAlive;
        public Thread searchThread;    
    }
}
