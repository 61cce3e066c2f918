/*
 * Edit page for one remark. The constructor stores the given RemarkKeyword in the shared
 * App.myGlobals.currentRemark and binds ServicePointGrid to it. The Save and Delete handlers send
 * that same shared object to the WCF service. After a successful save or delete, the page reloads
 * the company's remarks into App.myGlobals.remarksShortcutList and sends the main frame to
 * RemarksList.xaml. Delete takes two steps: the button only opens a confirmation dialog, and that
 * dialog's Closed callback does the work. Network failures are caught and shown as alert dialogs
 * rather than being rethrown.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.ServiceModel;
using POCO_Entities;
using Telerik.Windows.Controls;

using Telerik.Windows.Controls.GridView;

using Telerik.Windows.Documents.FormatProviders.Pdf;
using System.Drawing.Printing;
using System.Printing;
using System.Windows.Forms;
using O2S.Components.PDFRender4NET;

namespace BRIROTOR
{
    public partial class Remarks : Page
    {
        public Remarks(RemarkKeyword remarkKeyword)
        {
            // Every handler below reads the remark from this global, not from a field of the page,
            // so it must be set before any of them can run.
            App.myGlobals.currentRemark = remarkKeyword;

            InitializeComponent();

            // An InspectionCompanyId of zero marks a remark not yet tied to a company, and such a
            // remark is given the current company's object.
            if (App.myGlobals.currentRemark.InspectionCompanyId == 0)
            {
                App.myGlobals.currentRemark.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
            }

            ServicePointGrid.DataContext = App.myGlobals.currentRemark;
        }

        private void Button_Delete(object sender, RoutedEventArgs e)
        {
            // This only asks the user; the deletion itself happens in OnConfirmDelete once the
            // dialog closes.
            RadWindow.Confirm(new DialogParameters
            {
                Header = "Confirm Delete",
                Owner = App.myGlobals.BRIROTORMainWindow,
                DialogStartupLocation = WindowStartupLocation.CenterOwner,
                Closed = OnConfirmDelete,
                Content = "Are you sure you want to permanently delete this remark?",
                IconContent = "",
                OkButtonContent = "Yes",
                CancelButtonContent = "No"
            });
        }

        private void OnConfirmDelete(object sender, WindowClosedEventArgs e)
        {
            // DialogResult is a nullable bool. Only an explicit Yes (true) goes on; No (false) or
            // closing the dialog any other way (null) does nothing.
            if (e.DialogResult != null)
                if ((bool)e.DialogResult)
                {
                    try
                    {
                        // Removing the phantom reference to initial InspectionCompany object
                        App.myGlobals.currentRemark.InspectionCompany = null;
                        
                        // Notice that we are referencing a POCO 'Shortcuts'.
                        App.myGlobals.currentRemark.Shortcuts = null;

                        // Siphon our function into a try catch.
                        try
                        {
                            // Make the delete call.
                            App.WCFClient.deleteRemark(App.myGlobals.currentRemark,
                                                   App.myGlobals.session.ActiveSessionId);
                        }
                        catch (Exception)
                        {
                            // This inner catch reports the failed delete but does not leave the
                            // method, so the list refresh and navigation below still run; if the
                            // refresh fails too, the outer catch shows a second alert.
                            RadWindow.Alert(new DialogParameters
                            {
                                Content = "Network connection was lost -- Remark not deleted.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                        }

                        // Refresh our Remarks in memory.
                        App.myGlobals.remarksShortcutList = App.WCFClient.getRemarksByInspectionCompanyId(
                            App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                            App.myGlobals.session.ActiveSessionId);

                        // Return back to the remarks list after carrying out the action.
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/RemarksList.xaml", System.UriKind.Relative);
                    }
                    catch
                    {
                        // Reached when the refresh or the navigation throws, and the user then
                        // stays on this page.
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "Internet connection lost - Could not delete Remark.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                    }
                }
        }

        private void Button_Save(object sender, RoutedEventArgs e)
        {
            // No field check is made before saving. The same alert covers a failure in saving,
            // refreshing or navigating, and any failure skips the remaining steps so the page
            // stays open.
            try
            {
                    // trying to prevent a possible stack trace
                    App.myGlobals.currentRemark.InspectionCompany = null;

                    // Sends the shared remark with the session id. InspectionCompany was cleared
                    // just above, so a new remark that got the company in the constructor goes out
                    // without it.
                    App.WCFClient.saveRemark(App.myGlobals.currentRemark,
                                             App.myGlobals.session.ActiveSessionId);

                    // refresh our Remarks in memory
                    App.myGlobals.remarksShortcutList = App.WCFClient.getRemarksByInspectionCompanyId(
                        App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                        App.myGlobals.session.ActiveSessionId);

                    // return back to the remarks list after carrying out the action
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/RemarksList.xaml", System.UriKind.Relative);
            }
            catch
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Internet connection lost - Could not save Remark.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
        }

        private void Button_Clear(object sender, RoutedEventArgs e)
        {
            // Returns to the list without calling the service, so nothing is saved.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/RemarksList.xaml", System.UriKind.Relative);
            return;
        }

        private void Button_Close(object sender, RoutedEventArgs e)
        {
            // Leaves for the home page, also without saving.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/Home.xaml", System.UriKind.Relative);
        }
    }
}
