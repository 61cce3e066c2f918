/*
 * Searches inspections for the current inspection company by identification, pan ticket and
 * certificate number, shows them in a grid, and lets the user change the consignee (commission
 * company) on a proofed and printed certificate. The search asks the service for a result count,
 * then fetches rows in pages of 100, links each row to objects from the global lookup lists and
 * binds the grid. Double-clicking a row stores it in the global current inspection. That row
 * either opens the change panel or navigates to a certificate or print page. The change button
 * asks for confirmation, and the dialog's Closed callback sends the consignee selected in the
 * picker for that stored inspection. Typing in the picker filters the global consignee list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using POCO_Entities;
using Telerik.Windows;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Controls.Data;

namespace BRIROTOR.ContentPages {
    public partial class ChangeComissionCompany : Page {

        /// <summary>
        /// Progress window for the running search, created per click and closed on both the success
        /// and the failure path.
        /// </summary>
        radProgress progress;
        /// <summary>
        /// Last filter text applied to the consignee picker; starting empty means the first text of
        /// two or more characters always filters.
        /// </summary>
        string previousSearchText = "";

        public ChangeComissionCompany() {

            InitializeComponent();
            // The picker starts with the full global consignee list; the key-up handler later
            // replaces ItemsSource with a filtered sequence.
            consigneeList.ItemsSource = App.myGlobals.consigneeList;
        }


        private void SearchBtn_Click(object sender, RoutedEventArgs e) {


            // start the progress indicator
            progress = new radProgress("Searching...", "Waiting For Response");
            // Owner is set before Show so CenterOwner can place the window over the main window.
            progress.Owner = App.myGlobals.BRIROTORMainWindow;
            progress.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            progress.Show();
            progress.Activate();
            App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Wait;


            // Any exception from the count, the fetches or the lookup joins lands in the catch
            // below, which reports a lost connection whatever the cause.
            try {

            // These filters are sent as null, so only the three text boxes narrow the search.
            ServicePoint servicePoint = null;
            CustomerConfig customerConfig = null;
            CertificateTypeServiceType certificateTypeServiceType = null;
            Nullable<bool> boolProofed = null;
            Nullable<bool> boolPrinted = null;
            Nullable<DateTime> proofDate = null;
            Nullable<DateTime> printDate = null;
            int inspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId;

            // first get the total count of the search results
            long totalCount = App.WCFClient.SearchInspectionsCount(
                inspectionCompanyId,
                IdentificationTxt.Text,
                PanTicketNumTxt.Text,
                CertNumTxt.Text,
                servicePoint,
                customerConfig,
                certificateTypeServiceType,
                boolProofed,
                boolPrinted,
                proofDate,
                printDate,
                App.myGlobals.session.ActiveSessionId);

            // then retrieve them in chunks of 100
            List<Inspection> inspectionList = new List<Inspection>();
            // Page size. Example: a count of 80 takes the single-call branch, requesting 80 rows
            // from offset 0.
            int maxCount = 100;
            if (totalCount <= maxCount) {
                // The offset is the list count, which is 0 here, and the row count requested is
                // the whole total.
                inspectionList.AddRange(App.WCFClient.SearchInspections(
                    inspectionCompanyId,
                    IdentificationTxt.Text,
                    PanTicketNumTxt.Text,
                    CertNumTxt.Text,
                    servicePoint,
                    customerConfig,
                    certificateTypeServiceType,
                    boolProofed,
                    boolPrinted,
                    proofDate,
                    printDate,
                    inspectionList.Count(),
                    (int)totalCount,
                    App.myGlobals.session.ActiveSessionId
                    ));
            }
            else {
                // List size before each fetch; the loop condition compares against it so a fetch
                // that adds no rows ends the loop instead of repeating forever.
                int fetchedBefore;
                do {
                    fetchedBefore = inspectionList.Count();
                    // When fewer than 100 remain, only the remainder is requested. Example: 250
                    // total gives fetches of 100, 100, then 50 starting at offset 200. The loop
                    // stops once the list count reaches totalCount, or when a fetch returns no
                    // rows.
                    if ((totalCount - inspectionList.Count()) < maxCount) {
                        inspectionList.AddRange(App.WCFClient.SearchInspections(
                            inspectionCompanyId,
                            IdentificationTxt.Text,
                            PanTicketNumTxt.Text,
                            CertNumTxt.Text,
                            servicePoint,
                            customerConfig,
                            certificateTypeServiceType,
                            boolProofed,
                            boolPrinted,
                            proofDate,
                            printDate,
                            inspectionList.Count(),
                            (int)(totalCount - inspectionList.Count()),
                            App.myGlobals.session.ActiveSessionId
                            ));
                    }
                    else {
                        // Full page of 100 starting at the current list count, which doubles as
                        // the offset into the result set.
                        inspectionList.AddRange(App.WCFClient.SearchInspections(
                            inspectionCompanyId,
                            IdentificationTxt.Text,
                            PanTicketNumTxt.Text,
                            CertNumTxt.Text,
                            servicePoint,
                            customerConfig,
                            certificateTypeServiceType,
                            boolProofed,
                            boolPrinted,
                            proofDate,
                            printDate,
                            inspectionList.Count(),
                            maxCount,
                            App.myGlobals.session.ActiveSessionId
                            ));
                    }
                } while (inspectionList.Count() < totalCount && inspectionList.Count() > fetchedBefore);
            }
            // Links each row to lookup objects by id; FirstOrDefault leaves a property null when
            // no global entry matches. Each lookup scans its whole list, so cost grows with rows
            // times list length.
            foreach (Inspection i in inspectionList) {
                i.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == i.CertificateTypeServiceTypeId).FirstOrDefault();
                i.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == i.ServicePointId).FirstOrDefault();
                i.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == i.ACCAbbreviationId).FirstOrDefault();
                i.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault(); ;
                // Only want to call this check if you didnt find it first - performance hit
                if (i.CustomerConfig == null) {
                    // one last attempt, search inactives, it could be a ticket from a previous location
                    i.CustomerConfig = App.myGlobals.custconfigListALL.Where(x => x.CustomerConfigId == i.CustomerConfigId).FirstOrDefault(); ;
                    
                }
            }

            // Cursor and progress window are restored before the grid is bound.
            App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Arrow;
            progress.Close();

            // Only show one at a time
            consigneeListLabel.Content = "";
            // Hides a change panel left open from an earlier row so it does not sit beside a fresh
            // result set.
            changePanel.Visibility = Visibility.Hidden;
            // Show the results
            CertGrid.Visibility = Visibility.Visible;
            CertGridLabel.Visibility = Visibility.Visible;
            // The grid is bound to the joined list, so double-clicked rows are these Inspection
            // objects.
            CertGrid.ItemsSource = inspectionList;
            }
            catch {
                // progress is assigned before the try, so it exists here even when the first
                // service call fails.
                progress.Close();
                App.myGlobals.BRIROTORMainWindow.Cursor = Cursors.Arrow;
                RadWindow.Alert(new DialogParameters() { Content = "Internet connection lost - Could not get list of inspections.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
            }

        }

        /// <summary>
        /// Walks from the clicked element up to its GridViewRow; a click whose source has no row
        /// ancestor, or a row without an item, does nothing.
        /// </summary>
        private void radGridView_MouseDoubleClick(object sender, MouseButtonEventArgs e) {
            var element = e.OriginalSource as UIElement;
            if (element != null) {
                var row = element.ParentOfType<GridViewRow>();
                if (row != null && row.Item != null) {
                    // Stored globally because OnConfirmClosed and the certificate pages read the
                    // current inspection from here.
                    App.myGlobals.currentInspection = (Inspection)row.Item;
                    // The change panel is shown again only for a proofed and printed certificate.
                    changePanel.Visibility = Visibility.Hidden;
                    // Three outcomes: proofed and printed opens the change panel, proofed only
                    // goes to printing, anything else opens the certificate view.
                    if (App.myGlobals.currentInspection.BoolProofed.Value && App.myGlobals.currentInspection.BoolPrinted.Value) {

                        // Preselects the certificate's existing consignee so the picker shows the
                        // current commission company.
                        consigneeList.SelectedValue = App.myGlobals.currentInspection.Consignee;
                        consigneeListLabel.Content = "For Certificate " + App.myGlobals.currentInspection.CertificateNumber + " with Pan Ticket " + App.myGlobals.currentInspection.PanTicketNumber + ", Select a Commission Company";
                        changePanel.Visibility = Visibility.Visible;
                        // Shrinks the grid to leave room for the change panel. Example: a content
                        // height of 700 gives a maximum of 639.
                        CertGrid.MaxHeight = App.myGlobals.contentHeight - 61;

                    }
                    else if (App.myGlobals.currentInspection.BoolProofed.Value) {
                        // A proofed but unprinted ticket is sent to the print page after the
                        // alert.
                        RadWindow.Alert(new DialogParameters() { Content = "This ticket has not been printed yet.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        // The certificate page gets the matching inspection from the global
                        // inspection list, not the search result. A missing match falls back to
                        // the search result.
                        Inspection i = App.myGlobals.inspectionList.Where(x => x.InspectionId == App.myGlobals.currentInspection.InspectionId).FirstOrDefault() ?? App.myGlobals.currentInspection;
                        // fixes bug for "the other" weight UD
                        if (App.myGlobals.currentInspection.CustomerConfigLocation == null) {
                            // Copies the location only when the search result lacks one; if i fell
                            // back to the search result, this assigns the same null back.
                            App.myGlobals.currentInspection.CustomerConfigLocation = i.CustomerConfigLocation;
                        }
                        // The page receives the global-list copy i, not the row object from the
                        // grid.
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new PrintCertificates(i, App.myGlobals.BRIROTORMainWindow));


                    }
                    else {
                        // Not proofed: after the alert the certificate is opened in "view" mode.
                        RadWindow.Alert(new DialogParameters() { Content = "This ticket has not been printed yet.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                        Inspection i = App.myGlobals.inspectionList.Where(x => x.InspectionId == App.myGlobals.currentInspection.InspectionId).FirstOrDefault() ?? App.myGlobals.currentInspection;
                        // fixes bug for "the other" weight UD
                        if (App.myGlobals.currentInspection.CustomerConfigLocation == null) {
                            App.myGlobals.currentInspection.CustomerConfigLocation = i.CustomerConfigLocation;
                        }
                        // These five exact, case-sensitive certificate names open the weight
                        // certificate page; every other name opens the general certificate page.
                        if (App.myGlobals.currentInspection.CertificateTypeServiceType.SelectedCertificate == "Stowage Exam (Official)" ||
                            App.myGlobals.currentInspection.CertificateTypeServiceType.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)" ||
                            App.myGlobals.currentInspection.CertificateTypeServiceType.SelectedCertificate == "Class X Weights (Official)" ||
                            App.myGlobals.currentInspection.CertificateTypeServiceType.SelectedCertificate == "Class Y Weights (Official)" ||
                            App.myGlobals.currentInspection.CertificateTypeServiceType.SelectedCertificate == "Commodity Weights (AMA Official)"
                            ) {
                            App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new WeightCertificate(i, "view", App.myGlobals.BRIROTORMainWindow, null,false, null, false));
                        }
                        else {
                            App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Certificate(i, "view", App.myGlobals.BRIROTORMainWindow));
                        }
                    }


                }
            }
        }

        /// <summary>
        /// Only shows the Yes/No dialog; the change itself runs in OnConfirmClosed when the dialog
        /// closes.
        /// </summary>
        private void ChangeBtn_Click(object sender, RoutedEventArgs e) {           
            RadWindow.Confirm(
                new DialogParameters { 
                    Header = "Confirm Close", 
                    Owner = App.myGlobals.BRIROTORMainWindow, 
                    DialogStartupLocation = WindowStartupLocation.CenterOwner, 
                    Closed = OnConfirmClosed, 
                    Content = "Are you sure you want to change the commision company (consignee)" + Environment.NewLine + " on this certificate?", 
                    IconContent = "", 
                    OkButtonContent = "Yes", 
                    CancelButtonContent = "No"
                }
                    );
        }

        /// <summary>
        /// DialogResult is null when the dialog closes without a button and false for No; both
        /// leave the certificate unchanged.
        /// </summary>
        private void OnConfirmClosed(object sender, WindowClosedEventArgs e) {
            try {
                if (e.DialogResult != null) {

                    if ((bool)e.DialogResult) {
                        // With nothing selected the unboxing cast throws, and the catch logs it
                        // and shows the failure alert.
                        int consigneeId = (int)consigneeList.SelectedValue;
                        // save to database
                        App.WCFClient.ChangeCommissionCompany(App.myGlobals.currentInspection.InspectionId, consigneeId, App.myGlobals.session.ActiveSessionId);

                        // Reached only if the service call returned without throwing.
                        RadWindow.Alert(new DialogParameters() { Content = "Successfully changed commission company.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });

                    }
                }
            } catch (Exception ex) {
                // Logs the full exception text, including the stack, before the generic alert.
                App.myGlobals.logger.LogCritical(ex.ToString());
                RadWindow.Alert(new DialogParameters() { Content = "Unable to change commission company.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
            }

        }

        /// <summary>
        /// Filters the picker on key-up. Text must be at least two characters, differ from the last
        /// applied filter and not come from the Up or Down arrows, so arrowing through results does
        /// not refilter. Example: "a" is ignored, and "ab" filters. Matching is case-insensitive on
        /// code or name, so "ab" matches code "XAB1".
        /// </summary>
        private void ConsigneeListKeyUp(object sender, RoutedEventArgs e) {
            var item = e.OriginalSource as Telerik.Windows.Controls.PickerTextBox;
            if (item != null) {
                string searchText = consigneeList.Text;
                if (searchText != null && searchText.Length >= 2 && searchText != previousSearchText && ((KeyEventArgs)e).Key != Key.Down && ((KeyEventArgs)e).Key != Key.Up) {
                    previousSearchText = searchText;
                    try {

                        // Code and name are each null-checked before ToUpper, so entries missing
                        // either field are simply not matched on it.
                        consigneeList.ItemsSource = App.myGlobals.consigneeList
                            .Where(
                                c => ((c.Code != null && c.Code.ToUpper().Contains(searchText.ToUpper())) || (c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper())))
                            ).Select(c => c);
                        // This is so the dropdown will stay open after you type
                        consigneeList.IsDropDownOpen = true;
                        // Caret location while you are typing gets moved to the 1st character for some reason
                        // These two lines below makes it so the caret location stays in place after results are loaded.
                        item.SelectionLength = 0;
                        // Puts the caret after the last typed character; with SelectionLength 0 no
                        // text is selected.
                        item.CaretIndex = searchText.Length;

                    } catch (NullReferenceException ex) {
                        //no matches found, remove all items
                        consigneeList.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                    }
                }
            } else {
                // Key-ups whose source is not the picker's text box show a message box and log a
                // warning instead of filtering.
                MessageBox.Show("Error keyup received but could not find the sender object.");
                App.myGlobals.logger.LogWarning("Certificate.xaml.cs: LocationListKeyUp(): Error: keyup received but could not find the sender object");
            }
        }

        /// <summary>
        /// Limits the grid to the content height minus 90; showing the change panel for a row sets
        /// it to minus 61 instead.
        /// </summary>
        private void GridHeightHack(object sender, RoutedEventArgs e) {
            // This is a hack because the grid wont size itself properly
            // It needs to be set back when one is selected
            CertGrid.MaxHeight = App.myGlobals.contentHeight - 90;

        }
    }

}
