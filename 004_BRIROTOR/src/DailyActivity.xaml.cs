/*
 * Runs the data-gathering and printing steps of the daily activity report off the UI thread.
 * DailyActivityThread holds a DailyActivityThreadData object and the DailyActivity page.
 * getInvoices fills the data object's invoice list and metric-ton total from WCF calls, and
 * reports progress and completion back to the page through its Dispatcher. printReport sends the
 * PDF named by fileLocation to a printer the user picks and then deletes the file.
 * DailyActivityThreadData carries the inputs, results and grid references shared between the page
 * and the worker.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using POCO_Entities;
using System.Threading;
using BRIROTOR.ContentPages;
using Telerik.Windows.Controls.FixedDataDocument;
using Telerik.Windows.Documents.FormatProviders.Xaml;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using BitFactory.Logging;
using PDFCreation;
using O2S.Components.PDFRender4NET;
using O2S.Components.PDFRender4NET.Printing;
using System.Drawing.Printing;
using Telerik.Windows.Data;

namespace BRIROTOR
{
    public class DailyActivityThread
    {
        public DailyActivityThread(DailyActivityThreadData data, DailyActivity classInstance)
        {
            this.daData = data;
            this.da = classInstance;
           
        }

        public void printReport()
        {
            PDFFile file = PDFFile.Open(daData.fileLocation); 
            file.SerialNumber = "YOUR-PDFRENDER4NET-SERIAL-NUMBER";
            PrinterSettings ps = new PrinterSettings();

            string printername = ""; 

            // Invoke is synchronous, so the worker waits until the printer dialog closes and
            // printername holds its result before the check below.
            Application.Current.Dispatcher.Invoke(new Action(() => 
            {
                printerSelectPopup ps2 = new printerSelectPopup();
                ps2.Owner = App.myGlobals.BRIROTORMainWindow;
                ps2.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                ps2.ShowDialog();
                printername = ps2.PrinterName;
            }));
            
            // A blank choice leaves ps as a new PrinterSettings, which targets the system's
            // default printer.
            if (!string.IsNullOrWhiteSpace(printername))
            {
                ps.PrinterName = printername;
            }

            PDFPrintSettings fd = new PDFPrintSettings(ps);

            file.Print((fd));

            // Disposing first releases the document before its file is deleted.
            file.Dispose();

            try
            {
                // Any exception from the delete is caught and discarded, so the method returns
                // normally even if the file remains.
                File.Delete(daData.fileLocation);
            }
            catch (Exception ex)
            { }
        }

        /// <summary>
        /// Fills invList and totalMetricTons, then signals GetDAReportDataCompleted with
        /// "Finished", or "NotFinished" if a service call fails.
        /// </summary>
        public void getInvoices() 
        {
            // Page size for the company-wide fetch below.
            int numToGet = 100;
            int maxInvoices = 0;
            try
            {
                // The total count bounds the paging loop. If this call throws, the page is told
                // "NotFinished" and nothing else is fetched.
                maxInvoices = App.WCFClient.getInvoiceCount(App.myGlobals.currentCompanyConfig.InspectionCompanyId, daData.startDate, daData.endDate, App.myGlobals.session.ActiveSessionId);
            }
            catch 
            {
               da.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    da.GetDAReportDataCompleted("NotFinished");
                                }));
               return;
            }

            // Reset on each run, so a rerun does not append to the previous results.
            daData.invList = new List<Invoice>();

            try
            {

            // With a customer chosen, all of that customer's invoices come back in one call, with
            // no paging and no progress messages.
            if (daData.selectedCustomer != null)
            {
                daData.invList = App.WCFClient.getAllInvoicesbyCustomerandDateRange(daData.selectedCustomer.CustomerId, daData.startDate, daData.endDate, App.myGlobals.session.ActiveSessionId).ToList();
            }
            else
            {
                // Company-wide invoices are fetched in pages of numToGet, each starting at the
                // current list count. With 250 invoices, pages of 100, 100 and 50 are fetched. If
                // the server returns fewer than asked, the loop keeps requesting until a page
                // comes back empty.
                int before;
                do
                {
                    before = daData.invList.Count;
                    if ((maxInvoices - daData.invList.Count) < numToGet)
                    {
                        daData.invList.InsertRange(daData.invList.Count, App.WCFClient.getAllInvoicesbyCompanyandDateRange(App.myGlobals.currentCompanyConfig.InspectionCompanyId, daData.startDate, daData.endDate, daData.invList.Count, (maxInvoices - daData.invList.Count), App.myGlobals.session.ActiveSessionId).ToList());
                        da.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            // The lambda reads invList.Count when the UI thread runs it, so the
                            // number shown may already include later pages.
                            da.UpdateProgress(daData.invList.Count + " out of " + maxInvoices + " invoices gathered.");
                        }));
                    }
                    else
                    {
                        daData.invList.InsertRange(daData.invList.Count, App.WCFClient.getAllInvoicesbyCompanyandDateRange(App.myGlobals.currentCompanyConfig.InspectionCompanyId, daData.startDate, daData.endDate, daData.invList.Count, numToGet, App.myGlobals.session.ActiveSessionId).ToList());
                        da.Dispatcher.BeginInvoke(new Action(() =>
                        {
                            da.UpdateProgress(daData.invList.Count + " out of " + maxInvoices + " invoices gathered.");
                        }));
                    }
                }

                while (daData.invList.Count < maxInvoices && daData.invList.Count > before);
            }

           // Keeps invoices with no inspection and those whose inspection has IsImported false or
           // null; invoices with imported inspections are dropped.
           daData.invList = daData.invList.Where(x => (x.Inspection != null && (x.Inspection.IsImported == false || x.Inspection.IsImported == null)) || x.Inspection == null).ToList();
           if (daData.selectedCustomer != null)
           {
               da.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        da.UpdateProgress("Calculating Metric Tons...");
                    }));

               // Metric tons come from the server for the same date range: by customer here, by
               // company in the else branch, with the other ID passed as null. The filter above
               // does not affect this total.
               daData.totalMetricTons = App.WCFClient.GetMetricTons(null, daData.selectedCustomer.CustomerId, daData.startDate, daData.endDate, App.myGlobals.session.ActiveSessionId);
           }
           else
           {
               da.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        da.UpdateProgress("Calculating Metric Tons...");
                    }));

               daData.totalMetricTons = App.WCFClient.GetMetricTons(App.myGlobals.currentCompanyConfig.InspectionCompanyId, null, daData.startDate, daData.endDate, App.myGlobals.session.ActiveSessionId);
           }
            }
            catch
            {
               da.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    da.GetDAReportDataCompleted("NotFinished");
                                }));
               return;
            }
           // Both BeginInvoke calls go to the same dispatcher at the same priority, so the
           // "Finished" progress text is queued before the completion callback.
           da.Dispatcher.BeginInvoke(new Action(() =>
            {
                da.UpdateProgress("Finished");
            }));
           Thread.Sleep(100);
           da.Dispatcher.BeginInvoke(new Action(() =>
                                {
                                    da.GetDAReportDataCompleted("Finished");
                                }));
          
        }

        /// <summary>
        /// Both set once in the constructor; getInvoices writes its results into daData.
        /// </summary>
        DailyActivityThreadData daData;
        BRIROTOR.ContentPages.DailyActivity da;
    }
    /// <summary>
    /// Plain holder passed between the DailyActivity page and DailyActivityThread. The worker reads
    /// selectedCustomer, startDate, endDate and fileLocation, and writes invList and
    /// totalMetricTons.
    /// </summary>
    public class DailyActivityThreadData
    {   
        public DailyActivityThreadData() { }
        public CustomerConfig selectedCustomer { get; set; }
        public DateTime startDate { get; set; }
        public DateTime endDate { get; set; }
        /// <summary>
        /// Null until getInvoices runs; afterwards it holds only invoices that pass the
        /// imported-inspection filter.
        /// </summary>
        public List<Invoice> invList;
        /// <summary>
        /// Kept as the string returned by GetMetricTons.
        /// </summary>
        public string totalMetricTons { get; set; }
        public Thread DailyActivityThread;
        public decimal totalfeeamount;
        public bool isThreadAlive;
        public Telerik.Windows.Controls.RadDataPager radDataPager1;
        public Telerik.Windows.Controls.RadGridView reportSummaryGrid;
        public Telerik.Windows.Controls.RadGridView reportGrid;

        public string servicePts { get; set; }
        public string fileLocation { get; set; }

        public bool printSummaryOnly { get; set; }

       
    }
}
