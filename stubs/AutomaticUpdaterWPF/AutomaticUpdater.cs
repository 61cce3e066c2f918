// Stand-in for wyDay.Controls.AutomaticUpdater (assembly AutomaticUpdaterWPF), the update service's WPF control.
// There is no update service here: a check always finds the program up to date.
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace wyDay.Controls
{
    public class BeforeArgs : EventArgs
    {
    }

    public class SuccessArgs : EventArgs
    {
    }

    public class FailArgs : EventArgs
    {
        public string ErrorMessage { get; set; }
    }

    /// <summary>Checks for updates when asked; no update is ever found, so UpToDate is raised.</summary>
    public class AutomaticUpdater : Control
    {
        public AutomaticUpdater()
        {
            Visibility = Visibility.Collapsed;
            Changes = string.Empty;
        }

        public event EventHandler<BeforeArgs> BeforeChecking;
        public event EventHandler Cancelled;
        public event EventHandler<SuccessArgs> UpToDate;
        public event EventHandler UpdateAvailable;
        public event EventHandler ReadyToBeInstalled;
        public event EventHandler<SuccessArgs> UpdateSuccessful;
        public event EventHandler<FailArgs> CheckingFailed;
        public event EventHandler<FailArgs> UpdateFailed;
        public event EventHandler<FailArgs> DownloadingOrExtractingFailed;

        /// <summary>What the last installed update changed; empty, as nothing is ever installed.</summary>
        public string Changes { get; private set; }

        /// <summary>Starts a check; that the program is up to date is told once the caller has returned.</summary>
        public void ForceCheckForUpdate()
        {
            if (BeforeChecking != null) BeforeChecking(this, new BeforeArgs());
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                if (UpToDate != null) UpToDate(this, new SuccessArgs());
            }));
        }

        /// <summary>Nothing is ever ready to install, so there is nothing to do.</summary>
        public void InstallNow()
        {
        }
    }
}
