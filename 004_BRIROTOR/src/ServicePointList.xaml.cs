/*
 * Search page for service points. The search button reloads every service point of the current
 * company from the WCF service into App.myGlobals.servicePointList, filters it by the text box and
 * binds the sorted result to a paged grid. Double-clicking a row, or using the add button with a
 * new empty ServicePoint, navigates to the ServicePoints edit page. That page also rewrites the
 * same global list on save or delete. No list is loaded in the constructor.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using POCO_Entities;
using System.Windows.Input;

using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Controls;
using System.Windows.Media;
using System.Printing;
using System.Windows.Forms;
using System.Drawing.Printing;
using System.IO;

namespace BRIROTOR
{
    public partial class ServicePointList : Page
    {
        public string filename;

        #region printing code
        private StreamReader fileToPrint;
        private System.Drawing.Font printFont;
        #endregion

        public ServicePointList()
        {
            InitializeComponent();
            
            // Focus goes to the search box so the user can type a query at once.
            SearchServicePointTextBox.Focus();
        }

        private void ServicePointList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            App.myGlobals.logger.LogDebug("ServicePointSearch.xaml.cs: ServicePointList_MouseDoubleClick()");
            if (e.OriginalSource is UIElement)
            {
                // ParentOfType walks up from the clicked element to its grid row; a double-click
                // outside any data row finds none and is ignored.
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
                        // The object from the global list is handed on as is, so ServicePoints can
                        // later remove it from that list by reference.
                        App.myGlobals.currentServicePoint = row.Item as ServicePoint;
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new ServicePoints(App.myGlobals.currentServicePoint));
                    }
                }
            }
        }

        private void AddServicePointButton_Click(object sender, RoutedEventArgs e)
        {
            // Passed in as a new record; ServicePoints treats it as new when its ServicePointId or
            // InspectionCompanyId is zero.
            ServicePoint servicePoint = new ServicePoint();
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new ServicePoints(servicePoint));
        }

        private void SearchServicePointsButton_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogDebug("ServicePointSearch.xaml.cs: SearchServicePointButton_Click()");

            try 
            {
            // Each click fetches the full list anew, so changes saved from the edit page show up
            // on the next search.
            App.myGlobals.servicePointList = App.WCFClient.getAllServicePointsbyCompany(App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);

            // A point matches when the text appears in Number, or in Name or Address ignoring
            // case, and it is not obsolete. Results are sorted by Name. An empty search box
            // matches every non-obsolete point. A null FullAddress does not match on
            // address.
            custRadGridView.ItemsSource = App.myGlobals.servicePointList.
                        Where(c =>
                            ((c.Number != null ? c.Number.ToString().Contains(SearchServicePointTextBox.Text) : false) ||
                            (c.Name != null ? c.Name.ToUpper().Contains(SearchServicePointTextBox.Text.ToUpper()) : false) ||
                                (c.FullAddress != null && c.FullAddress.Address != null ? c.FullAddress.Address.ToUpper().Contains(SearchServicePointTextBox.Text.ToUpper()) : false)) &&
                            c.BoolObsolete==false).ToList().OrderBy(x => x.Name);
                }
                catch (Exception ex)
                {
                    // Any failure, whether in the call or in the filter, is logged with the
                    // exception and reported. The grid keeps its previous rows because the
                    // assignment above was not reached.
                    App.myGlobals.logger.LogDebug("ERROR: Unable to connect to WCF service.", ex); 
                    
                    RadWindow.Alert(new DialogParameters
                    {
                        Content = "ERROR: Unable to Search Service Points. ",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                    return;
                }

        }

        private void RadComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (RadComboBox1.SelectedValue != null)
            {
                // The selected item's content text is the page size: "50" gives PageSize 50.
                // Non-numeric text makes Convert.ToInt32 throw.
                int size = Convert.ToInt32(((Telerik.Windows.Controls.RadComboBoxItem)RadComboBox1.SelectedValue).Content.ToString());
                radDataPager1.PageSize = size;
                custRadGridView.Rebind();
                e.Handled = true;
            }
        }

        private void GridHeightHack(object sender, System.Windows.RoutedEventArgs e)
        {
            // Both limits get the same value, which fixes the grid height at contentHeight minus
            // 101; for example, 800 gives 699.
            custRadGridView.MaxHeight = App.myGlobals.contentHeight - 101;
            custRadGridView.MinHeight = App.myGlobals.contentHeight - 101;
        }

        private void Button_Close(object sender, RoutedEventArgs e)
        {
            // Goes home; the last search results remain in App.myGlobals.servicePointList.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new System.Uri("/ContentPages/Home.xaml", System.UriKind.Relative);
        }
    }
}
