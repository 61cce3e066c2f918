/*
 * Fetches report data for a chosen date range and prints it as a PDF, alongside a grid of extra
 * items. On print, the page checks the two dates, shows a progress window and starts a background
 * thread that calls the report service. That thread posts RetrieveDataComplete back to the UI
 * thread with "Error" or "Finished". On success the page builds a PDF from the fetched report,
 * asks for a printer, prints the file and deletes it. On load the page fills the additional-items
 * grid and presets the dates to the previous month, and each finished cell edit sends the item
 * list back to the service.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media;
using System.Windows.Media.Animation;
using Telerik.Windows.Controls;
using BRIROTOR.ContentPages;
using POCO_Entities;
using System.Threading;
using POCO_Entities.CALLENIX922Report;
using System.IO;
using Telerik.Windows.Documents;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using PDFCreation;
using O2S.Components.PDFRender4NET;
using O2S.Components.PDFRender4NET.Printing;


namespace BRIROTOR.ContentPages
{
    public partial class _922Report : Page
    {
        /// <summary>
        /// Progress window created in PrintBtn_Click and closed by RetrieveDataComplete.
        /// </summary>
        radProgress progress;

        public _922Report()
        {
            InitializeComponent();

        }

        private void DetailReport_Click(object sender, RoutedEventArgs e)
        {
            
        }

        private void PrintBtn_Click(object sender, RoutedEventArgs e)
        {
            // Both pickers must hold a date before the order of the dates is checked, since
            // SelectedDate is nullable.
            if (StartDateSelector.SelectedDate == null || EndDateSelector.SelectedDate == null)
            {
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please make sure to select a start and end date.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
            else
            {
                // Equal dates pass, and that single day is still covered because the worker moves
                // the end date one day later.
                if (StartDateSelector.SelectedDate > EndDateSelector.SelectedDate)
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "The start date cannot be greater than the end date.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                else
                {
                    // Show is modeless, so the UI thread stays free to run the completion the
                    // worker posts back through the dispatcher.
                    progress = new radProgress("Gathering Data...", string.Empty);
                    progress.Owner = App.myGlobals.BRIROTORMainWindow;
                    progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                    progress.Show();
                    progress.Activate();
                    // The worker gets this page so it can dispatch back to it, and the dates are
                    // captured as they are at the click.
                    CALLENIX922ReportThreadObj = new CALLENIX922ReportThread(this, StartDateSelector.SelectedDate.Value, EndDateSelector.SelectedDate.Value);
                    CALLENIX922ReportThread_Thread = new System.Threading.Thread(CALLENIX922ReportThreadObj.RetrieveData);
                    // As a background thread it does not keep the process alive if the application
                    // exits during the service call.
                    CALLENIX922ReportThread_Thread.IsBackground = true;
                    CALLENIX922ReportThread_Thread.Name = "CALLENIX922ReportThread";
                    CALLENIX922ReportThread_Thread.Start();
                }
            }
        }
        /// <summary>
        /// Holds the most recent worker, whose report field RetrieveDataComplete reads on success.
        /// </summary>
        public CALLENIX922ReportThread CALLENIX922ReportThreadObj;
        public Thread CALLENIX922ReportThread_Thread;
        /// <summary>
        /// Runs on the UI thread, posted by CALLENIX922ReportThread. The state is "Error" when the
        /// service call failed. Otherwise it is "Finished", and CALLENIX922ReportThreadObj.report holds
        /// the data.
        /// </summary>
        public void RetrieveDataComplete(object state)
        {
            // Closed on both the error and the success path, before any alert or print dialog
            // appears.
            progress.Close();
            if (state == "Error")
            {
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Could not generate report. Please try again later.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
            else
            {
                Boolean hasErrors = false;
                // The PDF builder is pointed at the Templates folder under the application's base
                // directory.
                CALLENIX922_PDF pdf = new CALLENIX922_PDF(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".\\Templates\\"));
                try
                {
                    // The print step below opens the file named by pdf.filename.
                    pdf.Create922Report(CALLENIX922ReportThreadObj.report);
                }
                catch (Exception ex)
                {
                    // The flag keeps the print step from running when the report could not be
                    // built.
                    hasErrors = true;
                    App.myGlobals.logger.LogError("Error creating 922 report: \r\n" + ex.ToString());
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Could not generate report. Please try again later.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                }

                if (!hasErrors)
                {
                    #region SuccessCode

                    try
                    {
                        // The Windows Forms dialog is used because the PDF printer settings are
                        // built from its System.Drawing PrinterSettings.
                        System.Windows.Forms.PrintDialog dialog = new System.Windows.Forms.PrintDialog();
                        // If the dialog is cancelled, nothing is printed and the delete below does
                        // not run.
                        if (System.Windows.Forms.DialogResult.OK == dialog.ShowDialog())
                        {
                            PDFFile pdfFile = PDFFile.Open(pdf.filename);
                            pdfFile.SerialNumber = "YOUR-PDFRENDER4NET-SERIAL-NUMBER";
                            
                            
                            System.Drawing.Printing.PrinterSettings printerSettings = dialog.PrinterSettings;
                            PDFPrintSettings printSettings = new PDFPrintSettings(printerSettings);
                            // Each PDF page is scaled to fit the printer's printable area.
                            printSettings.PageScaling =  PageScaling.PageToPrintableArea;
                            
                            pdfFile.Print(printSettings);

                            // Disposed before the delete so the open file is released first.
                            pdfFile.Dispose();
                            try
                            {
                                // A failed delete is ignored, since the report has already been
                                // printed.
                                File.Delete(pdf.filename);
                            }
                            catch (Exception)
                            {

                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        // Errors from the dialog, opening, printing or disposing land here and are
                        // logged as critical, while build errors were logged above.
                        App.myGlobals.logger.LogCritical("922 report printing issue: \r\n" + ex.ToString());
                        RadWindow.Alert(new DialogParameters()
                        {
                            Content = "Unable to print report due to printer driver error." + Environment.NewLine + "Please either try again later or contact your technical support.",
                            Owner = App.myGlobals.BRIROTORMainWindow
                        });
                    }
                    #endregion
                }
            }
        }

        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            // Max and min are equal, so the grid height is fixed: a content height of 600 gives
            // exactly 497.
            OCISGrid.MaxHeight = App.myGlobals.contentHeight - 97;
            OCISGrid.MinHeight = App.myGlobals.contentHeight - 97;
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            List<CALLENIX922AdditionalItem> items;
            try
            {
                // Items are loaded for the current inspection company and session.
                items = App.WCFClient.Get922AdditionalItems(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                // An empty list hides the whole panel and leaves the grid unbound.
                if (items.Count() == 0)
                {
                    AdditionalItemsPanel.Visibility = Visibility.Collapsed;
                }
                else
                {
                    OCISGrid.ItemsSource = items;
                    OCISGrid.Rebind();
                }
            }
            catch (Exception ex)
            {
                // A failed load is only logged, so the panel stays with an empty grid and the date
                // presets below still run.
                App.myGlobals.logger.LogError("Error getting 922 additional items: \r\n" + ex.ToString());
            }

            //Lets set as one month back to current date 

            DateTime theDate = DateTime.Today;
            // Worked example: any day in March gives a start of 1 February and an end of 28 or 29
            // February, and in January AddMonths(-1) moves back to December of the year before.
            DateTime FirstDayOfCurrentMonth = new DateTime(theDate.Year, theDate.Month, 1);
            DateTime PrevMonth = FirstDayOfCurrentMonth.AddMonths(-1);
            int NoOfDaysInMon = DateTime.DaysInMonth(PrevMonth.Year, PrevMonth.Month);
            DateTime LastDayPrevMonth = new DateTime(PrevMonth.Year, PrevMonth.Month, NoOfDaysInMon);
            this.StartDateSelector.SelectedDate = PrevMonth;
            // The end is the last day itself, and the worker adds one day so the range reaches the
            // end of that day.
            this.EndDateSelector.SelectedDate = LastDayPrevMonth;
        }

        private void OCISGrid_CellEditEnded(object sender, Telerik.Windows.Controls.GridViewCellEditEndedEventArgs e)
        {
            // ItemsSource is the List bound in Page_Loaded, and the whole list is sent back after
            // every single cell edit.
            List<CALLENIX922AdditionalItem> items = (List<CALLENIX922AdditionalItem>)this.OCISGrid.ItemsSource;
            try
            {
                App.WCFClient.Update922AdditionalItems(items, App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Error updating 922 additional items: \r\n" + ex.ToString());
            }
        }
    }

    /// <summary>
    /// Runs the report service call off the UI thread and reports back to its page through the
    /// page's Dispatcher.
    /// </summary>
    public class CALLENIX922ReportThread
    {
        public _922Report CALLENIX922ReportPage;
        public DateTime startDate;
        public DateTime endDate;
        public CALLENIX922Report report;

        public CALLENIX922ReportThread(_922Report classInstance, DateTime startingDate, DateTime endingDate)
        {
            this.CALLENIX922ReportPage = classInstance;
            this.startDate = startingDate;
            // Moved one day later, so an end day selected at midnight becomes the midnight that
            // closes it.
            this.endDate = endingDate.AddDays(1);
        }

        public void RetrieveData()
        {
            Boolean hasErrors = false;
            try
            {
                // report is written here on the worker thread and read on the UI thread only after
                // the completion below is posted.
                report = App.WCFClient.Get922ReportData(App.myGlobals.currentCompanyConfig.InspectionCompanyId, this.startDate, this.endDate, App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception ex)
            {
                hasErrors = true;
                App.myGlobals.logger.LogError("Error creating 922 Report: \r\n" + ex.ToString());
                #region dispatcherBLOCK

                // BeginInvoke queues the callback without waiting, so this thread ends soon after
                // posting.
                CALLENIX922ReportPage.Dispatcher.BeginInvoke(new Action(() =>
                {
                    this.CALLENIX922ReportPage.RetrieveDataComplete("Error");
                }));

                #endregion
            }
            // Exactly one completion is posted per run, either "Error" from the catch or
            // "Finished" here.
            if (!hasErrors)
            {
                #region dispatcherBLOCK

                CALLENIX922ReportPage.Dispatcher.BeginInvoke(new Action(() =>
                {
                    this.CALLENIX922ReportPage.RetrieveDataComplete("Finished");
                }));

                #endregion
            }
        }
    }
}
