/*
 * Edit page for one service point. The constructor stores the given point in
 * App.myGlobals.currentServicePoint and binds ServicePointGrid to the App.myGlobals object itself,
 * not to the point. Save and Delete send that global point to the WCF service. A save must first
 * pass isValid, which requires a non-empty city and state and gives any empty one a red border.
 * After a save, the company's points are reloaded into App.myGlobals.servicePointList; after a
 * delete, the point is removed from that list. Both then return the main frame to
 * ServicePointList.xaml.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using POCO_Entities;

using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Controls;
using System.Windows.Media;

namespace BRIROTOR
{
    public partial class ServicePoints : Page
    {

        public ServicePoints(ServicePoint servicePoint)
        {
            App.myGlobals.currentServicePoint = servicePoint;
            
            InitializeComponent();
            
            // these are new SP records
            if (App.myGlobals.currentServicePoint.ServicePointId == 0 || App.myGlobals.currentServicePoint.InspectionCompanyId == 0)
            {
                // Either id being zero counts as a new record: such a point is given the current
                // company, and its city and state stay editable.
                App.myGlobals.currentServicePoint.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
            }
            else
            {
                //this is an existing SP record. Only Inspection Officer is allowed to change SP Customer City and State
                city.IsEnabled = false;
                state.IsEnabled = false;
            }

            ServicePointGrid.DataContext = App.myGlobals; 
        }

       protected bool isValid()
        {
            string redSPColor = "#FF0000";
            string regularColor = "#FF83A5D2";
            bool result = true;
            // Both borders are reset first, so a field fixed since the last failed check loses its
            // red highlight.
            city.BorderBrush = (Brush)new BrushConverter().ConvertFrom(regularColor);
            state.BorderBrush = (Brush)new BrushConverter().ConvertFrom(regularColor);
             // Each field is checked on its own, so both can be marked at once. For example, an
             // empty city with state "TX" returns false and only the city turns red. Fields
             // disabled for existing points are still checked.
             if (String.IsNullOrEmpty(city.Text))
             {
                 result = false;
                 city.BorderBrush = (Brush)new BrushConverter().ConvertFrom(redSPColor);
             }
             if (String.IsNullOrEmpty(state.Text))
             {
                 result = false;
                 state.BorderBrush = (Brush)new BrushConverter().ConvertFrom(redSPColor);
             }
             return result;
        }

        private void Button_Save(object sender, RoutedEventArgs e)
        {
            try
            {
                // An invalid form stops here with no alert; the red borders are the only feedback.
                if (isValid())
                {
                    // trying to prevent a possible stack trace
                    App.myGlobals.currentServicePoint.InspectionCompany = null;

                    // InspectionCompany was cleared just before, so the company object is not
                    // passed with the point.
                    App.WCFClient.saveServicePoint(App.myGlobals.currentServicePoint,
                                                   App.myGlobals.session.ActiveSessionId);

                    // refresh our ServicePoints in memory
                    App.myGlobals.servicePointList = App.WCFClient.getAllServicePointsbyCompany(
                        App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                        App.myGlobals.session.ActiveSessionId);

                    // return back to the service point list after carrying out the action
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/ServicePointList.xaml", System.UriKind.Relative);
                }
            }
            catch
            {
                // Shown whichever of the save, the reload or the navigation throws. The later
                // steps are skipped and the page stays open.
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Internet connection lost - Could not save Service Point.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
        }

        private void Button_Clear(object sender, RoutedEventArgs e)
        {
            // Only detaches the form from its data. App.myGlobals.currentServicePoint itself is
            // not changed and no service call is made.
            ServicePointGrid.DataContext = null;
            return;
        }

        private void Button_Delete(object sender, RoutedEventArgs e)
        {
            // This only asks the user; OnConfirmDelete does the deletion.
            RadWindow.Confirm(new DialogParameters
            {
                Header = "Confirm Delete",
                Owner = App.myGlobals.BRIROTORMainWindow,
                DialogStartupLocation = WindowStartupLocation.CenterOwner,
                Closed = OnConfirmDelete,
                Content = "Are you sure you want to permanently delete this Service point?",
                IconContent = "",
                OkButtonContent = "Yes",
                CancelButtonContent = "No"
            });
        }

        private void OnConfirmDelete(object sender, WindowClosedEventArgs e)
        {
            // Only a true DialogResult (Yes) proceeds; false or null leaves the point untouched.
            if (e.DialogResult != null)
                if ((bool)e.DialogResult)
                {
                    // trying to prevent a possible stack trace
                    App.myGlobals.currentServicePoint.InspectionCompany = null;
                    // The Inspections and Invoices collections are cleared as well, so they are
                    // not sent with the point to deleteServicePoint.
                    App.myGlobals.currentServicePoint.Inspections = null;
                    App.myGlobals.currentServicePoint.Invoices = null;
                    try
                    {
                        App.WCFClient.deleteServicePoint(App.myGlobals.currentServicePoint,
                                                         App.myGlobals.session.ActiveSessionId);

                        // The local list is changed only after the service call returns, so a
                        // failed delete leaves the list and the current-point reference as they
                        // were.
                        App.myGlobals.servicePointList.Remove(App.myGlobals.currentServicePoint);
                        App.myGlobals.currentServicePoint = null;
                    }
                    catch
                    {
                        // After this alert the method still falls through to the navigation below,
                        // so the user lands on the list in either outcome.
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "Network connection was lost -- Service Point not deleted.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                    }
                    // return back to the service point list after carrying out the action
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/ServicePointList.xaml", System.UriKind.Relative);
                }
        }

        private void Button_Close(object sender, RoutedEventArgs e)
        {
            // Leaves for the home page without saving.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/Home.xaml", System.UriKind.Relative);
        }

        private void BackBtn_Click(object sender, RoutedEventArgs e)
        {
            // Goes back to the list without saving; the list page shows results only after the
            // user searches again.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/ServicePointList.xaml", System.UriKind.Relative);
        }
    }
}
