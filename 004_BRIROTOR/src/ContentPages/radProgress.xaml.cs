/*
 * Shows a progress window with two text lines that callers can update while work runs. Each
 * constructor disables the main window. The Unloaded handler enables it again and returns focus,
 * either to a control passed in or to the main window.
 */
using System.Windows;
using System.Windows.Controls;
using BRIROTOR.ContentPages;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// Interaction logic for radProgress.xaml
    /// </summary>
    public partial class radProgress : Window
    {
        /// <summary>
        /// The control to refocus on unload; null means the main window is focused and activated
        /// instead.
        /// </summary>
        public Control certFocus = null;
        public radProgress(string Message, string Message2)
        {
            InitializeComponent();
            LabelMessage.Content = Message;
            LabelMessage2.Content = Message2;
            App.myGlobals.BRIROTORMainWindow.Window.IsEnabled = false;
        }

        public radProgress(string Message, string Message2, Control oldFocus)
        {
            InitializeComponent();
            certFocus = oldFocus;
            LabelMessage.Content = Message;
            LabelMessage2.Content = Message2;
            App.myGlobals.BRIROTORMainWindow.Window.IsEnabled = false;
        }

        /// <summary>
        /// Replaces both lines at once; pass string.Empty to blank a line.
        /// </summary>
        public void UpdateProgressMessage(string Message, string Message2)
        {
            LabelMessage.Content = Message;
            LabelMessage2.Content = Message2;
        }

        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {
            // Re-enables the main window that the constructors disabled, before moving focus.
            App.myGlobals.BRIROTORMainWindow.Window.IsEnabled = true;
            if (certFocus != null)
            {
                certFocus.Focus();
            }
            else
            {
                App.myGlobals.BRIROTORMainWindow.Window.Focus();
                App.myGlobals.BRIROTORMainWindow.Window.Activate();
            }

        }
    }
}
