/*
 * Sets up the start page: it sends the main window's frame to the configuration page when the
 * config file or its certificate printer setting is missing, then shows the company logo, adds the
 * company name and version to the window title, and loads news items from the service. Shared
 * state lives in App.myGlobals, where isTitleBarSet stops the title suffix from being appended
 * twice. Selecting a news item renders its body in the embedded browser.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.IO;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Diagnostics;
using System.Windows.Media.Imaging;
using POCO_Entities;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Home.xaml
    /// </summary>
    public partial class Home : Page
    {
        private bool flag1;
        private bool flag2;
        private bool flag3;

        public Home()
        {
            InitializeComponent();

            //set the booleans to false
            flag1 = false;
            flag2 = false;
            flag3 = false;

            // Changing the frame's Source does not end the constructor, so the logo and news
            // loading below still run.
            if (!File.Exists(App.myGlobals.configFile))
            {
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/ConfigFile.xaml", UriKind.Relative);
            }
            else
            {
                App.myGlobals.configSource = new Nini.Config.IniConfigSource(App.myGlobals.configFile);
                Nini.Config.IConfig CertificateSection = App.myGlobals.configSource.Configs["CertificatePrinting"];
                // A missing section and a blank Printer value both count as an incomplete
                // configuration.
                if (CertificateSection == null || string.IsNullOrWhiteSpace(CertificateSection.Get("Printer")))
                {
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/ConfigFile.xaml", UriKind.Relative);
                }
            }
            if (App.myGlobals.currentCompanyConfig != null)
            {
                if (!App.myGlobals.isTitleBarSet)
                {
                    try
                    {
                        Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                        App.myGlobals.BRIROTORMainWindow.Title = App.myGlobals.BRIROTORMainWindow.Title + " - " + App.myGlobals.currentCompanyConfig.Name + " [Version " + version + "]";

                    }
                    catch
                    {
                        Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                        App.myGlobals.BRIROTORMainWindow.Title = App.myGlobals.BRIROTORMainWindow.Title + " - " + App.myGlobals.currentCompanyConfig.Name + " Debug Version" + version;
                    }
                    App.myGlobals.isTitleBarSet = true;
                }
                // Logo holds encoded image bytes; if decoding fails, the failure is logged and the
                // image stays empty.
                if (App.myGlobals.currentCompanyConfig.Logo != null)
                {
                    try
                    {
                        var bitmapImage = new BitmapImage();
                        bitmapImage.BeginInit();
                        bitmapImage.StreamSource = new MemoryStream(App.myGlobals.currentCompanyConfig.Logo);
                        bitmapImage.EndInit();

                        InspCompanyLogo.Source = bitmapImage;
                    }
                    catch (Exception ex)
                    {
                        App.myGlobals.logger.LogDebug("Unable to decode bitmap logo", ex);
                    }
                }
                else
                {
                    // The same default image is used when there is no company config at all.
                    var OutlookImage = new BitmapImage(new Uri("../images/bg_outlook_menu.png", UriKind.Relative));
                    InspCompanyLogo.Source = OutlookImage;
                }
            }
            else
            {
                var OutlookImage = new BitmapImage(new Uri("../images/bg_outlook_menu.png", UriKind.Relative));
                InspCompanyLogo.Source = OutlookImage;
            }
            try
            {
                // Any failure here, whether from the service or the session, is logged and leaves
                // the news list unbound.
                List<News> newsList = App.WCFClient.GetAllNewsItems(App.myGlobals.session.ActiveSessionId);
                // Sorts newest first; items with the same date are ordered by title.
                this.newsList.ItemsSource = newsList.OrderByDescending(x => x.Date).ThenBy(x => x.Title);
            }
            catch (Exception e)
            {
                App.myGlobals.logger.LogCritical(e.ToString());
            }
        }

        public void Feed_Click(object sender, RoutedEventArgs e)
        {

            // Selection can be empty, for example after it is cleared.
            if (((ListBox)sender).SelectedItems.Count == 0)
                return;
            object selecteditem = ((ListBox)sender).SelectedItems[0];

            News selectedNews = (News)selecteditem;

            // Body is rendered as an HTML string.
            newsBrowser.NavigateToString(selectedNews.Body);
        }

        private void Grid_KeyDown(object sender, KeyEventArgs e)
        {
        }
    }
}
