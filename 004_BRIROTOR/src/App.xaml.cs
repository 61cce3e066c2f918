/*
 * Starts the WPF client and handles its fatal errors. The constructor creates the shared
 * GlobalDataContext, picks one of five rotating log files in the user's Documents folder and logs
 * startup. OnStartup makes every TextBox select its text on focus, then creates the main window.
 * The unhandled-exception handler logs the failure, shows an alert, stops the upload, print and
 * licensing threads held on the main window, logs off the licensing session and shuts down. Two
 * static helpers push control values into their bound sources or reload controls from them.
 */
using System;
using System.Configuration;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Xml;
using BitFactory.Logging;
using Telerik.Windows.Controls;
using System.Windows.Threading;
using DiagnosticsProcess = System.Diagnostics.Process;
using BRIROTOR.wcf1;
using BRIROTOR.GIPLicensing;
using System.Windows.Controls.Primitives;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Data;
using Telerik.Windows;

namespace BRIROTOR
{   
    public partial class App
    {
        /// <summary>
        /// Shared app state, created in the constructor. LogRotation assigns its logger, so the
        /// context must exist before that call.
        /// </summary>
        public static GlobalDataContext myGlobals;
        public static WCFClient WCFClient = new WCFClient();
        public static LicensingServiceClient WCFLicensing  = new LicensingServiceClient();
        
        public App()
        {
            myGlobals = new GlobalDataContext();
            myGlobals.IsResourcesLoaded = false;
            myGlobals.MainApp = this;
            string appDataFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            // This must come before the LogInfo call, which uses the logger this call assigns.
            LogRotation(appDataFolder, "GIP2Log");
            myGlobals.logger.LogInfo("Starting Adams.Net Client");
       }

        /// <summary>
        /// Handles exceptions that escape the UI dispatcher. Handled is set so WPF does not end the
        /// process itself; the handler then stops the worker threads and shuts down on its own.
        /// </summary>
        void AppDispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            DiagnosticsProcess currentProcess = DiagnosticsProcess.GetCurrentProcess();
            // Private memory in whole megabytes by integer division, e.g. 157,286,400 bytes logs
            // as 150.
            myGlobals.logger.LogStatus("Fatal Error - Current Memory: " + currentProcess.PrivateMemorySize64 / 1024 / 1024);
            myGlobals.logger.LogFatal("Uncaught exception occured", e.Exception);
            DialogParameters dialogParam = new DialogParameters();
            dialogParam.Content = "Fatal error has occured. Application will close.";

            // Only when certificateTypeList is set is the alert owned by the main window and
            // placed against it; otherwise default placement is used.
            if (myGlobals.certificateTypeList != null)
            {
                dialogParam.Owner = myGlobals.BRIROTORMainWindow;
                dialogParam.DialogStartupLocation = WindowStartupLocation.Manual;
                dialogParam.Top = myGlobals.BRIROTORMainWindow.Top;
                // Left is half the sum of the window's Left and Width, e.g. 100 and 800 give 450.
                dialogParam.Left = (myGlobals.BRIROTORMainWindow.Left + myGlobals.BRIROTORMainWindow.Width) / 2;
            }

            RadWindow.Alert(dialogParam);     
            e.Handled = true;
            if (Current != null)
            {
                // Each worker is stopped in its own try blocks: its alive flag is cleared, then
                // Abort is tried. Any failure, such as a null window or thread, is swallowed so
                // the other steps and Shutdown still run.
                try
                {                
                    myGlobals.BRIROTORMainWindow.uploadData.isUploadThreadAlive = false;
                    try
                    {
                        myGlobals.BRIROTORMainWindow.uploadData.uploadThread.Abort(); 
                    }
                    catch (Exception){}                    
                }
                catch (Exception){}

                try
                {                
                    myGlobals.BRIROTORMainWindow.printData.isPrintThreadAlive = false;
                    try
                    {
                        myGlobals.BRIROTORMainWindow.printData.printingThread.Abort(); 
                    }
                    catch (Exception){}                    
                }
                catch (Exception){}
                
                try
                {
                    // LogOffCurrentSession runs first; if it throws, the outer catch skips the
                    // licensing flag and Abort below.
                    WCFLicensing.LogOffCurrentSession(myGlobals.session.ActiveSessionId);
                    myGlobals.BRIROTORMainWindow.licensingData.isLicenseThreadAlive = false;
                    try
                    {
                        myGlobals.BRIROTORMainWindow.licensingData.licensingThread.Abort();
                    }
                    catch (Exception) { }
                }
                catch (Exception) { }

                Current.Shutdown();
            }
        }
        
        /// <summary>
        /// Assigns myGlobals.logger to one of five files, prefix_1.log to prefix_5.log, in
        /// loggerFolder, chosen by the LastLogFileNumber app setting. When that file is over 1 MB,
        /// logging moves to the next number, wrapping from 5 to 1, and the new number is written
        /// back to the config file.
        /// </summary>
        private void LogRotation(string loggerFolder, string logFilePrefix)
        {
            

            // All five files must exist before the size check below, because FileInfo.Length needs
            // an existing file.
            if (!System.IO.Directory.Exists(loggerFolder))
            {                 
                System.IO.Directory.CreateDirectory(loggerFolder);

                for (int i = 1; i <= 5; i++)
                {
                    string logFile = System.IO.Path.Combine(loggerFolder, logFilePrefix + "_" + i + ".log");
                    // Dispose releases the open stream that File.Create returns, so the file can
                    // be opened again for logging.
                    System.IO.File.Create(logFile).Dispose();
                }
            }
            else
            {
                for (int i = 1; i <= 5; i++)
                {
                    string logFile = System.IO.Path.Combine(loggerFolder, logFilePrefix + "_" + i + ".log");
                    if (!System.IO.File.Exists(logFile))
                    {
                        System.IO.File.Create(logFile).Dispose();
                    }
                }
            }
            
           
          
            
            System.Configuration.Configuration config = System.Configuration.ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);           
            // The LastLogFileNumber setting must be present and numeric: a missing key gives null
            // here, and non-numeric text makes Convert.ToInt32 throw.
            string lastLogFileNumber = config.AppSettings.Settings["LastLogFileNumber"].Value;
            int lastLogFileNumberInt = Convert.ToInt32(lastLogFileNumber);
            string newLogFilePath = "";

            // Both branches break, so only the file with the stored number is examined. If that
            // number is above 5, the body never runs and no logger is assigned here.
            for (int i = lastLogFileNumberInt; i <= 5; i++)
            {
                newLogFilePath = System.IO.Path.Combine(loggerFolder, logFilePrefix + "_" + i + ".log");
                System.IO.FileInfo fileInfo = new System.IO.FileInfo(newLogFilePath);
                long fileSizeInBytes = fileInfo.Length;

                // Example: the setting is 3 and GIP2Log_3.log is 1.2 MB, so GIP2Log_4.log is
                // deleted, becomes the new log and 4 is saved. With a setting of 5 the number
                // wraps to 0+1, so file 1 is reused.
                if (fileSizeInBytes > 1 * 1024 * 1024) //1 MB
                {
                    if (lastLogFileNumberInt == 5)
                    {
                        lastLogFileNumberInt = 0;
                    }
                    string newLogFileName = System.IO.Path.Combine(loggerFolder, logFilePrefix + "_" + (lastLogFileNumberInt + 1) + ".log");
                    System.IO.File.Delete(newLogFileName);
                    myGlobals.logger = new FileLogger(newLogFileName);

                    // The number is saved by editing the config XML. Inside appSettings, the entry
                    // whose first attribute equals LastLogFileNumber gets its second attribute
                    // replaced, so the key must come before the value there. RefreshSection then
                    // drops the cached values.
                    XmlDocument xmlDocument = new XmlDocument();
                    xmlDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
                    foreach (XmlElement element in xmlDocument.DocumentElement)
                    {
                        if (element.Name.Equals("appSettings"))
                        {
                            foreach (XmlNode node in element.ChildNodes)
                            {                              
                                if (node.Attributes[0].Value.Equals("LastLogFileNumber"))
                                {
                                    node.Attributes[1].Value = (lastLogFileNumberInt + 1).ToString();
                                }
                            }
                        }
                    }
                    xmlDocument.Save(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);

                    ConfigurationManager.RefreshSection("appSettings");
                    break;
                }
                else
                {
                    myGlobals.logger = new FileLogger(newLogFilePath);
                    break;
                }
            }          
        }

        /// <summary>
        /// Forces current values under element into their bound sources, whatever each binding's
        /// UpdateSourceTrigger is. It covers TextBox text, RadComboBox selected value,
        /// RadDatePicker date and CheckBox state. Telerik's ChildrenOfType does the tree walk, so
        /// this method does not recurse itself, and other control types, including plain ComboBox,
        /// are not covered.
        /// </summary>
        public static void RecurseBindingUpdateSource(UIElement element)
        {
            BindingExpression bExpression = null;
            foreach (TextBox tb in element.ChildrenOfType<TextBox>())
            {
                bExpression = tb.GetBindingExpression(TextBox.TextProperty);
                if (bExpression != null)
                {
                    bExpression.UpdateSource();
                }
            }

            foreach (RadComboBox comboBox in element.ChildrenOfType<RadComboBox>())
            {
                bExpression = comboBox.GetBindingExpression(Selector.SelectedValueProperty);
                if (bExpression != null)
                {
                    bExpression.UpdateSource();
                }
            }

            foreach (RadDatePicker dp in element.ChildrenOfType<RadDatePicker>())
            {
                bExpression = dp.GetBindingExpression(RadDateTimePicker.SelectedDateProperty);
                if (bExpression != null)
                {
                    bExpression.UpdateSource();
                }
            }

            foreach (CheckBox cb in element.ChildrenOfType<CheckBox>())
            {
                bExpression = cb.GetBindingExpression(ToggleButton.IsCheckedProperty);
                if (bExpression != null)
                {
                    bExpression.UpdateSource();
                }
            }
        }

        /// <summary>
        /// Works in the opposite direction: reloads bound controls from their sources. It descends
        /// only through Panel.Children, so controls inside a non-Panel container such as a Border
        /// are not reached. The controls it handles are TextBox, ComboBox, RadComboBox and
        /// RadDatePicker; CheckBox is not handled.
        /// </summary>
        public static void RecurseBindingUpdateTarget(UIElement element)
        {
            BindingExpression bExpression = null;
            if (element is Panel)
            {
                foreach (UIElement item in ((Panel)element).Children)
                {
                    RecurseBindingUpdateTarget(item);
                }
            }
            else
            {
                bExpression = null;
                if (element is TextBox)
                {
                    bExpression = ((TextBox)element).GetBindingExpression(TextBox.TextProperty);
                }
                else if (element is ComboBox)
                {
                    bExpression = ((ComboBox)element).GetBindingExpression(Selector.SelectedValueProperty);
                }
                else if (element is RadComboBox)
                {
                    bExpression = ((RadComboBox)element).GetBindingExpression(Selector.SelectedValueProperty);
                }
                else if (element is RadDatePicker)
                {
                    bExpression = ((RadDatePicker)element).GetBindingExpression(RadDateTimePicker.SelectedDateProperty);
                }

                if (bExpression != null)
                {
                    bExpression.UpdateTarget();
                }
            }
        }

        protected override void OnStartup(StartupEventArgs e)
        {
            // A class handler runs for GotFocus on every TextBox in the application, including
            // ones created later.
            EventManager.RegisterClassHandler(typeof(TextBox), UIElement.GotFocusEvent,
                new RoutedEventHandler(TextBox_GotFocus));

            base.OnStartup(e);
            // The window shows itself once its lists are loaded (HideLoadingPopup).
            new MainWindow();
        }

        private void TextBox_GotFocus(Object sender, RoutedEventArgs e)
        {
            (sender as TextBox).SelectAll();
        }
    }
}
