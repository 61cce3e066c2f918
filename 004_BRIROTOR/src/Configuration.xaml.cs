/*
 * Lets the user edit the shared company configuration in App.myGlobals, which is bound directly to
 * configurationGrid, and save it through the WCF client. The constructor keeps a static clone of
 * the configuration, and Save compares it against the edited object. When they differ, the clone
 * is saved as an obsolete record and the edited configuration is saved as a new one, after which
 * the parent company is saved separately. Logo and watermark buttons load image files of at most
 * 100,000 bytes and re-encode them to BMP bytes with ConvertImageToByteArray. Close and a
 * successful Save both navigate the main frame to Home.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Telerik.Windows.Controls;
using System.Windows.Media.Imaging;
using POCO_Entities;
using System.Text.RegularExpressions;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Configuration.xaml
    /// </summary>
    public partial class Configuration : Page
    {
        /// <summary>
        /// Anchored pattern: a local part of letters, digits, underscore, dot, hyphen or
        /// apostrophe, then "@", then one or more dot-terminated labels, then a final run of 2 to 4
        /// alphanumerics.
        /// </summary>
        public const string MatchEmailPattern =
           @"^([a-zA-Z0-9_\.\-\'])+\@(([a-zA-Z0-9\-])+\.)+([a-zA-Z0-9]{2,4})+$";

        /// <summary>
        /// Static, so it is shared by every Configuration page; it holds the configuration as it
        /// stood at construction or at the last save, and Save treats it as the record to retire.
        /// </summary>
        public static InspectionCompanyConfig saveInspectionCC;

        public Configuration()
        {
            InitializeComponent();
            
            // The clone is taken before binding, so edits made through the grid reach the global
            // object but not this snapshot.
            saveInspectionCC = App.myGlobals.currentCompanyConfig.Clone();

            // The grid works on the shared global object itself rather than on a copy.
            configurationGrid.DataContext = App.myGlobals.currentCompanyConfig;

            if (App.myGlobals.currentCompanyConfig.Logo != null)
            {
                try
                {

                    // BeginInit/EndInit are needed to set StreamSource before decoding; if the
                    // stored bytes cannot be decoded, the failure is only logged and the image
                    // stays empty.
                    BitmapImage logo = new BitmapImage();
                    logo.BeginInit();
                    logo.StreamSource = new MemoryStream(App.myGlobals.currentCompanyConfig.Logo);
                    logo.EndInit();
                    image.Source = logo;
                }
                catch (Exception ex)
                {

                   App.myGlobals.logger.LogDebug("Unable to decode bitmap logo", ex);
                }
            }
        }

        private void Button_Save(object sender, RoutedEventArgs e)
        {
            if (Valid())
            {
                // The limits are raised only for a BasicHttpBinding; 5,000,000 is applied to
                // received message size, buffer size and array length, which governs how large a
                // returned configuration with image bytes may be.
                if (App.WCFClient.Endpoint.Binding is System.ServiceModel.BasicHttpBinding)
                {
                    System.ServiceModel.BasicHttpBinding binding = (System.ServiceModel.BasicHttpBinding)App.WCFClient.Endpoint.Binding;

                    int maxmessagesize = 5000000;
                    binding.MaxReceivedMessageSize = maxmessagesize;
                    binding.MaxBufferSize = maxmessagesize;
                    binding.ReaderQuotas.MaxArrayLength = maxmessagesize;
                }

                InspectionCompanyConfig backup = App.myGlobals.currentCompanyConfig.Clone();
                App.myGlobals.currentCompanyConfig.Inspections = null;
              
                // The result depends on how != is defined for InspectionCompanyConfig; when the
                // two are unequal, the old and new records are both written.
                if (App.myGlobals.currentCompanyConfig != saveInspectionCC)
                {
                    // The snapshot is detached from its company, flagged obsolete with the current
                    // time, and saved.
                    saveInspectionCC.InspectionCompany = null;
                    saveInspectionCC.BoolObsolete = true;
                    saveInspectionCC.DateOfObsolete = DateTime.Now;
                    App.WCFClient.saveInspectionCompanyConfig(saveInspectionCC, App.myGlobals.session.ActiveSessionId);

                    App.myGlobals.currentCompanyConfig.InspectionCompany = null;
                    // An id of 0 sends the edited config as a new record, and the object the
                    // service returns replaces the global one, so later lines act on that returned
                    // object.
                    App.myGlobals.currentCompanyConfig.InspectionCompanyConfigId = 0;
                    App.myGlobals.currentCompanyConfig = App.WCFClient.saveInspectionCompanyConfig(App.myGlobals.currentCompanyConfig, App.myGlobals.session.ActiveSessionId);
                }

                App.myGlobals.currentCompanyConfig.InspectionCompany = backup.InspectionCompany;
                App.myGlobals.currentCompanyConfig.InspectionCompany.FeeDefinitions = null;
                App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyConfigs = null;
                App.myGlobals.currentCompanyConfig.InspectionCompany.ServicePoints = null;
                App.myGlobals.currentCompanyConfig.InspectionCompany.Users = null;
                App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyRights = null;
                App.WCFClient.saveInspectionCompany(App.myGlobals.currentCompanyConfig.InspectionCompany, App.myGlobals.session.ActiveSessionId);

                saveInspectionCC = null;
                // The snapshot is refreshed so the next Save compares against what was just
                // written.
                saveInspectionCC = App.myGlobals.currentCompanyConfig.Clone();
                DialogParameters dp = new DialogParameters();
                String s = "Configuration Saved!";
                dp.Content = new TextBlock { Text = s, TextWrapping = TextWrapping.Wrap, Width = 250 };
                dp.Owner = App.myGlobals.BRIROTORMainWindow;
                dp.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;

                RadWindow.Alert(dp);
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);

            }
        }

        /// <summary>
        /// Checks phone, then emails, then fax emails; the first failure shows an alert and returns
        /// false, and blank or whitespace fields are skipped.
        /// </summary>
        private bool Valid()
        {
            double num;
            if (!string.IsNullOrWhiteSpace(Phone.Text))
            {
                // Any text double.TryParse accepts passes, so "5551234" passes but "555-1234"
                // fails on the hyphen.
                if (!double.TryParse(Phone.Text, out num))
                {
                    RadWindow.Alert(new DialogParameters { Content = "Phone Number must only contain numbers.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    return false;
                }
            }

            if (!string.IsNullOrWhiteSpace(Email.Text))
            {
                string[] emails = Email.Text.Split(',');
                foreach (string s in emails)
                {
                    if (!Regex.IsMatch(s, MatchEmailPattern))
                    {
                        RadWindow.Alert(new DialogParameters { Content = "Make sure all emails are valid and separated by commas.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        return false;
                    }
                }
            }
            // Fax entries are checked against the same email pattern, one comma-separated piece at
            // a time.
            if (!string.IsNullOrWhiteSpace(ResultsRelayFax.Text))
            {
                string[] faxes = ResultsRelayFax.Text.Split(',');
                foreach (string s in faxes)
                {
                    if (!Regex.IsMatch(s, MatchEmailPattern))
                    {
                        RadWindow.Alert(new DialogParameters { Content = "Make sure all results relay fax emails are valid and separated by commas.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        return false;
                    }
                }
            }

            return true;
        }

        private void Button_Clear(object sender, RoutedEventArgs e)
        {
            // Only the binding is removed: the global configuration and the static snapshot keep
            // their values.
            configurationGrid.DataContext = null;
        }

        private void Button_Close(object sender, RoutedEventArgs e)
        {
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }

        private void browseButton_Click(object sender, RoutedEventArgs e)
        {
            // Configure open file dialog box
            var dialog = new Microsoft.Win32.OpenFileDialog
            {
                FileName = "Logo",
                DefaultExt = ".jpg"
            };

            // Open the file selection box
            var result = dialog.ShowDialog();

            //If the user has selected a file, 
            if (result == true)
            {
                //If the file is larger than 100KB tell the user to use a smaller image
                FileInfo fi = new FileInfo(dialog.FileName);
                // The limit applies to the file on disk and is checked before decoding; the bytes
                // stored are the BMP re-encoding and can be larger.
                if (fi.Length > 100000)
                {
                    DialogParameters dp = new DialogParameters();
                    String s = "ERROR: Cannot select a logo file that is larger than 100,000 bytes (100KB). Please use an image manipulation software to make the logo smaller.";
                    dp.Content = new TextBlock { Text = s, TextWrapping = TextWrapping.Wrap, Width = 250  };
                    dp.Owner = App.myGlobals.BRIROTORMainWindow;
                    dp.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                    RadWindow.Alert(dp);
                    return;
                }

                //Store the file's path in a string and turn it into a usable BitmapImage object to store in the db.
                string path = dialog.FileName;
                try
                {
                    // Decoding happens here, so a file that is unreadable or not an image throws
                    // and the catch below shows its path.
                    ImageSource img = new BitmapImage(new Uri(path));
                    BitmapImage bImg = img as BitmapImage;
                    // The logo is stored on the global configuration at once and is persisted only
                    // when Save runs.
                    App.myGlobals.currentCompanyConfig.Logo = ConvertImageToByteArray(bImg);
                    image.Source = img;
                }
                catch (Exception)
                {
                    RadWindow.Alert(new DialogParameters { Content = "Error opening logo file: " + path, Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                }
            }
        }
        
        /// <summary>
        /// Convert specific bitmapimage to byte array
        /// </summary>
        /// <param name="src">logo</param>
        /// <returns>A byte array</returns>
        public byte[] ConvertImageToByteArray(BitmapImage src)
        {
            // Every source format is re-encoded as a single-frame BMP. Because BMP is generally
            // uncompressed, a JPEG under 100,000 bytes can become a much larger array. ToArray
            // copies the whole stream whatever its position, and Flush has no effect on a
            // MemoryStream.
            MemoryStream ms = new MemoryStream();
            var enc = new BmpBitmapEncoder();
            enc.Frames.Add(BitmapFrame.Create(src));
            enc.Save(ms);
            ms.Flush();
            return ms.ToArray();
        }

        /// <summary>
        /// Follows the same steps as the logo button, but writes to Watermark and sets no preview
        /// image.
        /// </summary>
        private void browseButton2_Click(object sender, RoutedEventArgs e)
        {
            // Configure open file dialog box
            var dialog = new Microsoft.Win32.OpenFileDialog
            {
                FileName = "Watermark",
                DefaultExt = ".jpg"
            };

            // Open the file selection box
            var result = dialog.ShowDialog();

            //If the user has selected a file, 
            if (result == true)
            {
                //If the file is larger than 100KB tell the user to use a smaller image
                FileInfo fi = new FileInfo(dialog.FileName);
                if (fi.Length > 100000)
                {
                    DialogParameters dp = new DialogParameters();
                    String s = "ERROR: Cannot select an image file that is larger than 100,000 bytes (100KB). Please use an image manipulation software to make the logo smaller.";
                    dp.Content = new TextBlock { Text = s, TextWrapping = TextWrapping.Wrap, Width = 250 };
                    dp.Owner = App.myGlobals.BRIROTORMainWindow;
                    dp.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                    RadWindow.Alert(dp);
                    return;
                }

                //Store the file's path in a string and turn it into a usable BitmapImage object to store in the db.
                string path = dialog.FileName;
                try
                {
                    ImageSource img = new BitmapImage(new Uri(path));
                    BitmapImage bImg = img as BitmapImage;
                    App.myGlobals.currentCompanyConfig.Watermark = ConvertImageToByteArray(bImg);
                }
                catch (Exception)
                {
                    RadWindow.Alert(new DialogParameters { Content = "Error opening logo file: " + path, Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                }
            }
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// The watermark is cleared only on the in-memory configuration; the stored record changes
        /// when Save runs.
        /// </summary>
        private void removeButton2_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.currentCompanyConfig.Watermark = null;
            RadWindow.Alert(new DialogParameters { Content = "Watermark Removed.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
        }
    }
}
