/*
 * Handles closing of this page's popup windows. Most handlers set their popup's Content to null
 * when it closes, so the window no longer holds the hosted content. One handler treats an alert
 * closed without a choice as confirmed and closes it, and another returns keyboard focus to a text
 * box after a short delay.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;
using System.Windows.Threading;
using System.Threading;
using System.Printing;
using System.Linq.Expressions;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : Page
    {
        private void starlinkPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            starlinkPopup.Content = null;
        }

        private void aflaKitPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            aflaKitPopup.Content = null;
        }

        private void weightSelect_Closed(object sender, WindowClosedEventArgs e)
        {
            weightCertSelectPopup.Content = null;
        }

        private void aflaPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            aflaPopup.Content = null;
        }

        private void odorPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            odorPopup.Content = null;
        }

        private void OnConfirmCloseODORAlert(object sender, WindowClosedEventArgs e)
        {
            // A close with no choice made, such as via the title bar, leaves DialogResult null.
            // Setting it to true sends that case through the same branch as an explicit confirm.
            if (e.DialogResult == null)
            {
                e.DialogResult = true;
            }
            if (e.DialogResult == true)
            {
                RadWindow confirmWindow = sender as RadWindow;
                confirmWindow.Close();
            }
        }

        protected void correctionDueToAlertClosed(Object sender, WindowClosedEventArgs e)
        {
            // The 700 ms wait runs on a thread-pool thread so the UI thread stays responsive.
            ThreadPool.QueueUserWorkItem(a =>
            {
                System.Threading.Thread.Sleep(700);
                // Focus must be called on the thread that owns the control. Invoke marshals it
                // there and blocks the pool thread until it finishes.
                CorrectionDueToTxt.Dispatcher.Invoke(new Action(() =>
                {
                    CorrectionDueToTxt.Focus();
                }));
            });
        }
    }
}
