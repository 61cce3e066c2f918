/*
 * Lists inspections whose ids fall in a range the user enters and voids the selected ones through
 * the WCF client. ListBtn_Click fetches inspections for the current company and session, sorted by
 * certificate number. VoidBtn_Click sends the selected ids in one batch call. On success it shows
 * an alert whose Closed handler reruns the listing with the same range, so the grid refreshes.
 * Button_Close navigates back to the Home page.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Media.Animation;

using System.Linq;
using System.Collections.Generic;

using Telerik.Windows.Controls;
using Telerik.Windows.Data;

using POCO_Entities;

namespace BRIROTOR.ContentPages
{
    public partial class VoidCertificates : Page
    {
        List<PaymentHistoryData> ps = new List<PaymentHistoryData>();
        private decimal totalAmount;

        public VoidCertificates()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Fixes the grid to a single height by setting both MinHeight and MaxHeight to the global
        /// content height minus 97.
        /// </summary>
        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            certGrid.MaxHeight = App.myGlobals.contentHeight - 97;
            certGrid.MinHeight = App.myGlobals.contentHeight - 97;
        }

        private void ListBtn_Click(object sender, RoutedEventArgs e)
        {
            long stIntNum = 0;
            long enIntNum = 0;
            // voidClosed passes the string "CLOSED" as sender. That lets a refresh after voiding
            // skip the "No Certificates found" alert, which only a real click shows.
            string callerSender = sender.ToString();

            // Both boxes must parse as long numbers, or no query runs. For example, "100" and
            // "abc" skip the call and only rebind the current items.
            if (long.TryParse(StartNumber.Text, out stIntNum) && long.TryParse(EndNumber.Text, out enIntNum))
            {
                try
                {
                    List<Inspection> inspections = App.WCFClient.getInspectionsByIdRange(App.myGlobals.currentCompanyConfig.InspectionCompanyId, stIntNum, enIntNum, App.myGlobals.session.ActiveSessionId);

                    if (inspections != null)
                    {
                        // An empty result clears the grid. A null result leaves the previous items
                        // in place.
                        if (inspections.Count > 0)
                        {
                            certGrid.ItemsSource = inspections.OrderBy(x => x.CertificateNumber);
                        }
                        else
                        {
                            certGrid.ItemsSource = null;
                            if (callerSender != "CLOSED")
                            {
                                RadWindow.Alert(new DialogParameters()
                                {
                                    Content = "No Certificates found.",
                                    Owner = App.myGlobals.BRIROTORMainWindow,
                                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                                });
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    // Any exception from the call is reported as a lost connection, and the grid
                    // keeps its previous items.
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Network connection was lost \r\n Could not get list of Certificates.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                }
            }

            // The rebind runs whether or not a query ran.
            certGrid.Rebind();

        }

        private void voidClosed(object sender, WindowClosedEventArgs e)
        {
            // Reruns the listing with the current StartNumber and EndNumber text, passing null
            // event args.
            ListBtn_Click("CLOSED", null);
        }

        private void VoidBtn_Click(object sender, RoutedEventArgs e)
        {
            List<int> voidCertList = new List<int>();

            foreach (Inspection i in certGrid.SelectedItems)
            {
                // Each selected grid item is cast to Inspection, and only its InspectionId is
                // sent.
                voidCertList.Add(i.InspectionId);
            }

            // When nothing is selected, no call is made and no alert appears.
            if (voidCertList.Count > 0)
            {
                try
                {
                    //Call Void Cetificate
                    App.WCFClient.voidCertificateBatchById(voidCertList, App.myGlobals.session.ActiveSessionId);

                    // The Closed callback refreshes the list once the user dismisses this alert.
                    // The failure alert has no callback, so the grid is not refreshed after an
                    // error.
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Successfully Voided " + voidCertList.Count.ToString() + " Certificates.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        Closed = voidClosed,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                }
                catch (Exception)
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Network connection was lost -- Certificate not voided.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                }

            }

        }

        private void Button_Close(object sender, RoutedEventArgs e)
        {
            // Leaves this page by pointing the main window's content frame at Home.xaml.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }
    }
}
