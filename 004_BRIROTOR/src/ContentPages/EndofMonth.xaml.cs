using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using POCO_Entities;
using Telerik.Windows.Controls;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// End of Month: for the chosen month, runs the end-of-month report, gathers the statements, or
    /// advances the month (each customer's final balance becomes the next start balance). The work
    /// runs on EndOfMonthReportThread; its progress is shown in a progress window and its results
    /// in the grids.
    /// </summary>
    public partial class EndofMonth : Page
    {
        public EndOfMonthThreadData eomThreadData;
        public EndOfMonthReportThread eomThreadObj;
        public Thread EOMThread;
        private radProgress progress;

        public EndofMonth()
        {
            InitializeComponent();
            eomThreadData = new EndOfMonthThreadData();
            eomThreadData.eom = this;
        }

        #region Program Logic

        public void UpdateProgress(object state)
        {
            progress.UpdateProgressMessage("Gathering Data", state.ToString());
        }

        public void UpdateProgress2(object state)
        {
            progress.UpdateProgressMessage("Advancing Month", state.ToString());
        }

        /// <summary>
        /// Called with the report worker's result. "Finished" shows the month's balances and the
        /// sales tax table; any other state shows the connection-lost alert.
        /// </summary>
        public void GetEndOfMonthReportDataCompleted(object state)
        {
            eomThreadData.isThreadAlive = false;
            progress.Close();

            if (state.ToString() == "Finished")
            {
                reportTitle.Text = "End of Month Report for " + eomThreadData.currentMonth.ToString("Y");
                eomGrid.ItemsSource = eomThreadData.eomReport.OrderBy(x => x.Name).ToList();
                eomGrid.Visibility = Visibility.Visible;
                statementGrid.Visibility = Visibility.Collapsed;
                totalsLbl.Content = "Start Balance " + eomThreadData.eomReport.Sum(x => x.StartBalance).ToString("C")
                    + "   Charges " + eomThreadData.eomReport.Sum(x => x.Charges).ToString("C")
                    + "   Payments " + eomThreadData.eomReport.Sum(x => x.Payments).ToString("C")
                    + "   Final Balance " + eomThreadData.eomReport.Sum(x => x.FinalBalance).ToString("C");
                ShowTaxTable();
                return;
            }

            RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - Could not generate report.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
        }

        /// <summary>
        /// Called with the statement worker's result. "Finished" lists the month's statements and
        /// the sales tax table; any other state shows the connection-lost alert.
        /// </summary>
        public void GetStatementDataComplete(object state)
        {
            eomThreadData.isThreadAlive = false;
            progress.Close();

            if (state.ToString() == "Finished")
            {
                reportTitle.Text = "Statements for " + eomThreadData.start.ToString("d") + " to " + eomThreadData.end.ToString("d");
                statementGrid.ItemsSource = eomThreadData.statementReport.OrderBy(x => x.Name).ToList();
                statementGrid.Visibility = Visibility.Visible;
                eomGrid.Visibility = Visibility.Collapsed;
                totalsLbl.Content = "Charges " + eomThreadData.statementReport.Sum(x => x.Charges ?? 0).ToString("C")
                    + "   Payments " + eomThreadData.statementReport.Sum(x => x.Payments ?? 0).ToString("C")
                    + "   Balance " + eomThreadData.statementReport.Sum(x => x.Balance ?? 0).ToString("C");
                ShowTaxTable();
                return;
            }

            RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - Could not get statements.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
        }

        /// <summary>
        /// Called when the advance-month worker is done; tells the user how it ended.
        /// </summary>
        public void AdavanceMonthComplete(object state)
        {
            eomThreadData.isThreadAlive = false;
            progress.Close();

            if (state.ToString() == "Finished")
            {
                RadWindow.Alert(new DialogParameters { Content = "The month was advanced: " + eomThreadData.statementEOMReport.Count + " customer balances were carried forward.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                return;
            }

            RadWindow.Alert(new DialogParameters { Content = "Internet connection lost - Could not advance the month.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
        }

        private void ShowTaxTable()
        {
            List<EMTaxData> taxTable = eomThreadData.emTaxTable ?? new List<EMTaxData>();
            taxGrid.ItemsSource = taxTable;
            taxGrid.Visibility = taxTable.Count > 0 ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Copies the chosen month into the shared data: the report and the advance run from the
        /// first of the month to the first of the next, the statements from the first to the last
        /// day of the month.
        /// </summary>
        private bool SetMonth()
        {
            if (monthPicker.SelectedDate == null)
            {
                RadWindow.Alert(new DialogParameters { Content = "Please choose a month.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                return false;
            }
            DateTime month = monthPicker.SelectedDate.Value;
            eomThreadData.currentMonth = new DateTime(month.Year, month.Month, 1);
            eomThreadData.nextMonth = eomThreadData.currentMonth.AddMonths(1);
            eomThreadData.start = eomThreadData.currentMonth;
            eomThreadData.end = eomThreadData.nextMonth.AddDays(-1);
            eomThreadData.statementDate = eomThreadData.end;
            eomThreadData.statementStartMonth = eomThreadData.currentMonth;
            eomThreadData.statementEndMonth = eomThreadData.nextMonth;
            return true;
        }

        /// <summary>
        /// Shows the progress window and starts the given job of the worker. Only one worker runs
        /// at a time.
        /// </summary>
        private void StartThread(string message, Func<EndOfMonthReportThread, ThreadStart> job)
        {
            if (eomThreadData.isThreadAlive)
            {
                return;
            }

            progress = new radProgress(message, String.Empty);
            progress.Owner = App.myGlobals.BRIROTORMainWindow;
            progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            progress.Show();
            progress.Activate();

            eomThreadObj = new EndOfMonthReportThread(this.eomThreadData, this);
            EOMThread = new Thread(job(eomThreadObj));
            EOMThread.IsBackground = true;
            EOMThread.Name = "EndOfMonthReportThread";
            eomThreadData.eomThread = EOMThread;
            EOMThread.Start();
            eomThreadData.isThreadAlive = true;
        }

        #endregion

        private void ReportBtn_Click(object sender, RoutedEventArgs e)
        {
            if (SetMonth())
            {
                StartThread("Gathering Data...", t => t.GetEndOfMonthReportData);
            }
        }

        private void StatementsBtn_Click(object sender, RoutedEventArgs e)
        {
            if (SetMonth())
            {
                StartThread("Gathering Data...", t => t.GetStatementData);
            }
        }

        private void AdvanceMonthBtn_Click(object sender, RoutedEventArgs e)
        {
            if (SetMonth())
            {
                StartThread("Advancing Month...", t => t.AdvanceMonth);
            }
        }
    }
}
