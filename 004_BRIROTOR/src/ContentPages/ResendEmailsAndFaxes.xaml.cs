/*
 * Shows two grids of previously sent company and consignee result messages, lets the user view a
 * message's HTML text, and queues selected messages to be sent again. Loading happens off the UI
 * thread: PopulateGrids starts a background thread on a SendEmailAndFaxesThread worker that shares
 * resendEmailFaxThreadData with this page, and GetDataComplete then binds the filled lists to the
 * grids. The double-click handlers and BackBtn_Click swap between the grid panels and an embedded
 * browser. ResendBtn_Click sends both selections to the WCF service and then reloads the grids.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media.Animation;
using POCO_Entities;
using Telerik.Windows.Controls;
using Telerik.Windows.Data;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Documents;

using System.Threading;
using System.ServiceModel;

namespace BRIROTOR.ContentPages
{
    public partial class ResendEmailsAndFaxes : Page
    {
        public List<Inspection> deleteList;
        /// <summary>
        /// Shared with the worker thread, which fills its two result lists; the constructor creates
        /// those lists before any load starts.
        /// </summary>
        public SendEmailAndFaxesThreadData resendEmailFaxThreadData;
        public SendEmailAndFaxesThread ResendEmailAndFaxThreadObj;
        public Thread ReSendEmailsAndFaxesThread_Thread;
        /// <summary>
        /// Modal-looking progress window opened by PopulateGrids and closed by GetDataComplete.
        /// </summary>
        radProgress progress;

        public ResendEmailsAndFaxes()
        {   
            // The wait cursor set here is reset in Page_Loaded once the background load has been
            // started.
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Wait;
            resendEmailFaxThreadData = new SendEmailAndFaxesThreadData();
            resendEmailFaxThreadData.resultsList = new List<ResultSentLog>();
            resendEmailFaxThreadData.consgineeResultsList = new List<ConsigneeResultSentLog>();
            
            InitializeComponent();
        }

        private void PopulateGrids()
        {
            progress = new radProgress("Gathering Data...", "Please Wait");
            progress.Owner = App.myGlobals.BRIROTORMainWindow;
            progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            progress.Show();
            progress.Activate();
            // The alive flag keeps a second fetch from starting while one is running;
            // GetDataComplete clears it.
            if (!resendEmailFaxThreadData.isResendEmailFaxThreadAlive)
            {
                //Create new thread
                ResendEmailAndFaxThreadObj = new SendEmailAndFaxesThread(resendEmailFaxThreadData, this);
                ReSendEmailsAndFaxesThread_Thread = new Thread(ResendEmailAndFaxThreadObj.GetResendEmailsAndFaxesData);
                // As a background thread it will not keep the process alive if the application
                // exits mid-fetch.
                ReSendEmailsAndFaxesThread_Thread.IsBackground = true;
                ReSendEmailsAndFaxesThread_Thread.Name = "ReSendEmailsAndFaxesThread";
                // The worker receives the thread handle through the shared data object.
                resendEmailFaxThreadData.resendEmailFaxThread = ReSendEmailsAndFaxesThread_Thread;
                ReSendEmailsAndFaxesThread_Thread.Start();
                // The flag is set only after Start, on the UI thread.
                resendEmailFaxThreadData.isResendEmailFaxThreadAlive = true;
            }
        }

        /// <summary>
        /// Touches WPF controls, so it must run on the UI thread; the string "Error" in state marks
        /// a failed fetch, any other value means success.
        /// </summary>
        public void GetDataComplete(Object state)
        {
            progress.Close();
            // Cleared first so a later PopulateGrids can start a new fetch whether or not this one
            // succeeded.
            resendEmailFaxThreadData.isResendEmailFaxThreadAlive = false;

            //Check if data was retrieved without error
            if (state.ToString() != "Error")
            {
                // Newest messages first, sorted by DateSent.
                CompanyGrid.ItemsSource = resendEmailFaxThreadData.resultsList.OrderByDescending(x => x.DateSent);
                ConsigneeGrid.ItemsSource = resendEmailFaxThreadData.consgineeResultsList.OrderByDescending(x => x.DateSent);
            }
            else
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Error retrieving data. Please try again later.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
            }

            getHeight();
        }

        private void CompanyGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            TextPanel.Visibility = Visibility.Collapsed;
            OverallCompanyPanel.Visibility = Visibility.Collapsed;
            OverallConsigneePanel.Visibility = Visibility.Collapsed;
            BackBtn.Visibility = Visibility.Visible;
            BrowserPanel.Visibility = Visibility.Visible;
            myBrowser.Visibility = Visibility.Visible;
            CloseBtn.Visibility = Visibility.Collapsed;

            // OriginalSource is the innermost element clicked, such as a cell's text block, so the
            // row is found by walking up its parents.
            UIElement element = e.OriginalSource as UIElement;

            if (element != null)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();
                // A double-click on a header or empty area finds no row; the panels still switch,
                // but nothing new is loaded into the browser.
                if (row != null && row.Item != null)
                {
                    // The cast assumes CompanyGrid only holds ResultSentLog items, which
                    // GetDataComplete guarantees.
                    ResultSentLog selectedLog = (ResultSentLog)row.Item;
                    myBrowser.NavigateToString(selectedLog.Text);
                }
            }
            getHeight();
        }

        private void ConsigneeGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            TextPanel.Visibility = Visibility.Collapsed;
            OverallCompanyPanel.Visibility = Visibility.Collapsed;
            OverallConsigneePanel.Visibility = Visibility.Collapsed;
            BackBtn.Visibility = Visibility.Visible;
            BrowserPanel.Visibility = Visibility.Visible;
            myBrowser.Visibility = Visibility.Visible;
            CloseBtn.Visibility = Visibility.Collapsed;

            UIElement element = e.OriginalSource as UIElement;

            if (element != null)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();
                if (row != null && row.Item != null)
                {
                    // ConsigneeGrid is bound to ConsigneeResultSentLog items, so this cast matches
                    // that source.
                    ConsigneeResultSentLog selectedLog = (ConsigneeResultSentLog)row.Item;
                    myBrowser.NavigateToString(selectedLog.Text);
                }
            }
        }

        private void BackBtn_Click(object sender, RoutedEventArgs e)
        {
            TextPanel.Visibility = Visibility.Visible;
            OverallCompanyPanel.Visibility = Visibility.Visible;
            OverallConsigneePanel.Visibility = Visibility.Visible;
            BackBtn.Visibility = Visibility.Collapsed;
            BrowserPanel.Visibility = Visibility.Collapsed;
            myBrowser.Visibility = Visibility.Collapsed;
            // Loads an empty page so the previously shown message does not linger for the next
            // double-click.
            myBrowser.NavigateToString("<html><body></body></html>");
            CloseBtn.Visibility = Visibility.Visible;
        }

        private void ResendBtn_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Wait;
            List<ResultSentLog> selectedCompanyResults = new List<ResultSentLog>();
            // SelectedItems is copied into typed lists because the service call takes lists of
            // each log type.
            foreach (ResultSentLog x in CompanyGrid.SelectedItems)
            {
                selectedCompanyResults.Add(x);
            }
            List<ConsigneeResultSentLog> selectedConsigneeResults = new List<ConsigneeResultSentLog>();
            foreach (ConsigneeResultSentLog x in ConsigneeGrid.SelectedItems)
            {
                selectedConsigneeResults.Add(x);
            }
            try
            {
                // Both selections go in one call along with the current session id; either list
                // may be empty.
                App.WCFClient.ResendEmailsAndFaxes(selectedCompanyResults, selectedConsigneeResults, App.myGlobals.session.ActiveSessionId);
                // Reloads both grids in the background so the resent messages show up.
                PopulateGrids();
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Message(s) queued to resend",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
            }
            catch (Exception)
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Network connection was lost -- Emails not sent.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
            }
            // Runs after both the success path and the error path, so the cursor is always reset.
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Arrow;
        }
        public void getHeight()
        {
        }

        private void Page_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            getHeight();
        }

        private void CloseBtn_Click(object sender, RoutedEventArgs e)
        {
            // Leaves the page by pointing the main window's frame at the home page.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // The grids are filled only once the page has loaded and its controls exist.
            PopulateGrids();
            App.myGlobals.BRIROTORMainWindow.Cursor = System.Windows.Input.Cursors.Arrow;
            getHeight();
        }
    }
}
