/*
 * Lets the user pick customers and a date range, fetch their statements on a background thread,
 * review them in a grid, and then print them from a second background run. The download and print
 * buttons both fill the shared printStatementThreadData object. Each then starts a worker thread
 * over a PrintStatementsThread built from that data and this page, and shows a radProgress window.
 * The isThreadAlive flag is set after each start and cleared by PrintDataDone and
 * DataDownloadDone, which close the progress window and report the outcome. Printing follows a
 * download, since PrintBtn is made visible by DataDownloadDone and hidden again by
 * GoBackBtn_Click.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using POCO_Entities;
using System.ComponentModel;
using Telerik.Windows.Controls.Input;
using Telerik.Windows.Documents.Flow;
using Telerik.Windows.Controls.FormatProviders.Pdf;
using Telerik.Windows.Documents.Flow.FormatProviders.Pdf;
using System.Windows.Data;
using Telerik.Windows.Controls;
using BitFactory.Logging;
using System.Threading;
using System.Windows.Xps;
using System.Windows.Xps.Packaging;
using System.Windows.Controls.Primitives;

namespace BRIROTOR.ContentPages
{
    public partial class PrintStatements2 : Page
    {
        /// <summary>
        /// State shared with the worker object: selected customers, date range, statement date,
        /// printer settings, the resulting statement lists, the email result and the running flag.
        /// </summary>
        public PrintStatementsThreadData printStatementThreadData;
        public PrintStatementsThread PrintStatementThreadObj;
        public Thread PrintStatementThread_Thread;

        /// <summary>
        /// Recreated on every download or print click; PrintDataDone and DataDownloadDone close
        /// whichever instance is current, and UpdateProgress writes to it.
        /// </summary>
        private radProgress progress;

        /// <summary>
        /// The last sorted header and its direction, kept so that a second click on the same header
        /// reverses the order.
        /// </summary>
        private GridViewColumnHeader _lastHeaderClicked;
        private ListSortDirection _lastDirection;

        public PrintStatements2()
        {
            InitializeComponent();
            // Both lists start empty, so the filter and print loops can run over them before any
            // download without hitting null.
            printStatementThreadData = new PrintStatementsThreadData();
            printStatementThreadData.reportList = new List<Statement>();
            printStatementThreadData.dataList = new List<PrintStatementData>();
            // Defaults: the range starts on the first day of the current month and ends today, and
            // the statement date is today.
            StartDatePicker.SelectedDate = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
            statementDatePicker.SelectedDate = DateTime.Now;
            EndDatePicker.SelectedDate = DateTime.Now;
        }
        private void RemoveInactivesBtn_Click(object sender, RoutedEventArgs e)
        {
            // Keeps a statement if its start balance, charges or payments is non-zero; for example
            // 0/0/0 is dropped while 0/0/15 stays. Both lists are filtered by the same test so
            // they stay in step.
            printStatementThreadData.reportList = printStatementThreadData.reportList.Where(x => x.StartBalance != 0 || x.Charges != 0 || x.Payments != 0).ToList();
            printStatementThreadData.dataList = printStatementThreadData.dataList.Where(x => x.statement.StartBalance != 0 || x.statement.Charges != 0 || x.statement.Payments != 0).ToList();
            // Where/ToList builds a new list, so the grid must be pointed at it again to show the
            // change.
            statementGrid.ItemsSource = printStatementThreadData.dataList;
        }
        public void UpdateProgress(object state)
        {
            // The state text "Finished" switches to the printer message; state must not be null,
            // since ToString is called on it.
            if (state.ToString() == "Finished")
            {
                progress.UpdateProgressMessage("Sending Statements to Printer", "Please Wait...");
            }
            else
            {
                // Any other state text becomes the second line under "Loading...".
                progress.UpdateProgressMessage("Loading...", state.ToString());
            }
        }
        private void PrintBtn_Click(object sender, RoutedEventArgs e)
        {
            bool printOutput = false;

            System.Windows.Forms.PrintDialog dialog = new System.Windows.Forms.PrintDialog();
            try
            {
                // Any customer not yet loaded is fetched through the WCF client so its preference
                // can be read. One customer whose preference is "P", "PE" or unset is enough to
                // require the print dialog.
                foreach (PrintStatementData repo in printStatementThreadData.dataList)
                {
                    if (repo.customerConfig.Customer == null)
                        repo.customerConfig.Customer = App.WCFClient.getCustomer(repo.customerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);

                    if (repo.customerConfig.Customer.PreferredStatementResults == "P" || repo.customerConfig.Customer.PreferredStatementResults == "PE" || repo.customerConfig.Customer.PreferredStatementResults == null)
                        printOutput = true;
                }

                if (printOutput == true)
                {
                    // Cancelling the dialog returns before any progress window or thread is
                    // created.
                    if (System.Windows.Forms.DialogResult.OK != dialog.ShowDialog())
                        return;
                }
            }
            // this will capture the error that is thrown on a machine with an xps printer driver when you try to get its PrinterSettings without having a printer connected to it.
            // i.e. (initializing System.Printing.LocalPrintServer)
            catch (System.Exception ex)
            {
                // The full exception is logged and the user is alerted; nothing else is started.
                App.myGlobals.logger.LogCritical(ex.ToString());
                RadWindow.Alert(new DialogParameters() { Content = "Unable to print statements due to printer driver error" + Environment.NewLine + "Please either try again later or contact your technical support", Owner = App.myGlobals.BRIROTORMainWindow });
                return;
            }

            App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Wait;
            progress = new radProgress("Loading...", "Please Wait");
            progress.Owner = App.myGlobals.BRIROTORMainWindow;
            progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            progress.Show();
            progress.Activate();

            // If no customer needed printing, the dialog was never shown and the worker gets its
            // default PrinterSettings.
            printStatementThreadData.settings = dialog.PrinterSettings;
            // Value throws if a picker is empty, so all three pickers need a date. Unlike the
            // download, these dates are passed without adjustment.
            printStatementThreadData.startDateTime = StartDatePicker.SelectedValue.Value;
            printStatementThreadData.endDateTime = EndDatePicker.SelectedValue.Value;
            printStatementThreadData.statementDate = statementDatePicker.SelectedValue.Value;

            // Prevents a second worker from starting while one is marked running; the flag is
            // cleared in PrintDataDone.
            if (!printStatementThreadData.isThreadAlive)
            {
                PrintStatementThreadObj = new PrintStatementsThread(printStatementThreadData, this);
                PrintStatementThread_Thread = new Thread(PrintStatementThreadObj.PrintData);
                PrintStatementThread_Thread.IsBackground = true;
                PrintStatementThread_Thread.Name = "PrintStatementThread";
                // The print thread gets a single-threaded apartment, which WPF and Windows Forms
                // UI objects require.
                PrintStatementThread_Thread.SetApartmentState(ApartmentState.STA);
                printStatementThreadData.printStatementsThread = PrintStatementThread_Thread;
                PrintStatementThread_Thread.Start();
                printStatementThreadData.isThreadAlive = true;
            }
        }

        private void StartDatePicker_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            DateTime date = new DateTime(2011, 1, 1);
            // CompareTo is positive when the cutoff is later than the selection, so any earlier
            // start date is reset to the cutoff and the user is told.
            if (date.CompareTo(StartDatePicker.SelectedDate) > 0)
            {
                StartDatePicker.SelectedDate = date;
                RadWindow.Alert(new DialogParameters() { Content = "The earliest statements that can be retrieved are from Jan 2011.", Owner = App.myGlobals.BRIROTORMainWindow });
            }
        }

        //
        // Download the records that match the search
        // Also Retrieve Data from Database here
        //
        public void DownloadBtn_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Wait;
            progress = new radProgress("Gathering Data...", string.Empty);
            progress.Owner = App.myGlobals.BRIROTORMainWindow;
            progress.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            progress.Show();
            progress.Activate();

            List<CustomerConfig> customerConfigList = new List<CustomerConfig>();
            IList otherlist = CustomerGrid.SelectedItems;
            // Only rows selected in CustomerGrid are sent; Page_Loaded selects them all by
            // default.
            customerConfigList = otherlist.Cast<CustomerConfig>().ToList<CustomerConfig>();
            printStatementThreadData.selectedCustomers = customerConfigList;

            // The cast throws if the picker is empty.
            DateTime newEndDate = (DateTime)EndDatePicker.SelectedValue;
            // The end moves to 23:59 of the chosen day and the start one hour earlier, widening
            // the range. A start of midnight on the 1st becomes 23:00 on the previous day, and an
            // end of midnight on the 20th becomes 23:59 on the 20th.
            newEndDate = newEndDate.AddHours(23);
            newEndDate = newEndDate.AddMinutes(59);
            DateTime newStartDate = ((DateTime)StartDatePicker.SelectedValue).AddHours(-1);
            printStatementThreadData.startDateTime = newStartDate;
            printStatementThreadData.endDateTime = newEndDate;

            if (!printStatementThreadData.isThreadAlive)
            {
                PrintStatementThreadObj = new PrintStatementsThread(printStatementThreadData, this);
                // Unlike the print thread, the download thread keeps the default apartment state.
                PrintStatementThread_Thread = new Thread(PrintStatementThreadObj.DownloadData);
                PrintStatementThread_Thread.IsBackground = true;
                PrintStatementThread_Thread.Name = "PrintStatementThread";
                printStatementThreadData.printStatementsThread = PrintStatementThread_Thread;
                PrintStatementThread_Thread.Start();
                printStatementThreadData.isThreadAlive = true;
            }
        }

        /// <summary>
        /// Ends a print run by restoring the cursor, closing the progress window and clearing the
        /// running flag before reporting. An "Error" state shows a failure alert; otherwise the
        /// emailSent text appears only when emailBool is set.
        /// </summary>
        public void PrintDataDone(object state)
        {
            App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Arrow;
            progress.Close();
            printStatementThreadData.isThreadAlive = false;
            if (state.ToString() != "Error")
            {
                if (printStatementThreadData.emailBool)
                {
                    RadWindow.Alert(new DialogParameters() { Content = printStatementThreadData.emailSent, Owner = App.myGlobals.BRIROTORMainWindow });
                }
            }
            else
            {
                RadWindow.Alert(new DialogParameters() { Content = "Error printing data. Please try again later.", Owner = App.myGlobals.BRIROTORMainWindow });
            }
        }

        /// <summary>
        /// Ends a download. On success it binds dataList to statementGrid and swaps the selection
        /// controls for the review controls; on "Error" the selection view stays and an alert is
        /// shown.
        /// </summary>
        public void DataDownloadDone(object state)
        {
            App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Arrow;
            progress.Close();
            printStatementThreadData.isThreadAlive = false;
            if (state.ToString() != "Error")
            {
                statementGrid.ItemsSource = printStatementThreadData.dataList;
                // Rebind refreshes the grid even when dataList is the same list object that is
                // already bound.
                statementGrid.Rebind();
                GoBackBtn.Visibility = System.Windows.Visibility.Visible;
                PrintBtn.Visibility = System.Windows.Visibility.Visible;
                RemoveInactivesBtn.Visibility = System.Windows.Visibility.Visible;
                statementGrid.Visibility = System.Windows.Visibility.Visible;
                DownloadBtn.Visibility = System.Windows.Visibility.Collapsed;
                SpecPanel.Visibility = System.Windows.Visibility.Collapsed; // make this go away after pressing Retrieve
            }
            else
            {
                RadWindow.Alert(new DialogParameters() { Content = "Error receiving data. Please try again later.", Owner = App.myGlobals.BRIROTORMainWindow });
            }
        }

        // for the life of me I can't get the grid to conform to the size of the window
        // so we do it manually.
        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            // Min and max are set equal to pin each grid's height to the content area minus a
            // fixed offset; a contentHeight of 600 gives 506 for CustomerGrid and 533 for
            // statementGrid.
            CustomerGrid.MaxHeight = App.myGlobals.contentHeight - 94;
            CustomerGrid.MinHeight = App.myGlobals.contentHeight - 94;
            statementGrid.MaxHeight = App.myGlobals.contentHeight - 67;
            statementGrid.MinHeight = App.myGlobals.contentHeight - 67;
        }

        private void GoBackBtn_Click(object sender, RoutedEventArgs e)
        {
            // Returns to the selection view, reversing the visibility changes in DataDownloadDone;
            // the downloaded lists are kept.
            GoBackBtn.Visibility = System.Windows.Visibility.Collapsed;
            PrintBtn.Visibility = System.Windows.Visibility.Collapsed;
            RemoveInactivesBtn.Visibility = System.Windows.Visibility.Collapsed;
            statementGrid.Visibility = System.Windows.Visibility.Collapsed;
            DownloadBtn.Visibility = System.Windows.Visibility.Visible;
            SpecPanel.Visibility = System.Windows.Visibility.Visible;
        }

        private void Sort(string sortBy, ListSortDirection direction)
        {
            // Replaces any earlier sort with a single one on CustomerGrid's default view; sortBy
            // must name a property of the bound items.
            ICollectionView dataView = CollectionViewSource.GetDefaultView(CustomerGrid.ItemsSource);
            dataView.SortDescriptions.Clear();
            SortDescription sd = new SortDescription(sortBy, direction);
            dataView.SortDescriptions.Add(sd);
            dataView.Refresh();
        }

        private void GridViewColumnHeaderHandler(object sender, RoutedEventArgs e)
        {
            GridViewColumnHeader headerClicked = e.OriginalSource as GridViewColumnHeader;
            // Padding headers fill the space past the last column and are ignored.
            if (headerClicked != null && headerClicked.Role != GridViewColumnHeaderRole.Padding)
            {
                ListSortDirection direction;
                // A new header always starts ascending, and repeated clicks on one header
                // alternate: Name, Name, Name gives ascending, descending, ascending.
                if (!Object.ReferenceEquals(headerClicked, _lastHeaderClicked))
                {
                    direction = ListSortDirection.Ascending;
                }
                else
                {
                    if (_lastDirection == ListSortDirection.Ascending)
                    {
                        direction = ListSortDirection.Descending;
                    }
                    else
                    {
                        direction = ListSortDirection.Ascending;
                    }
                }

                // The header text doubles as the property name to sort on.
                string header = headerClicked.Column.Header as string;
                Sort(header, direction);

                if (direction == ListSortDirection.Ascending)
                {
                    headerClicked.Column.HeaderTemplate = Resources["HeaderTemplateArrowUp"] as DataTemplate;
                }
                else
                {
                    headerClicked.Column.HeaderTemplate = Resources["HeaderTemplateArrowDown"] as DataTemplate;
                }

                // Remove arrow from previously sorted header  
                if (_lastHeaderClicked != null && !Object.ReferenceEquals(_lastHeaderClicked, headerClicked))
                {
                    _lastHeaderClicked.Column.HeaderTemplate = null;
                }

                _lastHeaderClicked = headerClicked;
                _lastDirection = direction;
            }
        }
        private void GridViewDataColumn_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            GridViewColumnHeaderHandler(this, new RoutedEventArgs());
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // Only customers not marked obsolete are listed, ordered by name. All are selected, so
            // a download covers every listed customer unless the user narrows the selection.
            CustomerGrid.ItemsSource = App.myGlobals.customerList.Where(x => x.BoolObsolete == false).OrderBy(x => x.Name);
            CustomerGrid.SelectAll();
            App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Arrow;
        }

        private void Page_Unloaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Stops a running worker when the page leaves. If no thread was ever started the
                // field is null, and the resulting exception is caught and discarded.
                PrintStatementThread_Thread.Abort();
            }
            catch (Exception exc)
            {
                exc.ToString();
            }
        }
    }
}
