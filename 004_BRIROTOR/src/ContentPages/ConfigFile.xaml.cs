/*
 * Lets the user pick the certificate printer and stores it as the Printer key in the
 * CertificatePrinting section of an INI file held in the global config source. The constructor
 * lists the installed printers. It then either creates the file with an empty printer entry or
 * loads the file and preselects the saved printer, and finally validates. Save writes the chosen
 * printer to the file. Closing the page, or leaving it while no printer is saved, goes through
 * Validate, and unloading without a saved printer sends the frame back to this page.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using Telerik.Windows.Controls;
using Nini.Config;
using System.IO;
using System.Drawing.Printing;


namespace BRIROTOR.ContentPages
{
    public partial class ConfigFile : Page
    {
        public ConfigFile()
        {
            InitializeComponent();
     
       
            // Names come from the system's installed printers, and the saved name is matched
            // against them exactly.
            foreach (String printer in PrinterSettings.InstalledPrinters) {
                RadComboBoxItem comboItem = new RadComboBoxItem();
                comboItem.Content = printer;
                PrinterComboBox.Items.Add(comboItem);
            }

            if (!File.Exists(App.myGlobals.configFile))
            {
                // The global config source is replaced here, so later reads and saves on this page
                // use this instance.
                App.myGlobals.configSource = new IniConfigSource();
                try
                {
                    IConfig config = App.myGlobals.configSource.AddConfig("CertificatePrinting");
                    // Saving with the path first gives the later parameterless Save a file to
                    // write to.
                    App.myGlobals.configSource.Save(App.myGlobals.configFile);
                    config.Set("Printer", "");
                    App.myGlobals.configSource.Save();
                }
                catch (Exception ex)
                {
                    ex.ToString();
                }
            }
            else
            {
                App.myGlobals.configSource = new IniConfigSource(App.myGlobals.configFile);
                IConfig config = App.myGlobals.configSource.Configs["CertificatePrinting"];
                // A file without the section gets it added, as a new file does.
                if (config == null)
                    config = App.myGlobals.configSource.AddConfig("CertificatePrinting");
                foreach (RadComboBoxItem item in PrinterComboBox.Items)
                {
                    // A saved printer that is no longer installed matches no item and leaves
                    // nothing selected.
                    if (config.Get("Printer") == item.Content.ToString())
                    {
                        item.IsSelected = true;
                        break;
                    }
                }
            }
            Validate();
        }

        private void Save_Click(object sender, RoutedEventArgs e)
        {
            IConfig config = App.myGlobals.configSource.Configs["CertificatePrinting"];
            // With nothing selected the method stops before writing, so any printer already saved
            // is kept.
            if (PrinterComboBox.SelectedItem == null)
            {
                ErrorLbl.Content = "\r\nPlease Select A Printer. \r\nThen Save. ";
                ErrorLbl.Visibility = Visibility.Visible;
                return;
            }
            // Content is the printer name string set when the list was filled.
            config.Set("Printer", ((RadComboBoxItem)PrinterComboBox.SelectedItem).Content);
            Boolean hasErrors = false;
            try
            {
                App.myGlobals.configSource.Save();
            }
            catch (Exception ex)
            {
                hasErrors = true;
                App.myGlobals.logger.LogError("Cannot Save Printer Settings: " + ex.ToString());
            }
            if (!hasErrors)
            {
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Printer settings saved successfully.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
            else
            {
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Printer settings were unable to save, please try again later.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }

            // The label is cleared, and Validate then rebuilds it from the value just saved.
            ErrorLbl.Content = "";
            ErrorLbl.Visibility = Visibility.Hidden;
            Validate();
        }

        private void CloseBtn_Click(object sender, RoutedEventArgs e)
        {
            if (Validate())
            {
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
            }
        }

        private Boolean Validate()
        {
            ErrorLbl.Content = "";
            ErrorLbl.Visibility = Visibility.Hidden;


            IConfig config = App.myGlobals.configSource.Configs["CertificatePrinting"];
            Boolean isValid = true;

            // Validation reads the stored value, not the combo box, so a selection counts only
            // after Save.
            if (string.IsNullOrWhiteSpace(config.Get("Printer")))
            {
                isValid = false;
                ErrorLbl.Content += "\r\nPlease Select A Printer. ";
                ErrorLbl.Visibility = Visibility.Visible;
            }

            // The text is appended even when the value is valid, but the label stays hidden in
            // that case.
            ErrorLbl.Content += "\r\nThen Save. ";

            return isValid;
        }

        private void Page_Unloaded(object sender, RoutedEventArgs e)
        {
            // Leaving with no saved printer navigates the frame back to this page.
            if (!Validate())
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/ConfigFile.xaml", UriKind.Relative);
        }
    }
}
