/*
 * Brings up the main application window: it gates startup on a login dialog, loads the current
 * user and obtains a licensing session, then hides itself behind a loading popup while resources
 * load on the thread pool. At the end of the constructor it starts the upload, printing and
 * licensing background threads. It shares state through App.myGlobals, which holds the window,
 * content frame, user, session, loader popup and the customer config list. UpdateUploadStatus
 * shows the counters of the shared upload data in the status bar. GetALLCustomerConfigs pages all
 * customer configs for the company into a global list sorted by Location.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Xps.Packaging;
using BitFactory.Logging;
using FeeCalculation;
using BRIROTOR.ContentPages;
using POCO_Entities;
using SigPlusNET;
using Telerik.Windows.Controls;
using Telerik.Windows.Data;
using System.Printing;
using Microsoft.Win32;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using System.Windows.Markup;
using O2S.Components.PDFView4NET;
using WCFCommon;

namespace BRIROTOR
{
    public partial class MainWindow
    {
        #region Fields

        public bool isCertificatePageLoaded;
        private EventHandler handler;
        private bool globalIsError;
        /// <summary>
        /// The constructor creates this, fills it with empty queues and a zero saved count, and
        /// passes it to StartUploadThread; UpdateUploadStatus reads its saveQueue count and
        /// savedInspectionCount.
        /// </summary>
        public UploadThreadData uploadData;
        public PrintingThreadData printData;
        public LicensingThreadData licensingData;
        private bool isProcessing;
        private bool isToBePrinted;
        private radProgress progress;
        private Task task;
        public Certificate ProofedCertificate;
        public Certificate DataEntryCert;
        public WeightCertificate WeightEntryCert;
        public DateTime certifictateLookupEventStart;
        /// <summary>
        /// The only field the constructor sets before InitializeComponent runs.
        /// </summary>
        public SearchThreadData searchThreadData;
        public SearchThread searchThread;
        public Thread searchThread_Thread;
        public int inspectionCompanyId;
        public string identification;
        public string panTicketNumber;
        public string certNumber;
        public POCO_Entities.ServicePoint servicePoint;
        public CustomerConfig customerConfig;
        public CertificateTypeServiceType certType;
        public DateTime? startDate;
        public DateTime? endDate;
        private radProgress progress1;
        public string LastRadTreeSelection;
        public bool debugMode;
        private ScaleTransform ContentScaleTransform = new ScaleTransform(100d, 100d);
        public string varibale = "abc";
        public double modHeight = 1d;
        public RadTreeView currentTree = new RadTreeView();
        public string isDataClicked = "";
        public string currentTab = "";
        public bool? isPrinted = null;
        public bool? isProofed = null;
        public bool refreshMutex = true;

        #endregion

        #region Methods

        #region Initialization and Closing

        /// <summary>
        /// Construction order matters: login, then user lookup, then session, then resource
        /// loading, then threads. Each later step reads globals that an earlier step sets.
        /// </summary>
        public MainWindow()
        {
            searchThreadData = new SearchThreadData();
            InitializeComponent();

            // This is set only when a debugger is attached at construction time. It later decides
            // whether a local session is used instead of a licensing service session.
            if (Debugger.IsAttached)
            {
                debugMode = true;
            }

            System.Windows.Interop.ComponentDispatcher.ThreadIdle += handler;
            // This registers the window and its content frame in the globals so that other code
            // can reach them.
            App.myGlobals.BRIROTORMainWindow = this;
            App.myGlobals.ContentFrame = ContentFrame;

            if (!App.myGlobals.IsUserLoggedIn)
            {
                App.myGlobals.logger.LogInfo("MainWindow.xaml.cs: MainWindow(): User not logged in; show login screen");
                // The main window is disabled and the login dialog is shown modally, so nothing
                // else runs until that dialog closes.
                App.myGlobals.MainApp.MainWindow.IsEnabled = false;
                Login loginWindow = new Login();
                loginWindow.ShowDialog();
                // ShowDialog blocks until the login window closes. Shutdown only queues the exit,
                // so the constructor returns right after calling it.
                if (!App.myGlobals.IsUserLoggedIn)
                {
                    App.myGlobals.logger.LogWarning("MainWindow.xaml.cs: MainWindow(): User not logged in after login window closed -- shutting down");
                    App.myGlobals.MainApp.Shutdown();
                    return;
                }
            }

            try
            {
                // The second argument is an empty string. If the call throws, the error is only
                // logged and currentUser keeps whatever value it held before.
                App.myGlobals.currentUser = App.WCFClient.GetUser(App.myGlobals.username, "");
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogCritical(ex.ToString());
            }

            // With a debugger attached and a company id other than 8, a local ActiveSession with a
            // fixed id is built and the licensing service is never contacted.
            if (App.myGlobals.currentUser.InspectionCompanyId != 8 && debugMode)
            {
                App.myGlobals.session = new ActiveSession();
                App.myGlobals.session.ActiveSessionId = 4408L;
            }
            else if (App.WCFLicensing.CheckAvailableLicenses(App.myGlobals.currentUser.InspectionCompanyId) > 0L)
            {
                // This branch runs when no local session was built and the licensing service
                // reports at least one free license for the company.
                try
                {
                    App.myGlobals.session = App.WCFLicensing.CreateNewSession(App.myGlobals.currentUser.InspectionCompanyId, App.myGlobals.currentUser.UserId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogCritical(ex.ToString());
                }
            }
            else
            {
                try
                {
                    // When no free license is reported, LogOffSession is tried first. If the
                    // session is still null, CheckAllLicenseActivity runs and LogOffSession is
                    // tried once more. Only when both attempts leave it null does the user see the
                    // alert.
                    App.myGlobals.session = App.WCFLicensing.LogOffSession(App.myGlobals.currentUser.InspectionCompanyId, App.myGlobals.currentUser.UserId);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogCritical(ex.ToString());
                }

                if (App.myGlobals.session == null)
                {
                    try
                    {
                        App.WCFLicensing.CheckAllLicenseActivity();
                        App.myGlobals.session = App.WCFLicensing.LogOffSession(App.myGlobals.currentUser.InspectionCompanyId, App.myGlobals.currentUser.UserId);
                    }
                    catch (Exception ex)
                    {
                        App.myGlobals.logger.LogCritical(ex.ToString());
                    }

                    if (App.myGlobals.session == null)
                    {
                        // The alert content is two wrapped 250-wide text blocks stacked
                        // vertically.
                        StackPanel messagePanel = new StackPanel();
                        messagePanel.Orientation = System.Windows.Controls.Orientation.Vertical;

                        TextBlock messageText = new TextBlock();
                        messageText.Text = "All licenses are currently in use, please try again later or purchase more licenses.";
                        messageText.Width = 250d;
                        messageText.TextWrapping = TextWrapping.Wrap;

                        TextBlock contactText = new TextBlock();
                        contactText.Width = 250d;
                        contactText.TextWrapping = TextWrapping.Wrap;
                        contactText.Text = "\r\nTo purchase more licenses please call Sample Vendor (555) 010-0100 or email support@vendor.example";

                        messagePanel.Children.Add(messageText);
                        messagePanel.Children.Add(contactText);

                        RadWindow.Alert(new DialogParameters { Content = messagePanel, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        // The exit handler is called directly with a new sender and empty args. No
                        // return follows it, so the constructor still goes on to
                        // ApplicationInitialization and starts the threads.
                        RadMenuItem_Exit_Click(new object(), new Telerik.Windows.RadRoutedEventArgs());
                    }
                }
            }

            ApplicationInitialization();

            // The queues are created before StartUploadThread so that the upload thread receives
            // non-null queues.
            uploadData = new UploadThreadData();
            uploadData.saveQueue = new Queue<Inspection>();
            uploadData.errorQueue = new Queue<Inspection>();
            uploadData.savedInspectionCount = 0L;
            uploadData.updatePrintedListQueue = new Queue<List<long>>();
            uploadData.updateProofedListQueue = new Queue<List<long>>();
            uploadData.notificationQueue = new Queue<Dictionary<string, Dictionary<int, List<int>>>>();

            // These threads start last, after the session and the background resource load have
            // been set up.
            StartUploadThread(uploadData);
            StartPrintingThread();
            StartLicensingThread();
        }

        public void UpdateUploadStatus(object state)
        {
            // This reads shared upload data and sets WPF controls, so it has to run on the UI
            // thread. state must be non-null because ToString is called on it.
            InspectionsQueuedBlock.Text = uploadData.saveQueue.Count.ToString();
            InspectionsSavedBlock.Text = uploadData.savedInspectionCount.ToString();
            // Only the exact text "Error Saving" turns the status red. Any other state resets it
            // to black.
            if (state.ToString() == "Error Saving")
            {
                StatusBlock.Foreground = Brushes.Red;
            }
            else
            {
                StatusBlock.Foreground = Brushes.Black;
            }
            StatusBlock.Text = state.ToString();
        }

        /// <summary>
        /// This shows the loading popup, hides the main window, and queues LoadResourcesBackground
        /// on the thread pool. It returns without waiting for the load to finish.
        /// </summary>
        public void ApplicationInitialization()
        {
			App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: ApplicationInitialization()");
            ShowLoadingPopup();

			App.myGlobals.BRIROTORMainWindow.Hide();

			App.myGlobals.logger.LogInfo("MainWindow.xaml.cs: MainWindow.xaml(): Calling LoadResourcesBackground");
            System.Threading.ThreadPool.QueueUserWorkItem(LoadResourcesBackground);
        }
        /// <summary>
        /// The object parameter is unused, and the signature matches a thread-pool WaitCallback.
        /// Every call needs currentCompanyConfig and session to be set already.
        /// </summary>
        private void GetALLCustomerConfigs(object state)
        {
            try
            {
                long countCC = App.WCFClient.CountALLCustomerConfigsByInspectionCompany(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                // The global is replaced by an empty list before paging. Readers see it fill in
                // place until the sorted copy replaces it at the end.
                App.myGlobals.custconfigListALL = new List<CustomerConfig>();

                // The loop runs until the list size equals countCC exactly. It always calls the
                // service at least once, even when countCC is zero, and it relies on each call
                // returning exactly the number of rows asked for. If the server returns fewer rows
                // than that, the loop keeps asking from the new offset, and stops once a call
                // returns no rows.
                do
                {
                    int countBefore = App.myGlobals.custconfigListALL.Count;
                    // Each call asks for at most 250 rows. For example, with countCC = 600, the
                    // calls ask for 250 rows at offset 0, 250 at offset 250, then 100 at offset
                    // 500. After the last call the list holds 600 rows and the loop ends. With
                    // countCC = 0, the single call asks for 0 rows at offset 0.
                    if ((countCC - App.myGlobals.custconfigListALL.Count) < 250)
                    {
                        App.myGlobals.custconfigListALL.AddRange(App.WCFClient.getAllCustomerConfigsbyCompanyALL(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.custconfigListALL.Count, (int)countCC - App.myGlobals.custconfigListALL.Count, App.myGlobals.session.ActiveSessionId));
                    }
                    else
                    {
                        App.myGlobals.custconfigListALL.AddRange(App.WCFClient.getAllCustomerConfigsbyCompanyALL(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, App.myGlobals.custconfigListALL.Count, 250, App.myGlobals.session.ActiveSessionId));

                    }
                    if (App.myGlobals.custconfigListALL.Count == countBefore)
                    {
                        break;
                    }
                } while (App.myGlobals.custconfigListALL.Count != countCC);

                // OrderBy builds a new sorted list, which replaces the global.
                App.myGlobals.custconfigListALL = App.myGlobals.custconfigListALL.OrderBy(x => x.Location).ToList();

            }
            catch (Exception ex)
            {
                // If the count call throws, the global keeps its earlier value. If a page call
                // throws, the global keeps the partial, unsorted list.
                App.myGlobals.logger.LogError("Exception trying to get all customer configs\r\n" + ex.ToString());
            }

        }



        /// <summary>
        /// closedEarly is set to true before Show. Code that closes the popup after a normal load
        /// must clear the flag first, or Window_Closed shuts the application down. The progress bar
        /// range is 0 to 100.
        /// </summary>
        private static void ShowLoadingPopup()
        {
			App.myGlobals.logger.LogDebug("MainWindow.xaml.cs: ShowLoadingPopup()");
            var p = new popupLoading();
            p.closedEarly = true;
            App.myGlobals.LoadingPopup = p;
            p.Closed += Window_Closed;
            p.LoadingProgressBar.Minimum = 0;
            p.LoadingProgressBar.Maximum = 100;
            p.Show();
            p.Activate();
        }

        /// <summary>
        /// Senders that are not a popupLoading are ignored. A popup closed while closedEarly is
        /// still true ends the application.
        /// </summary>
        private static void Window_Closed(object sender, EventArgs e)
        {
            popupLoading p = sender as popupLoading;
            if (p != null && (p.closedEarly))
            {
                App.myGlobals.MainApp.Shutdown();
            }
        }


        #endregion

        #endregion 


    }
}
