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
        public bool Cancel { get; set; }
    }

    public class SuccessArgs : EventArgs
    {
        public string Version { get; set; }
    }

    public class FailArgs : EventArgs
    {
        public string ErrorTitle { get; set; }
        public string ErrorMessage { get; set; }
    }

    public delegate void BeforeHandler(object sender, BeforeArgs e);
    public delegate void SuccessHandler(object sender, SuccessArgs e);
    public delegate void FailHandler(object sender, FailArgs e);

    /// <summary>Checks for updates when asked; no update is ever found, so UpToDate is raised.</summary>
    public class AutomaticUpdater : Control
    {
        public AutomaticUpdater()
        {
            Visibility = Visibility.Collapsed;
            Changes = string.Empty;
        }

        public event BeforeHandler BeforeChecking;
        public event EventHandler Cancelled;
        public event SuccessHandler UpToDate;
        public event EventHandler UpdateAvailable;
        public event EventHandler ReadyToBeInstalled;
        public event SuccessHandler UpdateSuccessful;
        public event FailHandler CheckingFailed;
        public event FailHandler UpdateFailed;
        public event FailHandler DownloadingOrExtractingFailed;

        /// <summary>What the last installed update changed; empty, as nothing is ever installed.</summary>
        public string Changes { get; private set; }

        public string Version
        {
            get
            {
                var entry = System.Reflection.Assembly.GetEntryAssembly();
                return entry != null ? entry.GetName().Version.ToString() : string.Empty;
            }
        }

        /// <summary>Starts a check; its outcome (cancelled, or up to date) is told once the caller has returned.</summary>
        public bool ForceCheckForUpdate()
        {
            var before = new BeforeArgs();
            if (BeforeChecking != null) BeforeChecking(this, before);
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                if (before.Cancel)
                {
                    if (Cancelled != null) Cancelled(this, EventArgs.Empty);
                }
                else if (UpToDate != null)
                {
                    UpToDate(this, new SuccessArgs { Version = Version });
                }
            }));
            return !before.Cancel;
        }

        /// <summary>Nothing is ever ready to install, so there is nothing to do.</summary>
        public bool InstallNow()
        {
            return false;
        }
    }
}
