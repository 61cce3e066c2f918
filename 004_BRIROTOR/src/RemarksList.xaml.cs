/*
 * Lists the current company's remarks in a paged grid. A double-clicked row opens the Remarks edit
 * page, and the add button opens that page with a new empty remark. The list is fetched from the
 * WCF service once, in the constructor. A page-size combo box and a loaded handler adjust the
 * grid.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using POCO_Entities;
using System.Windows.Input;

using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Controls;

namespace BRIROTOR
{
    public partial class RemarksList : Page
    {
        public string filename;

        public RemarksList()
        {
            InitializeComponent();

            // A failed call leaves the grid without items and shows an alert, but the page still
            // loads.
            try
            {
                // Grab the Remarks.
                List<RemarkKeyword> remarks = App.WCFClient.getRemarksByInspectionCompanyId(
                    App.myGlobals.currentCompanyConfig.InspectionCompanyId,
                    App.myGlobals.session.ActiveSessionId);
                // Push Remarks to UI.
                custRadGridView.ItemsSource = remarks;
            }
            catch
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Internet connection lost - Could not list Remarks.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
        }

        private void ServicePointList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            App.myGlobals.logger.LogDebug("ServicePointSearch.xaml.cs: ServicePointList_MouseDoubleClick()");
            if (e.OriginalSource is UIElement)
            {
                // ParentOfType walks up from the clicked element to its enclosing grid row, so a
                // double-click outside any data row finds none and does nothing.
                GridViewRow row = (e.OriginalSource as UIElement).ParentOfType<GridViewRow>();
                if (row != null)
                {
                    if (row.Item == null)
                    {
                        App.myGlobals.logger.LogDebug("ServicePointSearch.xaml.cs: ServicePointList_MouseDoubleClick(): row.Item is null");
                        return;
                    }
                    else
                    {
                        // The global is set here and then set again by the Remarks constructor
                        // with the same object.
                        App.myGlobals.currentRemark = row.Item as RemarkKeyword;
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Remarks(App.myGlobals.currentRemark));
                    }
                }
            }
        }

        private void AddServicePointButton_Click(object sender, RoutedEventArgs e)
        {
            // Passed in as a new record; Remarks attaches the current company when its
            // InspectionCompanyId is zero.
            RemarkKeyword remarkkeyword = new RemarkKeyword();
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Remarks(remarkkeyword));
        }

        private void RadComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (RadComboBox1.SelectedValue != null)
            {
                // The selected item's content text is the page size: content "25" gives PageSize
                // 25. Text that is not a whole number makes Convert.ToInt32 throw, and this
                // handler has no catch.
                int size = Convert.ToInt32(((Telerik.Windows.Controls.RadComboBoxItem)RadComboBox1.SelectedValue).Content.ToString());
                radDataPager1.PageSize = size;
                custRadGridView.Rebind();
                e.Handled = true;
            }
        }

        private void GridHeightHack(object sender, System.Windows.RoutedEventArgs e)
        {
            // Min and max are set to the same value to fix the grid height; for example, a
            // contentHeight of 700 gives 599.
            custRadGridView.MaxHeight = App.myGlobals.contentHeight - 101;
            custRadGridView.MinHeight = App.myGlobals.contentHeight - 101;
        }
    }
}
