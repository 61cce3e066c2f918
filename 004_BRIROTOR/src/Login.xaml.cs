/*
 * Login window that checks for an application update on open, then validates a username and
 * password against the membership provider. Validation runs off the UI thread and writes its
 * outcome into the static isValid or the error fields. The result is then marshalled back through
 * the dispatcher to one of the two StopLogin overloads. When a current user already exists, the
 * window acts as a session re-login: the username is locked and success re-shows the main window
 * instead of filling in the global login state.
 */
using System;
using System.Threading;
using System.Web.Security;
using System.Windows;
using Telerik.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Threading;


namespace BRIROTOR
{
    public partial class Login : Window
    {
        /// <summary>
        /// Static, so shared by every Login instance; set by the background validation and read by
        /// StopLogin() on the UI thread.
        /// </summary>
        private static bool isValid = false;
        private static string localUsername = "";

        /// <summary>
        /// Set only when ValidateUser throws; StopLogin(Object) checks it to decide whether to show
        /// an error and shut the application down.
        /// </summary>
        private bool globalIsError = false;
        private Exception errorException;
        /// <summary>
        /// Decides what StopLogin() does on success: set up the global login state (true) or just
        /// re-show the main window (false).
        /// </summary>
        private bool isNewLogin = true;
        private string errorMessage = "";

        public Login()
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login() - constructor NEW");
            InitializeComponent();
            // The busy overlay stays up until an updater handler clears it. Under a debugger it
            // starts cleared, so the form is usable without waiting for the update check.
            if (!System.Diagnostics.Debugger.IsAttached)
            {
                BusyIndicator.IsBusy = true;
            }
            else
            {
                App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): isbusy indicator");
                BusyIndicator.IsBusy = false;
            }
            // Wire up the key events
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_UpdateSuccessful");
            // Handlers are attached before ForceCheckForUpdate so that events raised by that check
            // are received. Cancelled, DownloadingOrExtractingFailed, UpToDate, UpdateFailed,
            // CheckingFailed and UpdateSuccessful clear the busy overlay and focus Username; the
            // other three only log or install.
            AutoUpdater.UpdateSuccessful += AutoUpdater_UpdateSuccessful;
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_UpdateAvailable");
            AutoUpdater.UpdateAvailable += AutoUpdater_UpdateAvailable;
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_ReadyToBeInstalled");
            AutoUpdater.ReadyToBeInstalled += AutoUpdater_ReadyToBeInstalled;
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_CheckingFailed");
            AutoUpdater.CheckingFailed += AutoUpdater_CheckingFailed;
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_UpdateFailed");
            AutoUpdater.UpdateFailed += AutoUpdater_UpdateFailed;
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_UpToDate");
            AutoUpdater.UpToDate += AutoUpdater_UpToDate;
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_DownloadingOrExtractingFailed");
            AutoUpdater.DownloadingOrExtractingFailed += AutoUpdater_DownloadingOrExtractingFailed;
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_BeforeChecking");
            AutoUpdater.BeforeChecking += AutoUpdater_BeforeChecking;
            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): AutoUpdater_Cancelled");
            AutoUpdater.Cancelled += AutoUpdater_Cancelled;

            App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): force update check");
            AutoUpdater.ForceCheckForUpdate();

            // A non-null current user means this window was opened over an existing session. The
            // name is taken from the globals and cannot be changed.
            if (App.myGlobals.currentUser != null)
            {
                // This should also indicate re-login situation
                isNewLogin = false;

                Username.Text = App.myGlobals.Username;
                Username.IsReadOnly = true;
                LabelMessage.Content = "Session timed out";
                App.myGlobals.logger.LogDebug("Login.xaml.cs: Login(): Session timed out for user " + App.myGlobals.Username);

            }

        }

        void AutoUpdater_Cancelled(object sender, EventArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_Cancelled()");
            BusyIndicator.IsBusy = false;
            Username.Focus();
        }

        void AutoUpdater_BeforeChecking(object sender, wyDay.Controls.BeforeArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_BeforeChecking()");
        }

        void AutoUpdater_DownloadingOrExtractingFailed(object sender, wyDay.Controls.FailArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_DownloadingOrExtractingFailed()");
            BusyIndicator.IsBusy = false;
            Username.Focus();
        }

        void AutoUpdater_UpToDate(object sender, wyDay.Controls.SuccessArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_UpToDate()");
            BusyIndicator.IsBusy = false;
            Username.Focus();
            RadWindow.Alert(new DialogParameters()
            {
                Content = "Up To date ",
                Owner = this,
                DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            });
        }

        void AutoUpdater_UpdateFailed(object sender, wyDay.Controls.FailArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_UpdateFailed()");
            BusyIndicator.IsBusy = false;
            Username.Focus();
            RadWindow.Alert(new DialogParameters()
            {
                Content = "Error Updating " + e.ErrorMessage,
                Owner = this,
                DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            });
        }

        void AutoUpdater_CheckingFailed(object sender, wyDay.Controls.FailArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_CheckingFailed()");
            BusyIndicator.IsBusy = false;
            Username.Focus();
            // Only this alert is guarded: an exception while showing it is logged and swallowed,
            // so the handler still finishes after clearing the busy overlay.
            try
            {
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Error check failed " + e.ErrorMessage,
                    Owner = this,
                    DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                });
            }
            catch (Exception c)
            {
                App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_CheckingFailed(): Exception " + c.ToString());
            }
        }

        void AutoUpdater_UpdateAvailable(object sender, EventArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_UpdateAvailable()");
        }

        void AutoUpdater_UpdateSuccessful(object sender, wyDay.Controls.SuccessArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_UpdateSuccessful()");
            // Shows the text in AutoUpdater.Changes before the overlay is cleared and focus
            // returns to Username.
            RadWindow.Alert(AutoUpdater.Changes);
            BusyIndicator.IsBusy = false;
            Username.Focus();
        }

        void AutoUpdater_ReadyToBeInstalled(object sender, EventArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: AutoUpdater_ReadyToBeInstalled()");
            // Installation starts immediately, but only when no debugger is attached; otherwise
            // the prepared update is left uninstalled.
            if (!System.Diagnostics.Debugger.IsAttached)
            {
                AutoUpdater.InstallNow();
            }
        }

        private void CancelButton_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: CancelButton_Click()");
            // Terminates the process at once with exit code 0 rather than just closing this
            // window.
            System.Environment.Exit(0);
        }

        private void LoginButton_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: LoginButton_Click()");
            // Disabled so validation is not started twice at once; only the failure branch of
            // StopLogin() turns it back on.
            LoginButton.IsEnabled = false;

            // Both credentials are captured here, on the UI thread, before the background delegate
            // runs.
            localUsername = Username.Text;
            string localPassword = Password.Password;
            StartLogin();

            App.myGlobals.logger.LogDebug("Login.xaml.cs: LoginButton_Click(): Setting up ValidateUser call");
                ThreadStart ts = delegate
                {
                    try
                    {

                        // Runs on a thread-pool thread; the username and password are copied
                        // into locals first on the UI thread so the check does not depend on the
                        // controls.
                        isValid = Membership.ValidateUser(localUsername, localPassword);
                    }
                    catch (Exception error)
                    {
                        // On failure the error fields are filled in before StopLogin(Object) is
                        // called, because that overload reads them.
                        App.myGlobals.LogException("Login.xaml.cs: Call to ValidateUser in the membership provider failed", error);
                        this.globalIsError = true;
                        this.errorException = error;
                        this.errorMessage = "Authentication Failed.  Press OK to close application and try again.";
                        // The cast to WaitCallback selects the one-argument StopLogin overload.
                        // Invoke is synchronous, so this worker waits until that overload returns,
                        // then exits without running StopLogin().
                        this.Dispatcher.Invoke(DispatcherPriority.Normal, (System.Threading.WaitCallback)StopLogin, null);
                        return;
                    }

                    // BeginInvoke queues StopLogin() on the UI thread without blocking the worker.
                    // That method touches controls, so it cannot run on the worker thread.
                    this.Dispatcher.BeginInvoke(DispatcherPriority.Normal,
                        new EventHandler(delegate { StopLogin(); }), null, null);

                };
                App.myGlobals.logger.LogDebug("Login.xaml.cs: LoginButton_Click(): Calling ValidateUser by invoking BeginInvoke()");
                // Asynchronous delegate invocation runs ts on another thread. The completion
                // callback calls EndInvoke to finish the call.
                ts.BeginInvoke(delegate(IAsyncResult ar) { ts.EndInvoke(ar); }, null);
            
        }

        private void StartLogin()
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: StartLogin()");
            LabelMessage.Content = "Authenticating...";
            radProgressBar1.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Does nothing unless globalIsError is set. The dialog is centred on the main window only
        /// when App.myGlobals.certificateTypeList is non-null; otherwise no owner is set. After the
        /// alert the application is shut down.
        /// </summary>
        private void StopLogin(Object state)
        {
            if (this.globalIsError == true)
            {
                DialogParameters Dialog = new DialogParameters();
                Dialog.Content = "Error: " + this.errorMessage;
                if (App.myGlobals.certificateTypeList != null)
                {
                    Dialog.Owner = App.myGlobals.BRIROTORMainWindow;
                    Dialog.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                }

                RadWindow.Alert(Dialog);
                Application.Current.Shutdown();
            }
        }

        /// <summary>
        /// Runs on the UI thread after a validation that did not throw. The outcome comes from the
        /// static isValid.
        /// </summary>
        private void StopLogin()
        {
            App.myGlobals.logger.LogDebug("Login.xaml.cs: StopLogin()");
            radProgressBar1.Visibility = Visibility.Hidden;
            if (isValid == true)
            {
                if (isNewLogin)
                {
                    App.myGlobals.logger.LogDebug("Login.xaml.cs: StopLogin(): New login");
                    LabelMessage.Content = "Loading Application...";
                    // Username is read again from the text box here. The lowercase username field
                    // instead uses localUsername, the copy taken at click time; the password is
                    // also re-read from its control.
                    App.myGlobals.Username = Username.Text;
                    App.myGlobals.IsUserLoggedIn = true;
                    // Enabling the main window is what lets the user into the application after a
                    // first login.
                    App.myGlobals.MainApp.MainWindow.IsEnabled = true;
                    App.myGlobals.username = localUsername;
                    App.myGlobals.password = Password.Password;
                    App.myGlobals.logger.LogDebug("User " + Username.Text + " logged in");
                    radProgressBar1.Visibility = System.Windows.Visibility.Hidden;
                }
                else
                {
                    App.myGlobals.logger.LogDebug("User " + App.myGlobals.Username + " re-logged in");
                    // On re-login the stored credentials are left unchanged; only the main window
                    // is shown again.
                    App.myGlobals.BRIROTORMainWindow.Show();

                }
                // The window closes on either success path. On failure it stays open with the
                // button re-enabled so the user can retry.
                this.Close();
            }
            else
            {
                App.myGlobals.logger.LogDebug("Login.xaml.cs: StopLogin(): Login failed for user " + Username.Text);
                LabelMessage.Content = "Login failed!";
                radProgressBar1.Visibility = System.Windows.Visibility.Hidden;
                LoginButton.IsEnabled = true;
            }
        }
        /// <summary>
        /// Setting Continue to false ends the nested message loop of the DispatcherFrame passed in.
        /// The argument must be a DispatcherFrame or the cast throws. The null return fits a
        /// delegate that must return an object.
        /// </summary>
        public object ExitFrame(object f)
        {
            ((DispatcherFrame)f).Continue = false;

            return null;
        }

        private void Window_Closed(object sender, EventArgs e)
        {
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
        }
    }
}
