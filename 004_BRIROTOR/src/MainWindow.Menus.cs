/*
 * Handles the main window's menus and left-hand search bar, and starts and stops its background
 * worker threads. A search copies the bar's fields into the shared searchThreadData, runs a
 * SearchThread on a background thread, and SearchBtnComplete then turns its results into a
 * CertificateLookup page. Most option-bar and menu handlers only point ContentFrame at a page. The
 * upload, printing and licensing threads each share a data object whose alive flag and thread
 * handle the Exit and Closing handlers use to wait for queued work, stop the threads and log off
 * the licensing session. UserRights enables menu items for each right the service returns for the
 * current user.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows;
using Telerik.Windows.Controls;
using BRIROTOR.ContentPages;
using POCO_Entities;
using WCFCommon;

#endregion

namespace BRIROTOR
{
    /// <summary>
    ///     Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow
    {
        #region Certificate Printing Functions

        #region Printing Functions

        //------------------------------------------------------------------------------
        // radWindowPrintError
        //
        // Print Error Window
        //------------------------------------------------------------------------------
        public void radWindowPrintError()
        {
            // The alert is owned by the main window held in App.myGlobals and centered on it; only
            // an OK button is offered.
            DialogParameters dp = new DialogParameters
            {
                Header = "Error",
                Owner = App.myGlobals.BRIROTORMainWindow,
                DialogStartupLocation = WindowStartupLocation.CenterOwner,
                Content = "Unable to print certificates. Your printer may not be set up properly. \r\n Your certificates will be viewable at http://certificates.example",
                OkButtonContent = "Ok"
            };
            // Alert shows the message and returns without a result; this method has no callback.
            RadWindow.Alert(dp);
        }
        /// <summary>
        /// Close handler for a print dialog. It treats a close with no answer as a confirmation and
        /// then closes the sending window.
        /// </summary>
        private void OnConfirmCloseRadPrint(object sender, WindowClosedEventArgs e)
        {
            // A null DialogResult is replaced by true. Example: null becomes true, and the window
            // is closed below.
            if (e.DialogResult == null)
            {
                e.DialogResult = true;
            }

            // After the null case above, only an explicit false skips the close; true, or a null
            // turned into true, reaches it.
            if (e.DialogResult != null && e.DialogResult.Value)
            {
                RadWindow rw = sender as RadWindow;
                // The sender is cast with as, so a sender that is not a RadWindow is skipped
                // without an exception.
                if (rw != null) rw.Close();
            }
        }

        #endregion
        #endregion

        #region Left Hand Menu and Related Functions

        #region Search Bar and Related Functions
        //------------------------------------------------------------------------------
        // SearchBtnComplete
        //
        // Completes the search.
        //------------------------------------------------------------------------------
        public void SearchBtnComplete(Object state)
        {
            // Clearing the flag lets SearchBtn_Click start the next search. It is cleared before
            // the result is handled, so a second search can begin as soon as this method runs.
            searchThreadData.isThreadAlive = false;
            // The string "Error" marks a failed search; any other state counts as success and uses
            // searchThreadData.results.
            if (state.ToString() != "Error")
            {
                // The criteria come from the window's own fields set in SearchBtn_Click, not from
                // searchThreadData. The results list is the one the worker stored. The window
                // passes itself as well.
                ContentFrame.Navigate(new CertificateLookup(identification, panTicketNumber, certNumber, servicePoint, customerConfig, certType, isProofed, isPrinted, startDate, endDate, this, searchThreadData.results));
            }
            else
            {
                // Only the error branch puts the cursor back to the arrow; the success branch
                // leaves the wait cursor as SearchBtn_Click set it.
                Cursor = Cursors.Arrow;
                RadWindow.Alert(new DialogParameters() { Content = "Error searching certificates. Please try again later.", Owner = this });
            }
        }
        //------------------------------------------------------------------------------
        // SearchBtn_Click
        //
        // Starts the search thread with the search bar's fields.
        //------------------------------------------------------------------------------
        private void SearchBtn_Click(object sender, RoutedEventArgs e)
        {
            // Only one search runs at a time.
            if (searchThreadData.isThreadAlive)
                return;
            // The wait cursor stays until SearchBtnComplete resets it on error, or other code
            // resets it.
            Cursor = Cursors.Wait;
            // Reads the company id from the current company configuration; a missing configuration
            // throws here, before any thread starts.
            inspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId;
            identification = IdentificationTxt.Text;
            panTicketNumber = PanTicketNumTxt.Text;
            certNumber = CertNumTxt.Text;
            // The as casts give null when nothing is selected, and that null is passed on to the
            // search.
            servicePoint = ServicePointComboBox.SelectedItem as POCO_Entities.ServicePoint;
            customerConfig = companyList.SelectedItem as CustomerConfig;
            certType = CertTypeComboBox.SelectedItem as CertificateTypeServiceType;
            // Neither radio button checked leaves the flag out of the search.
            isProofed = ProofedYesBtn.IsChecked == true ? true : ProofedNoBtn.IsChecked == true ? false : (bool?)null;
            // Yes is tested before No. Example: PrintedYesBtn checked gives true, PrintedNoBtn
            // checked gives false.
            isPrinted = PrintedYesBtn.IsChecked == true ? true : PrintedNoBtn.IsChecked == true ? false : (bool?)null;
            startDate = StartDatePicker.SelectedDate;
            endDate = EndDatePicker.SelectedDate;

            // The worker reads only searchThreadData, never the controls.
            searchThreadData.inspectionCompanyId = inspectionCompanyId;
            searchThreadData.identification = identification;
            searchThreadData.panTicketNumber = panTicketNumber;
            searchThreadData.certNumber = certNumber;
            searchThreadData.servicePoint = servicePoint;
            searchThreadData.customerConfig = customerConfig;
            searchThreadData.certType = certType;
            searchThreadData.isProofed = isProofed;
            searchThreadData.isPrinted = isPrinted;
            searchThreadData.startDate = startDate;
            searchThreadData.endDate = endDate;

            // Each search builds a new SearchThread and Thread but reuses the one searchThreadData
            // object, so the previous run's fields are overwritten.
            searchThread = new SearchThread(searchThreadData, this);
            searchThread_Thread = new Thread(searchThread.Search);
            // As a background thread it does not keep the process alive when the application shuts
            // down.
            searchThread_Thread.IsBackground = true;
            searchThread_Thread.Name = "SearchThread";
            // The thread handle is stored on the shared data object so code holding only
            // searchThreadData can reach the thread.
            searchThreadData.searchThread = searchThread_Thread;
            searchThread_Thread.Start();
            // The flag is set after Start. Until it is set, the early-return guard at the top of
            // this handler does not block a new search.
            searchThreadData.isThreadAlive = true;
        }
        //------------------------------------------------------------------------------
        // SearchBarItem_GotFocus
        //
        // This fills the search bar's comboboxes with all the available options.
        //------------------------------------------------------------------------------
        private void SearchBarItem_GotFocus(object sender, RoutedEventArgs e)
        {
            // The lists are assigned again on every focus, so changes to the global lists show the
            // next time the bar gets focus.
            ServicePointComboBox.ItemsSource = App.myGlobals.servicePointList;
            // Customers are sorted by Name each time; the other two lists keep the order of the
            // global collections.
            companyList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            CertTypeComboBox.ItemsSource = App.myGlobals.certificateTypeList;
        }
        //------------------------------------------------------------------------------
        // ClearBtn_Click
        //
        // Clears all fields in the search bar.
        //------------------------------------------------------------------------------
        private void ClearBtn_Click(object sender, RoutedEventArgs e)
        {
            // Clearing sets Text values only. The next search still reads SelectedItem, Text and
            // SelectedDate from these controls.
            PanTicketNumTxt.Text = "";
            CertNumTxt.Text = "";
            IdentificationTxt.Text = "";
            ServicePointComboBox.Text = "";
            companyList.Text = "";
            CertTypeComboBox.Text = "";
            // With all four radio buttons unchecked, the next search sends null for both isProofed
            // and isPrinted.
            ProofedYesBtn.IsChecked = false;
            ProofedNoBtn.IsChecked = false;
            PrintedYesBtn.IsChecked = false;
            PrintedNoBtn.IsChecked = false;
            // The date pickers are cleared through their text, not by setting SelectedDate
            // directly.
            StartDatePicker.DateTimeText = "";
            EndDatePicker.DateTimeText = "";
        }

        #endregion

        #region Option Bar and Related Functions

        //------------------------------------------------------------------------------
        // EnterPaymentsBtn_Click
        //
        // Menu populating function for Enter Payments.
        //------------------------------------------------------------------------------
        private void EnterPaymentsBtn_Click(object sender, RoutedEventArgs e)
        {
            // Each option-bar handler sets ContentFrame.Source to a relative page URI, so the
            // frame loads a new instance of that XAML page.
            ContentFrame.Source = new Uri("/ContentPages/EnterPayments.xaml", UriKind.Relative);
        }


        //------------------------------------------------------------------------------
        // PaymentHistoryBtn_Click
        //
        // Menu populating function for Payment History.
        //------------------------------------------------------------------------------
        private void PaymentHistoryBtn_Click(object sender, RoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/PaymentHistory.xaml", UriKind.Relative);
        }


        //------------------------------------------------------------------------------
        // EndOfMonthBtn_Click
        //
        // Menu populating function for End of Month.
        //------------------------------------------------------------------------------
        private void EndOfMonthBtn_Click(object sender, RoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/EndofMonth.xaml", UriKind.Relative);
        }


        //------------------------------------------------------------------------------
        // EditTransactionsBtn_Click
        //
        // Menu populating function for Edit Transactions
        //------------------------------------------------------------------------------
        private void EditTransactionsBtn_Click(object sender, RoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/EditTransactions.xaml", UriKind.Relative);
        }


        //------------------------------------------------------------------------------
        // PrintStatementsBtn_Click
        //
        // Menu populating function for Print Statements
        //------------------------------------------------------------------------------
        private void PrintStatementsBtn_Click(object sender, RoutedEventArgs e)
        {
            Cursor = Cursors.Wait;
            // The wait cursor is set before the statements page loads; this handler does not set
            // it back.
            ContentFrame.Source = new Uri("/ContentPages/PrintStatements2.xaml", UriKind.Relative);
        }


        //------------------------------------------------------------------------------
        // PrintCustomersBtn
        //
        // Menu populating function for Print Customers
        //------------------------------------------------------------------------------
        private void PrintCustomersBtn_Click(object sender, RoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/CustomerList.xaml", UriKind.Relative);
        }


        //------------------------------------------------------------------------------
        // InvoicingBtn_Click
        //
        // Menu populating function for Invoicing
        //------------------------------------------------------------------------------
        private void InvoicingBtn_Click(object sender, RoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/Invoicing.xaml", UriKind.Relative);
        }
        //--------------------------------------------------
        // StartUploadThread
        //
        // This function creates the background thread that uploads inspections
        //--------------------------------------------------
        public void StartUploadThread(UploadThreadData uploadDataObj)
        {
            // The log entry is written on every call. Nothing here checks whether an upload thread
            // is already running.
            App.myGlobals.logger.LogInfo("Upload Thread not running - Create a new upload thread");
            // The worker object gets uploadDataObj and the window, and UploadThreadMain runs on
            // the new thread.
            UploadThread uploadThreadObj = new UploadThread(uploadDataObj, this);
            Thread newThread = new Thread(uploadThreadObj.UploadThreadMain);
            newThread.IsBackground = true;
            newThread.Name = "InspectionUploadThread";
            // The handle and the alive flag are written to this window's uploadData field, not to
            // the uploadDataObj parameter. The Exit and Closing handlers pass
            // App.myGlobals.BRIROTORMainWindow.uploadData.
            uploadData.uploadThread = newThread;
            newThread.Start();
            // The alive flag is set after Start. The Exit and Closing handlers set it false before
            // aborting the thread.
            uploadData.isUploadThreadAlive = true;
        }
        /// <summary>
        /// Replaces printData with a new object holding empty print and error queues. Any earlier
        /// queues are no longer reachable through printData.
        /// </summary>
        public void StartPrintingThread()
        {
            // The worker receives this same printData instance, so queued inspections and the
            // isPrinting and isError flags are shared between the worker and this window.
            printData = new PrintingThreadData {printQueue = new Queue<Inspection>(), errorQueue = new Queue<Inspection>()};
            PrintingThread printingThreadObj = new PrintingThread(printData);
            Thread newThread = new Thread(printingThreadObj.PrintThreadMain);

            newThread.IsBackground = true;
            newThread.Name = "InspectionPrintingThread";
            // The handle is stored so the Exit and Closing handlers can call Abort on it.
            printData.printingThread = newThread;
            newThread.Start();
            printData.isPrintThreadAlive = true;
        }
        /// <summary>
        /// Creates a fresh licensingData and starts LicensingThreadMain on a background thread that
        /// reads that shared object.
        /// </summary>
        public void StartLicensingThread()
        {
            licensingData = new LicensingThreadData();
            LicensingThread licensingThreadObj = new LicensingThread(licensingData);
            Thread newThread = new Thread(licensingThreadObj.LicensingThreadMain);

            newThread.IsBackground = true;
            newThread.Name = "LicensingThread";
            licensingData.licensingThread = newThread;
            // startTime is recorded before Start, so the worker sees it set from its first step.
            licensingData.startTime = DateTime.Now;
            newThread.Start();
            // The Exit and Closing handlers set this flag false and then abort the thread.
            licensingData.isLicenseThreadAlive = true;
        }


        //------------------------------------------------------------------------------
        // RadMenuItem_Exit_Click
        //
        // Exit Menu
        //------------------------------------------------------------------------------
        private void RadMenuItem_Exit_Click(object sender, RadRoutedEventArgs e)
        {
            // If the upload thread is Stopped, Aborted or AbortRequested, a new upload thread is
            // started so saves still in uploadData can be written before exit. Any exception, such
            // as a null uploadData or thread, is swallowed.
            try
            {
                string checkState = App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState.ToString();
                if (App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == ThreadState.Stopped ||
                    App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == ThreadState.Aborted ||
                    App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == ThreadState.AbortRequested)
                {
                    App.myGlobals.BRIROTORMainWindow.StartUploadThread(App.myGlobals.BRIROTORMainWindow.uploadData);
                }
            }
            catch
            {
                //ignore this ex
            }
            // When a save is in progress or queued, an alert is shown and the calling thread then
            // loops until saving ends or uploadData.isError is set.
            try
            {
                if (uploadData.tryingToSave || uploadData.saveQueue.Count > 0)
                {
                    DialogParameters dp = new DialogParameters
                    {
                        Content =
                            "Inspection Saving Has Not Yet Completed\r\nGIP will shut down when saving is complete",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    };
                    RadWindow.Alert(dp);

                    // The loop body is empty; it exits only when the upload side changes
                    // tryingToSave, saveQueue or isError.
                    do
                    {
                    } while (!uploadData.isError && (uploadData.tryingToSave || uploadData.saveQueue.Count > 0));
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
            }

            // Each shutdown step has its own try, so a failure in one step, such as a null object,
            // does not skip the later steps.
            try
            {
                uploadData.isUploadThreadAlive = false;
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            // The alive flag is cleared before Abort, so the worker is told to stop by both the
            // flag and the abort.
            try
            {
                uploadData.uploadThread.Abort();
            }
            catch (Exception ex)
            {
                ex.ToString();
            }

            try
            {
                // The wait on printQueue is entered only when printQueue is not empty. With an
                // empty printQueue, printing is stopped without waiting.
                if (printData.printQueue.Count > 0)
                {
                    do
                    {
                    } while (printData.printQueue.Count > 0);
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
            }

            // The print flag and abort follow the print-queue wait. Unlike the upload wait, that
            // wait checks neither isPrinting nor isError.
            try
            {
                printData.isPrintThreadAlive = false;
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            try
            {
                printData.printingThread.Abort();
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            // Logs off the licensing session by its active id before the licensing thread is
            // stopped.
            try
            {
                App.WCFLicensing.LogOffCurrentSession(App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            // The flag is cleared first, and the thread is then aborted in a separate try.
            try
            {
                licensingData.isLicenseThreadAlive = false;

            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            try
            {
                licensingData.licensingThread.Abort();
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            // Shutdown runs after every step above, whether or not those steps threw.
            Application.Current.Shutdown();
        }
        /// <summary>
        /// Runs when the window is closing. It repeats the exit sequence (restart a stopped upload
        /// thread, wait for saves, stop upload, wait for printing, stop printing, log off
        /// licensing) and never sets e.Cancel.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Same restart check as the Exit handler, so queued saves can still be written by a
            // running upload thread during the wait below.
            try
            {
                string checkState = App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState.ToString();
                if (App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == ThreadState.Stopped ||
                    App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == ThreadState.Aborted ||
                    App.myGlobals.BRIROTORMainWindow.uploadData.uploadThread.ThreadState == ThreadState.AbortRequested)
                {
                    App.myGlobals.BRIROTORMainWindow.StartUploadThread(App.myGlobals.BRIROTORMainWindow.uploadData);
                }
            }
            catch
            {
                //ignore this exceptio.  the upload thread was stopped but we need to restart it.
            }

            // The wait, the flag and the abort share one outer try. An exception before them, such
            // as from saveQueue, skips stopping the upload thread.
            try
            {
                if (uploadData.tryingToSave || uploadData.saveQueue.Count > 0)
                {
                    App.myGlobals.logger.LogStatus(
                    "Inspection Saving Has Not Yet Completed\r\nGIP will shut down when saving is complete");
                    DialogParameters dp = new DialogParameters
                    {
                        Content =
                            "Inspection Saving Has Not Yet Completed\r\nGIP will shut down when saving is complete",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    };
                    RadWindow.Alert(dp);

                    // As in the Exit handler, an error reported by the upload side ends the wait,
                    // even with items still queued.
                    do
                    {
                    } while (!uploadData.isError && (uploadData.tryingToSave || uploadData.saveQueue.Count > 0));
                }

                // These lines also run when nothing was queued, so the upload thread is always
                // told to stop on this path.
                App.myGlobals.logger.LogStatus("Upload Thread has finished saving, tell it to quit");
                uploadData.isUploadThreadAlive = false;
                try
                {
                    App.myGlobals.logger.LogStatus("Attempt to abort Upload Thread");
                    uploadData.uploadThread.Abort();
                }
                catch(Exception ex)
                {
                    //ignore this exception;
                    ex.ToString();
                }           

            }
            catch (Exception ex)
            {
                ex.ToString();
            }

            // The print wait runs only when printQueue has items. The flag and the abort below run
            // in every case unless an exception occurs first.
            try
            {
                if (printData.printQueue.Count > 0)
                {
                    DialogParameters dp = new DialogParameters
                    {
                        Content =
                            "Certificate Printing Has Not Yet Completed\r\nGIP will minimize and then shut down when printing is complete",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    };
                    RadWindow.Alert(dp);
                    // The window is minimized before the wait, so the window stays out of the way
                    // while printing finishes.
                    WindowState = WindowState.Minimized;
                    // Spins until printing stops or an error is reported. Example: a queue of zero
                    // with isPrinting still true keeps the loop running until the current job
                    // ends.
                    do
                    {
                    } while (!printData.isError && (printData.printQueue.Count > 0 || printData.isPrinting));
                }
                // Cleared after the wait, or at once when the queue was empty.
                printData.isPrintThreadAlive = false;

                try
                {
                    printData.printingThread.Abort();
                }
                catch (Exception ex)
                {
                    //ignore this exception;
                    ex.ToString();
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
            // The log-off and the licensing flag share a try. A failed LogOffCurrentSession skips
            // clearing the flag and aborting the licensing thread.
            try
            {
                App.WCFLicensing.LogOffCurrentSession(App.myGlobals.session.ActiveSessionId);
                licensingData.isLicenseThreadAlive = false;
                try
                {
                    //make sure the thread is killed as well
                    licensingData.licensingThread.Abort();
                }
                catch(Exception ex)
                {
                    //ignore this exception
                    ex.ToString();
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
            }
        }

        /// <summary>
        /// Navigates to a new SendEmailsandFaxes page object instead of a URI, so each click builds
        /// a fresh page.
        /// </summary>
        private void SendResultsBtn_Click(object sender, RoutedEventArgs e)
        {
            ContentFrame.Navigate(new SendEmailsandFaxes());
        }
        #endregion

        #region Menu Bar and related Functions
        //--------------------------------------------------
        // FeeManagement_Click
        //
        //  Populate the Fee Management section.
        //--------------------------------------------------
        private void FeeManagement_Click(object sender, RadRoutedEventArgs e)
        {
            // Besides loading the page, the two maintenance menu handlers enable DataEntryPanel;
            // nothing in this file disables it again.
            ContentFrame.Source = new Uri("/ContentPages/FeeAdmin.xaml", UriKind.Relative);
            DataEntryPanel.IsEnabled = true;
        }
        //--------------------------------------------------
        // CertPrinting_Click
        //
        //  Populate the Certificate Printing section.
        //--------------------------------------------------
        private void CertPrinting_Click(object sender, RadRoutedEventArgs e)
        {
            ContentFrame.Source = new Uri("/ContentPages/ConfigFile.xaml", UriKind.Relative);
            DataEntryPanel.IsEnabled = true;
        }
        /// <summary>
        /// Only shows a message; unlike SessionTimeOut it starts no shutdown. No Owner is set,
        /// unlike the other alerts here.
        /// </summary>
        public void OutOfLicenses()
        {
            RadWindow.Alert(new DialogParameters
            {
                Content = "Your session has timed out and there are no available licenses remaining",
                DialogStartupLocation = WindowStartupLocation.CenterOwner,
            });
        }
        /// <summary>
        /// Shows the timeout alert and then runs the Exit menu handler, so the full wait, stop,
        /// log-off and shutdown sequence follows.
        /// </summary>
        public void SessionTimeOut()
        {

            RadWindow.Alert(new DialogParameters
            {
                Content = "Your session has timed out, please relaunch GIP2.",
                Owner = App.myGlobals.BRIROTORMainWindow,
                DialogStartupLocation = WindowStartupLocation.CenterOwner,
            });
            // The Exit handler uses neither the sender nor the event arguments, so placeholder
            // objects are enough.
            RadMenuItem_Exit_Click(new Object(), new RadRoutedEventArgs());
        }

        //--------------------------------------------------
        // UserRights
        //
        // This setups the menu bar based on the user rights
        //--------------------------------------------------
        public void UserRights()
        {
            // The signature-pad flag is reset first, so only a "Signature Pad" right in this call
            // turns it on again.
            App.myGlobals.isSignaturePadEnabled = false;
            // Rights are fetched from the service for the current user and session. A failing call
            // throws out of this method before any control is changed.
            List<UserRight> userRights = App.WCFClient.getUserRightbyUserId(App.myGlobals.currentUser.UserId, App.myGlobals.session.ActiveSessionId);
            // Rights only add access: every case sets IsEnabled to true and none sets false.
            // Example: "Edit Transactions" plus "Invoicing" enables billingBar,
            // EditTransactionsBtn, InvoicingBtn and optionBar. A repeated right sets the same
            // controls again with no extra effect.
            foreach (var userRight in userRights)
            {
                // FirstOrDefault returns null for an id missing from rightsDefinitionsList.
                // Reading rightsDefinition.Description would then throw, and the remaining rights would not be
                // applied.
                var rightsDefinition = App.myGlobals.rightsDefinitionsList.Where(i => i.RightsDefinitionId == userRight.RightsDefinitionId).FirstOrDefault();
                switch (rightsDefinition.Description)
                {
                    // Administrative enables nearly every menu item. It does not enable
                    // Commodity_Weights, the ClassX, ClassY and Classified weights,
                    // Maintenance_Consignees, Reports_CALLENIX922, or the signature pad, so those
                    // still need their own rights.
                    case "Administrative":
                        File_Customer.IsEnabled = true;
                        File_Consignee.IsEnabled = true;
                        File_Inspector.IsEnabled = true;
                        File_Payment.IsEnabled = true;
                        Reports_DailyActivity.IsEnabled = true;
                        Reports_CustomerReport.IsEnabled = true;
                        Reports_EndOfMonth.IsEnabled = true;
                        Reports_PaymentHistory.IsEnabled = true;
                        Reports_SendEmailsFaxes.IsEnabled = true;
                        Reports_ResendEmailsFaxes.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Maintenance_Inspectors.IsEnabled = true;
                        Maintenance_ServicePoints.IsEnabled = true;
                        Maintenance_Configuration.IsEnabled = true;
                        Maintenance_ChangeComissionCompany.IsEnabled = true;
                        Maintenance_FeeManagement.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        proofingBar.IsEnabled = true;
                        printingBar.IsEnabled = true;
                        billingBar.IsEnabled = true;
                        EnterPaymentsBtn.IsEnabled = true;
                        PaymentHistoryBtn.IsEnabled = true;
                        EndOfMonthBtn.IsEnabled = true;
                        EditTransactionsBtn.IsEnabled = true;
                        PrintStatementsBtn.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        InvoicingBtn.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        SearchBarItem.IsEnabled = true;
                        //mostly the data views
                        Official.IsEnabled = true;
                        OfficialSampleOnly.IsEnabled = true;
                        Submitted.IsEnabled = true;
                        Submmitted_Commodity.IsEnabled = true;
                        Official_Commodity.IsEnabled = true;
                        Official_CommoditySampleOnly.IsEnabled = true;
                        Export.IsEnabled = true;
                        Official_Commercial.IsEnabled = true;
                        Submitted_Commercial.IsEnabled = true;
                        Stowage_Exam.IsEnabled = true;
                        Warehouse.IsEnabled = true;
                        Unofficial.IsEnabled = true;
                        UnofficialStowageExam.IsEnabled = true;
                        Maintenance_Remarks.IsEnabled = true;
                        break;
                    // Matching is an exact, case-sensitive comparison on the definition's
                    // Description; a description with other spelling falls through to default.
                    case "Change Commission Company":
                        Maintenance_ChangeComissionCompany.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Configuration":
                        Maintenance_Configuration.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Customer Maintenance":
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Daily Activity Reports":
                        Reports_DailyActivity.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    // Every "Data Entry" case enables billingBar, PrintCustomersBtn,
                    // File_Customer, Maintenance_CertificatePrinting, Maintenance_Customers and
                    // optionBar, plus the views for its own kind of entry.
                    case "Data Entry - Commercial":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Official_Commercial.IsEnabled = true;
                        Submitted_Commercial.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Data Entry - Commodity":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Commodity_Weights.IsEnabled = true;
                        Submmitted_Commodity.IsEnabled = true;
                        Official_Commodity.IsEnabled = true;
                        Official_CommoditySampleOnly.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Data Entry - Export":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Export.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    // Gold and Stowage both enable UnofficialStowageExam, so either right alone
                    // gives that view.
                    case "Data Entry - Gold":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Unofficial.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        UnofficialStowageExam.IsEnabled = true;
                        break;
                    case "Data Entry - Pink":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Submitted.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Data Entry - Stowage":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Stowage_Exam.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        UnofficialStowageExam.IsEnabled = true;
                        break;
                    case "Data Entry - Warehouse":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Warehouse.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    // Weight enables all four weight views. Commodity enables only
                    // Commodity_Weights, and Administrative enables none of them.
                    case "Data Entry - Weight":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        ClassX_Weights.IsEnabled = true;
                        ClassY_Weights.IsEnabled = true;
                        Classified_Weights.IsEnabled = true;
                        Commodity_Weights.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Data Entry - White":
                        billingBar.IsEnabled = true;
                        PrintCustomersBtn.IsEnabled = true;
                        File_Customer.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        Maintenance_Customers.IsEnabled = true;
                        Official.IsEnabled = true;
                        OfficialSampleOnly.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Edit Transactions":
                        billingBar.IsEnabled = true;
                        EditTransactionsBtn.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "End of Month":
                        billingBar.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        EndOfMonthBtn.IsEnabled = true;
                        Reports_EndOfMonth.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Enter Payments":
                        billingBar.IsEnabled = true;
                        File_Payment.IsEnabled = true;
                        EnterPaymentsBtn.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Invoicing":
                        billingBar.IsEnabled = true;
                        InvoicingBtn.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "View Payment History":
                        billingBar.IsEnabled = true;
                        PaymentHistoryBtn.IsEnabled = true;
                        Reports_PaymentHistory.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Statements":
                        billingBar.IsEnabled = true;
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        PrintStatementsBtn.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Certification - Print":
                        Maintenance_CertificatePrinting.IsEnabled = true;
                        printingBar.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Certification - Proof":
                        proofingBar.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Resend Emails and Faxes":
                        Reports_ResendEmailsFaxes.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Send Emails and Faxes":
                        Reports_SendEmailsFaxes.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    case "Searching":
                        SearchBarItem.IsEnabled = true;
                        optionBar.IsEnabled = true;
                        break;
                    // This and the cases below it enable a single item each and leave optionBar
                    // alone, so on their own they do not enable the option bar.
                    case "Fee Management":
                        Maintenance_FeeManagement.IsEnabled = true;
                        break;
                    // The only case that changes a global setting instead of a control; the reset
                    // at the top of the method makes this right the only way to turn it on.
                    case "Signature Pad":
                        App.myGlobals.isSignaturePadEnabled = true;
                        break;
                    case "Inspector Maintenance":
                        Maintenance_Inspectors.IsEnabled = true;
                        break;
                    case "Service Point Maintenance":
                        Maintenance_ServicePoints.IsEnabled = true;
                        break;
                    // This right enables Maintenance_Consignees, the only case that does.
                    case "Commission Company Maintenance":
                        Maintenance_Consignees.IsEnabled = true;
                        break;
                    case "CALLENIX 922 Report":
                        Reports_CALLENIX922.IsEnabled = true;
                        break;
                    // An unknown description changes nothing and the loop goes on to the next
                    // right.
                    default:
                        break;
                }
            }
        }
        #endregion
        #endregion
    }
}
