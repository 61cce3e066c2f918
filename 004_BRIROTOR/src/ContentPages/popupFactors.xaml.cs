/*
 * Runs a picker window in which the user builds a list of analytical factors. There are two modes:
 * one scoped to a commodity, class or subclass, working on CommodityAnalyticalFactor rows, and one
 * unscoped over all active Factor rows, chosen when the dictionary-only constructor sets
 * isUnofficial. Each constructor filters the global lists in App.myGlobals, preselects entries
 * named by the dictionary's values, and fills two grids: the available list and the selected list.
 * Double-click or Enter on an available row toggles it in the selection, double-click on a
 * selected row removes it, and each change rebinds both grids. The last row touched is kept in
 * App.myGlobals so later rebinds and later windows can reselect it, while Clear goes through a
 * confirm dialog that re-enters ClearBtn_Click with isClearYes set.
 */
using GradeCalculation;
using POCO_Entities;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// Interaction logic for popupFactors.xaml
    /// </summary>
    public partial class popupFactors : Window
    {
        /// <summary>
        /// Last CommodityAnalyticalFactor row acted on by a toggle, removal, load or close. It is
        /// overwritten each time and is only a scratch value; factor below plays the same part for
        /// Factor rows in unofficial mode.
        /// </summary>
        public CommodityAnalyticalFactor caf = null;
        public Factor factor = null;
        /// <summary>
        /// Active rows for the chosen commodity, class or subclass. PopulateRadGridview always
        /// binds the available grid to this full list sorted by factor name, so a search result
        /// shown by SearchBtn_Click is replaced by the full list on the next toggle, Clear or
        /// close.
        /// </summary>
        public List<CommodityAnalyticalFactor> cafs = new List<CommodityAnalyticalFactor>();
        /// <summary>
        /// Current selection in the scoped modes. It is a plain List bound directly to
        /// SelectedItemsGrid, so every change has to be followed by PopulateSelectedItemsGrid
        /// before the grid shows it.
        /// </summary>
        public List<CommodityAnalyticalFactor> selectedCAFs = new List<CommodityAnalyticalFactor>();
        /// <summary>
        /// Unscoped counterpart of cafs, but SearchBtn_Click overwrites this field itself with the
        /// filtered result.
        /// </summary>
        public List<Factor> factors = new List<Factor>();
        public List<Factor> selectedFactors = new List<Factor>();
        public Commodity commodity = null;
        public Class class1 = null;
        public Subclass subclass = null;
        /// <summary>
        /// Supplied by the caller. Only its values are read, as factor ids; the keys are never
        /// used. Two keys with the same value preselect the same entry twice, because the
        /// constructors add without checking for an existing entry.
        /// </summary>
        public Dictionary<long, long> factorsUsed = null;
        /// <summary>
        /// Set only by the dictionary-only constructor. Every handler branches on it to choose
        /// between the Factor grids and the CommodityAnalyticalFactor grids.
        /// </summary>
        public bool isUnofficial = false;
        /// <summary>
        /// Three states drive ClearBtn_Click: empty means ask for confirmation, "YES" means clear,
        /// and "NO" means keep. Both non-empty states are reset to empty once acted on.
        /// </summary>
        public string isClearYes = "";

        /// <summary>
        /// Scopes the window to one commodity. InitializeComponent must run before the grids are
        /// filled, because the Populate methods set properties on controls that it creates.
        /// </summary>
        public popupFactors(Commodity c, Dictionary<long, long> d)
        {
            this.commodity = c;
            factorsUsed = d;

            InitializeComponent();

            // Keeps only active rows whose abbreviation record belongs to this commodity; this
            // becomes the available list.
            cafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.CommodityId == commodity.CommodityId && x.IsActive == true).ToList();
            foreach (KeyValuePair<long, long> kvp in factorsUsed)
            {
                try
                {
                    // Takes the first row in scope for the used factor id. If the id has no row
                    // here, res is null, reading DisplayOrder throws, and the catch below skips
                    // that id.
                    var res = cafs.Where(x => x.FactorId == kvp.Value).Distinct().FirstOrDefault();
                    // Only rows without a DisplayOrder are preselected. A used factor whose row
                    // has a DisplayOrder stays out of the selection but is still listed in the
                    // available grid.
                    if (res.DisplayOrder == null)
                    {
                        selectedCAFs.Add(res);
                    }
                }
                catch (Exception ex2)
                {
                    // The exception text is built and discarded, so a failing id is skipped
                    // silently and the loop goes on with the next one.
                    ex2.ToString();
                }
            }
            // The available grid is filled first, then the selected grid from the selectedCAFs
            // built above.
            PopulateRadGridview();
            PopulateSelectedItemsGrid();
        }
        /// <summary>
        /// Same flow as the commodity constructor, scoped by ClassId of the abbreviation record.
        /// </summary>
        public popupFactors(Class c, Dictionary<long, long> d)
        {
            this.class1 = c;
            factorsUsed = d;
            InitializeComponent();
            cafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.ClassId == class1.ClassId && x.IsActive == true).ToList();
            foreach (KeyValuePair<long, long> kvp in factorsUsed)
            {
                try
                {
                    var res = cafs.Where(x => x.FactorId == kvp.Value).Distinct().FirstOrDefault();
                    cafs.Where(x => x.FactorId == kvp.Value).ToList();
                    if (res.DisplayOrder == null)
                    {
                        selectedCAFs.Add(res);
                    }
                }
                catch (Exception ex2)
                {
                    ex2.ToString();
                }
            }
            PopulateRadGridview();
            PopulateSelectedItemsGrid();
        }
        /// <summary>
        /// Same flow again, scoped by SubclassId of the abbreviation record.
        /// </summary>
        public popupFactors(Subclass s, Dictionary<long, long> d)
        {
            this.subclass = s;
            factorsUsed = d;
            InitializeComponent();
            cafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.SubclassId == subclass.SubclassId && x.IsActive == true).ToList();

            foreach (KeyValuePair<long, long> kvp in factorsUsed)
            {
                try
                {
                    var res = cafs.Where(x => x.FactorId == kvp.Value).Distinct().FirstOrDefault();
                    if (res.DisplayOrder == null)
                    {
                        selectedCAFs.Add(res);
                    }
                }
                catch (Exception ex2)
                {
                    ex2.ToString();
                }
            }
            PopulateRadGridview();
            PopulateSelectedItemsGrid();
        }


        /// <summary>
        /// Unscoped mode: hides Grid, shows UnofficialGrid, and works on Factor rows from the
        /// global factor list instead of CommodityAnalyticalFactor rows.
        /// </summary>
        public popupFactors(Dictionary<long, long> d)
        {
            isUnofficial = true;
            factorsUsed = d;
            InitializeComponent();
            Grid.Visibility = Visibility.Collapsed;
            UnofficialGrid.Visibility = Visibility.Visible;
            factors = App.myGlobals.factorList.Where(x => x.IsActive == true).ToList();

            foreach (KeyValuePair<long, long> kvp in factorsUsed)
            {
                try
                {
                    var res = factors.Where(x => x.FactorId == kvp.Value).Distinct().FirstOrDefault();
                    // Every used factor found among the active ones is preselected, with no
                    // DisplayOrder rule. A used id that is not active is skipped.
                    if (res != null && factorsUsed.Values.Contains(kvp.Value))
                    {
                        selectedFactors.Add(res);
                    }
                }
                catch (Exception ex2)
                {
                    ex2.ToString();
                }
            }
            PopulateRadGridviewUnofficial();
            PopulateSelectedItemsGridUnofficial();
        }

        /// <summary>
        /// Rebinds the unscoped available grid, sorted by name. When a last-used factor is stored
        /// globally, it is selected, made current and scrolled into view, so after each toggle the
        /// cursor stays on the row just used.
        /// </summary>
        private void PopulateRadGridviewUnofficial()
        {
            // The handler is detached before it is attached, so repeated refreshes keep a single
            // subscription and one Enter runs the toggle once.
            radGridViewUnofficial.KeyboardCommandProvider = new CustomKeyboardProvider(radGridViewUnofficial);
            radGridViewUnofficial.KeyDown -= new KeyEventHandler(radGridView_KeyDown);
            radGridViewUnofficial.KeyDown += new KeyEventHandler(radGridView_KeyDown);
            radGridViewUnofficial.ItemsSource = factors.OrderBy(x => x.Name);
            if (radGridViewUnofficial.Items.Count != 0 && App.myGlobals.lastIndexRadGridUnofficial != null)
            {
                radGridViewUnofficial.SelectedItem = App.myGlobals.lastIndexRadGridUnofficial;
                radGridViewUnofficial.CurrentItem = radGridViewUnofficial.SelectedItem;
                // CurrentCellInfo pairs the restored row with the current column, so the current
                // cell moves to that row and not only the selection.
                radGridViewUnofficial.CurrentCellInfo = new GridViewCellInfo(radGridViewUnofficial.CurrentItem, radGridViewUnofficial.CurrentColumn);
                radGridViewUnofficial.ScrollIntoView(radGridViewUnofficial.SelectedItem);
            }
        }

        /// <summary>
        /// Scoped counterpart of PopulateRadGridviewUnofficial, with the same single subscription
        /// to KeyDown.
        /// </summary>
        private void PopulateRadGridview()
        {
            radGridView.KeyboardCommandProvider = new CustomKeyboardProvider(radGridView);
            radGridView.KeyDown -= new KeyEventHandler(radGridView_KeyDown);
            radGridView.KeyDown += new KeyEventHandler(radGridView_KeyDown);
            radGridView.ItemsSource = cafs.OrderBy(x => x.Factor.Name);

            // lastIndexRadGrid may be a row stored by an earlier window. Here it is applied by
            // reference, while Window_Loaded matches it by FactorId.
            if (radGridView.Items.Count != 0 && App.myGlobals.lastIndexRadGrid != null)
            {
                radGridView.SelectedItem = App.myGlobals.lastIndexRadGrid;
                radGridView.CurrentItem = radGridView.SelectedItem;
                radGridView.CurrentCellInfo = new GridViewCellInfo(radGridView.CurrentItem, radGridView.CurrentColumn);
                radGridView.ScrollIntoView(radGridView.SelectedItem);
            }
        }
        /// <summary>
        /// Rebind is needed because a List gives the grid no change notification when entries are
        /// added or removed.
        /// </summary>
        private void PopulateSelectedItemsGridUnofficial()
        {
            SelectedItemsGridUnofficial.ItemsSource = selectedFactors;
            SelectedItemsGridUnofficial.Rebind();
        }

        private void PopulateSelectedItemsGrid()
        {
            SelectedItemsGrid.ItemsSource = selectedCAFs;
            SelectedItemsGrid.Rebind();
        }

        /// <summary>
        /// Removes the double-clicked entry from the selection; this grid never adds. The row comes
        /// from the grid's SelectedItem. ContainerFromItem returns null when no row exists for it,
        /// for example when nothing is selected, and then nothing changes.
        /// </summary>
        private void SelectedItemsGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            UIElement clickedElement = e.OriginalSource as UIElement;
            // isUnofficial decides which selected grid and which list are used.
            if (clickedElement != null && isUnofficial)// Row dblclick present
            {
                GridViewRow rowItem = SelectedItemsGridUnofficial.ItemContainerGenerator.ContainerFromItem(SelectedItemsGridUnofficial.SelectedItem) as GridViewRow;
                if (rowItem != null)
                {
                    factor = (Factor)rowItem.Item;
                    if (selectedFactors.Contains(factor))
                    {
                        selectedFactors.Remove(factor);
                    }
                    // The available grid is rebound as well, so it reselects the stored last row.
                    PopulateSelectedItemsGridUnofficial();
                    PopulateRadGridviewUnofficial();
                }
            }
            else if (clickedElement != null)// Row dblclick present
            {
                GridViewRow rowItem = SelectedItemsGrid.ItemContainerGenerator.ContainerFromItem(SelectedItemsGrid.SelectedItem) as GridViewRow;
                if (rowItem != null)
                {
                    caf = (CommodityAnalyticalFactor)rowItem.Item;
                    if (selectedCAFs.Contains(caf))
                    {
                        selectedCAFs.Remove(caf);
                    }
                    PopulateSelectedItemsGrid();
                    PopulateRadGridview();
                }
            }
        }

        /// <summary>
        /// Toggles the selected available row in or out of the selection. The steps match the Enter
        /// branch of radGridView_KeyDown: toggle, focus the search box, store the row globally,
        /// then rebind. Storing the row before the rebinds lets PopulateRadGridviewUnofficial or
        /// PopulateRadGridview reselect and scroll to it.
        /// </summary>
        private void radGridView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            UIElement clickedElement = e.OriginalSource as UIElement;
            if (clickedElement != null && isUnofficial)// Row dblclick present
            {
                GridViewRow rowItem = radGridViewUnofficial.ItemContainerGenerator.ContainerFromItem(radGridViewUnofficial.SelectedItem) as GridViewRow;
                if (rowItem != null)
                {
                    factor = (Factor)rowItem.Item;
                    // Example: a factor not yet selected is added; a second double-click on the
                    // same row finds it in selectedFactors and removes it.
                    if (selectedFactors.Contains(factor))
                    {
                        selectedFactors.Remove(factor);
                    }
                    else
                    {
                        selectedFactors.Add(factor);
                    }
                    // Keyboard focus returns to the search box after every toggle.
                    SearchTxtBox.Focus();
                    // These two assignments line up CurrentItem and SelectedItem before the row
                    // container is looked up again.
                    radGridViewUnofficial.CurrentItem = radGridViewUnofficial.SelectedItem;
                    radGridViewUnofficial.SelectedItem = radGridViewUnofficial.CurrentItem;
                    GridViewRow rowItem2 = radGridViewUnofficial.ItemContainerGenerator.ContainerFromItem(radGridViewUnofficial.SelectedItem) as GridViewRow;
                    if (rowItem2 != null)
                    {
                        factor = (Factor)rowItem2.Item;
                        // Stored globally, so this row is reselected by the rebind below, by
                        // radGridViewUnofficial_GotFocus, and by a later popupFactors window.
                        App.myGlobals.lastIndexRadGridUnofficial = factor;
                    }
                    PopulateSelectedItemsGridUnofficial();
                    PopulateRadGridviewUnofficial();
                }
            }
            else if (clickedElement != null)// Row dblclick present
            {
                GridViewRow rowItem = radGridView.ItemContainerGenerator.ContainerFromItem(radGridView.SelectedItem) as GridViewRow;
                if (rowItem != null)
                {
                    caf = (CommodityAnalyticalFactor)rowItem.Item;
                    if (selectedCAFs.Contains(caf))
                    {
                        selectedCAFs.Remove(caf);
                    }
                    else
                    {
                        selectedCAFs.Add(caf);
                    }

                    // Scoped branch, with the same sequence as above on radGridView and
                    // selectedCAFs.
                    SearchTxtBox.Focus();
                    radGridView.CurrentItem = radGridView.SelectedItem;
                    radGridView.SelectedItem = radGridView.CurrentItem;
                    GridViewRow rowItem2 = radGridView.ItemContainerGenerator.ContainerFromItem(radGridView.SelectedItem) as GridViewRow;
                    if (rowItem2 != null)
                    {
                        caf = (CommodityAnalyticalFactor)rowItem2.Item;
                        // Kept for the same later reselection as lastIndexRadGridUnofficial,
                        // including by radGridView_GotFocus.
                        App.myGlobals.lastIndexRadGrid = caf;
                    }
                    PopulateSelectedItemsGrid();
                    PopulateRadGridview();
                }
            }
        }

        /// <summary>
        /// Serves the key presses of both available grids, since both Populate methods subscribe
        /// it. Enter toggles the selected row exactly as a double-click does.
        /// </summary>
        private void radGridView_KeyDown(object sender, KeyEventArgs e)
        {
            UIElement clickedElement = e.OriginalSource as UIElement;
            // A key whose OriginalSource is not a UIElement skips both toggle branches; only the
            // Tab check below still applies.
            if (e.Key == Key.Return && clickedElement != null && isUnofficial)
            {
                GridViewRow rowItem = radGridViewUnofficial.ItemContainerGenerator.ContainerFromItem(radGridViewUnofficial.SelectedItem) as GridViewRow;
                if (rowItem != null)
                {
                    factor = (Factor)rowItem.Item;
                    if (selectedFactors.Contains(factor))
                    {
                        selectedFactors.Remove(factor);
                    }
                    else
                    {
                        selectedFactors.Add(factor);
                    }
                    SearchTxtBox.Focus();
                    radGridViewUnofficial.CurrentItem = radGridViewUnofficial.SelectedItem;
                    radGridViewUnofficial.SelectedItem = radGridViewUnofficial.CurrentItem;
                    GridViewRow rowItem2 = radGridViewUnofficial.ItemContainerGenerator.ContainerFromItem(radGridViewUnofficial.SelectedItem) as GridViewRow;
                    if (rowItem2 != null)
                    {
                        factor = (Factor)rowItem2.Item;
                        App.myGlobals.lastIndexRadGridUnofficial = factor;
                    }
                    PopulateSelectedItemsGridUnofficial();
                    PopulateRadGridviewUnofficial();
                }
            }
            else if (e.Key == Key.Return && clickedElement != null)
            {
                GridViewRow rowItem = radGridView.ItemContainerGenerator.ContainerFromItem(radGridView.SelectedItem) as GridViewRow;
                if (rowItem != null)
                {                    
                    caf = (CommodityAnalyticalFactor)rowItem.Item;
                    if (selectedCAFs.Contains(caf))
                    {
                        selectedCAFs.Remove(caf);
                    }
                    else
                    {
                        selectedCAFs.Add(caf);
                    }
                    SearchTxtBox.Focus();
                    radGridView.CurrentItem = radGridView.SelectedItem;
                    radGridView.SelectedItem = radGridView.CurrentItem;
                    GridViewRow rowItem2 = radGridView.ItemContainerGenerator.ContainerFromItem(radGridView.SelectedItem) as GridViewRow;
                    if (rowItem2 != null)
                    {
                        caf = (CommodityAnalyticalFactor)rowItem2.Item;
                        App.myGlobals.lastIndexRadGrid = caf;
                    }
                    PopulateSelectedItemsGrid();
                    PopulateRadGridview();
                }
            }
            // if we're on the last grid and we hit tab, send the focus down to the nextbutton
            if (e.Key == Key.Tab)
            {
                doneBtn.Focus();
                e.Handled = true;
            }
        }
        /// <summary>
        /// Rebuilds the available list for the current scope from the global lists, then takes out
        /// rows for factors already used. A row is kept when it is active and its factor name
        /// contains the search text, or its abbreviation equals the text, both compared in lower
        /// case. The scope is the first set field among commodity, class1 and subclass, checked in
        /// that order; if none is set, the unscoped Factor list is searched.
        /// </summary>
        private void SearchBtn_Click(object sender, RoutedEventArgs e)
        {
            string searchedFactor = SearchTxtBox.Text;
            if (commodity != null)
            {
                // Example: text "ab" keeps a row named "Lab X" (contains "ab") and one with
                // abbreviation "AB", but not one with abbreviation "ABC". An empty text keeps
                // every active row in scope, because every name contains the empty string.
                List<CommodityAnalyticalFactor> filteredCafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.CommodityId == commodity.CommodityId && x.IsActive == true).Where(x => x.Factor.Name.ToLower().Contains(searchedFactor.ToLower()) || x.Factor.Abbreviation.ToLower() == searchedFactor.ToLower()).ToList<CommodityAnalyticalFactor>();
                foreach (KeyValuePair<long, long> kvp in factorsUsed)
                {
                    try
                    {
                        // res is the first row for the used id. Remove drops that one object, and
                        // the do-while repeats while that same object is still present; other rows
                        // with the same FactorId stay listed. When the id has no row, res is null,
                        // Remove returns false and Contains is false, so the loop ends after one
                        // pass.
                        var res = filteredCafs.Where(x => x.FactorId == kvp.Value).Distinct().FirstOrDefault();
                        filteredCafs.Remove(res);
                        do{
                            filteredCafs.Remove(res);
                        }
                        while (filteredCafs.Contains(res));

                    }
                    catch(Exception ex2)
                    {
                        ex2.ToString();
                    }
                }
                // The filtered list is bound directly and not stored in cafs.
                radGridView.ItemsSource = filteredCafs.OrderBy(x => x.Factor.Name);
            }
            else if (class1 != null)
            {
                List<CommodityAnalyticalFactor> filteredCafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.ClassId == class1.ClassId && x.IsActive == true).Where(x => x.Factor.Name.ToLower().Contains(searchedFactor.ToLower()) || x.Factor.Abbreviation.ToLower() == searchedFactor.ToLower()).ToList<CommodityAnalyticalFactor>();
                foreach (KeyValuePair<long, long> kvp in factorsUsed)
                {
                    try
                    {
                        var res = filteredCafs.Where(x => x.FactorId == kvp.Value).Distinct().FirstOrDefault();
                        filteredCafs.Remove(res);
                        do
                        {
                            filteredCafs.Remove(res);
                        }
                        while (filteredCafs.Contains(res));
                    }
                    catch(Exception ex2)
                    {
                        ex2.ToString();
                    }
                }
                radGridView.ItemsSource = filteredCafs.OrderBy(x => x.Factor.Name);
            }
            else if (subclass != null)
            {
                List<CommodityAnalyticalFactor> filteredCafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.SubclassId == subclass.SubclassId && x.IsActive == true).Where(x => x.Factor.Name.ToLower().Contains(searchedFactor.ToLower()) || x.Factor.Abbreviation.ToLower() == searchedFactor.ToLower()).ToList<CommodityAnalyticalFactor>();
                foreach (KeyValuePair<long, long> kvp in factorsUsed)
                {
                    try
                    {
                        var res = filteredCafs.Where(x => x.FactorId == kvp.Value).Distinct().FirstOrDefault();
                        filteredCafs.Remove(res);
                        do
                        {
                            filteredCafs.Remove(res);
                        }
                        while (filteredCafs.Contains(res));
                    }
                    catch(Exception ex2)
                    {
                        ex2.ToString();
                    }
                }
                radGridView.ItemsSource = filteredCafs.OrderBy(x => x.Factor.Name);
            }
            else
            {
                // Here the filtered list replaces the factors field, so later calls to
                // PopulateRadGridviewUnofficial and Window_Loaded work from the filtered list
                // until the next search.
                factors = App.myGlobals.factorList.Where(x => x.IsActive == true).Where(x => x.Name.ToLower().Contains(searchedFactor.ToLower()) || x.Abbreviation.ToLower() == searchedFactor.ToLower()).ToList<Factor>();
                foreach (KeyValuePair<long, long> kvp in factorsUsed)
                {
                    try
                    {
                        var res = factors.Where(x => x.FactorId == kvp.Value).Distinct().FirstOrDefault();
                        factors.Remove(res);
                        do
                        {
                            factors.Remove(res);
                        }
                        while (factors.Contains(res));

                    }
                    catch(Exception ex2)
                    {
                        ex2.ToString();
                    }
                }
                radGridViewUnofficial.ItemsSource = factors.OrderBy(x => x.Name);
            }
        }

        /// <summary>
        /// Callback of the confirm dialog opened by ClearBtn_Click. It records the answer in
        /// isClearYes and calls ClearBtn_Click again, which then clears or keeps the selection and
        /// resets the flag. A null or false DialogResult counts as No.
        /// </summary>
        private void OnConfirmClosed(object sender, WindowClosedEventArgs e)
        {
            if (e.DialogResult != null && e.DialogResult == true)
            {
                isClearYes = "YES";
                ClearBtn_Click(this, new RoutedEventArgs());
            }
            else
            {
                isClearYes = "NO";
                ClearBtn_Click(this, new RoutedEventArgs());
            }
        }
        /// <summary>
        /// Clears the search text. If anything is selected, it works in two passes: with isClearYes
        /// empty it only opens the dialog, and the dialog's callback sets the flag and calls back
        /// in. Example: three factors are selected and the user presses Clear; the first pass shows
        /// the dialog, and on Yes the second pass removes all three and resets the flag. Both
        /// passes end by rebinding both grids.
        /// </summary>
        private void ClearBtn_Click(object sender, RoutedEventArgs e)
        {
            SearchTxtBox.Text = "";

            if (isUnofficial)
            {
                if (selectedFactors.Count > 0)
                {
                    if (isClearYes == "")
                    {
                        RadWindow.Confirm(new DialogParameters()
                        {
                            Header = "Confirm Clear",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner,
                            Closed = OnConfirmClosed,
                            Content = "Are you sure you want clear all selected factors?  Double Click on a factor to remove only one factor.",
                            IconContent = "",//You can use either Icon or IconContent
                            OkButtonContent = "Yes",
                            CancelButtonContent = "No"
                        });
                    }
                    else if (isClearYes == "YES")
                    {
                        int count = selectedFactors.Count();
                        // RemoveRange from index 0 over Count removes every entry. The Count check
                        // above keeps this branch from running on an empty selection.
                        selectedFactors.RemoveRange(0, count);
                        isClearYes = "";
                    }
                    else if (isClearYes == "NO")
                    {
                        isClearYes = "";
                    }
                }
                PopulateSelectedItemsGridUnofficial();
                PopulateRadGridviewUnofficial();
            }
            else
            {
                // Scoped branch, with the same two-pass flow on selectedCAFs.
                if (selectedCAFs.Count > 0)
                {
                    if (isClearYes == "")
                    {
                        RadWindow.Confirm(new DialogParameters()
                        {
                            Header = "Confirm Clear",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner,
                            Closed = OnConfirmClosed,
                            Content = "Are you sure you want clear all selected factors?  Double Click on a factor to remove only one factor.",
                            IconContent = "",//You can use either Icon or IconContent
                            OkButtonContent = "Yes",
                            CancelButtonContent = "No"
                        });
                    }
                    else if (isClearYes == "YES")
                    {
                        int count = selectedCAFs.Count();
                        selectedCAFs.RemoveRange(0, count);
                        isClearYes = "";
                    }
                    else if (isClearYes == "NO")
                    {
                        isClearYes = "";
                    }
                }
                PopulateSelectedItemsGrid();
                PopulateRadGridview();
            }
        }
        /// <summary>
        /// The handler removes itself after the first activation, so the search box is focused only
        /// when the window first becomes active, not on later reactivations.
        /// </summary>
        private void MyForm_Activated(object sender, EventArgs e)
        {
            SearchTxtBox.Focus();
            Activated -= MyForm_Activated;
        }

        /// <summary>
        /// Saves the selected row of the visible available grid as the global last item so a later
        /// window can restore it, then closes. When no row container is found, the stored value
        /// stays as it was.
        /// </summary>
        private void closeBtn_Click(object sender, RoutedEventArgs e)
        {
            if (isUnofficial)
            {
                GridViewRow rowItem = radGridViewUnofficial.ItemContainerGenerator.ContainerFromItem(radGridViewUnofficial.SelectedItem) as GridViewRow;
                if (rowItem != null)
                {
                    factor = (Factor)rowItem.Item;
                    App.myGlobals.lastIndexRadGridUnofficial = factor;
                }
            }
            else
            {
                GridViewRow rowItem = radGridView.ItemContainerGenerator.ContainerFromItem(radGridView.SelectedItem) as GridViewRow;
                if (rowItem != null)
                {
                    caf = (CommodityAnalyticalFactor)rowItem.Item;
                    App.myGlobals.lastIndexRadGrid = caf;
                }
                PopulateSelectedItemsGrid();
                PopulateRadGridview();
            }

            this.Close();
        }

        /// <summary>
        /// Enter in the search box runs the same search as the button; other keys pass through
        /// untouched.
        /// </summary>
        private void SearchTxtBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                SearchBtn_Click(sender, e);
            }
        }

        /// <summary>
        /// Turns Tab into Down and Shift+Tab into Up by sending a synthetic KeyDown through the WPF
        /// InputManager to the active source. Marking the Tab handled stops the usual focus move,
        /// so Tab steps through rows one at a time.
        /// </summary>
        private void Grid_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.IsDown)
            {
                if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift)
                {
                    KeyEventArgs args = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Down);
                    args.RoutedEvent = Keyboard.KeyDownEvent;
                    InputManager.Current.ProcessInput(args);
                    e.Handled = true;
                }
                if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
                {
                    KeyEventArgs args = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Up);
                    args.RoutedEvent = Keyboard.KeyDownEvent;
                    InputManager.Current.ProcessInput(args);
                    e.Handled = true;
                }
            }
        }

        /// <summary>
        /// On focus with rows present, selects the first row if none is selected. Otherwise it
        /// moves the selection and the current cell to the stored global last row. An empty grid is
        /// left alone.
        /// </summary>
        private void radGridView_GotFocus(object sender, RoutedEventArgs e)
        {
            if (radGridView.Items.Count > 0)
            {
                if (radGridView.SelectedItem == null)
                {
                    radGridView.SelectedItem = radGridView.Items[0];
                }
                else if (radGridView.Items.Count != 0 && App.myGlobals.lastIndexRadGrid != null)
                {
                    radGridView.SelectedItem = App.myGlobals.lastIndexRadGrid;
                    radGridView.CurrentItem = radGridView.SelectedItem;
                    radGridView.CurrentCellInfo = new GridViewCellInfo(radGridView.CurrentItem, radGridView.CurrentColumn);
                }
            }
        }

        /// <summary>
        /// Unscoped counterpart of radGridView_GotFocus, with the same two cases.
        /// </summary>
        private void radGridViewUnofficial_GotFocus(object sender, RoutedEventArgs e)
        {
            if (radGridViewUnofficial.Items.Count > 0)
            {
                if (radGridViewUnofficial.SelectedItem == null)
                {
                    radGridViewUnofficial.SelectedItem = radGridViewUnofficial.Items[0];
                }
                else if (App.myGlobals.lastIndexRadGridUnofficial != null)
                {
                    radGridViewUnofficial.SelectedItem = App.myGlobals.lastIndexRadGridUnofficial;
                    radGridViewUnofficial.CurrentItem = radGridViewUnofficial.SelectedItem;
                    radGridViewUnofficial.CurrentCellInfo = new GridViewCellInfo(radGridViewUnofficial.CurrentItem, radGridViewUnofficial.CurrentColumn);
                }
            }
        }

        /// <summary>
        /// Puts the cursor on a row once the window has loaded. The stored global row is matched by
        /// FactorId in the current list, not by reference, so a row kept from another window's list
        /// still finds its equal here. The match found then replaces the global value. If nothing
        /// is stored or nothing matches, the grid takes focus and selects its first row, which is
        /// first by name because of the sort.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            if (isUnofficial)
            {
                if (radGridViewUnofficial.Items.Count != 0)
                {
                    if (App.myGlobals.lastIndexRadGridUnofficial != null)
                    {
                        radGridViewUnofficial.DataContext = App.myGlobals.lastIndexRadGridUnofficial;
                        // In this mode factors is the list the grid is bound to, including after a
                        // search.
                        var rowItem = factors.Where(x => x.FactorId == App.myGlobals.lastIndexRadGridUnofficial.FactorId).FirstOrDefault();
                        if (rowItem != null)
                        {
                            radGridViewUnofficial.CurrentItem = rowItem;
                            radGridViewUnofficial.SelectedItem = radGridViewUnofficial.CurrentItem;
                            radGridViewUnofficial.ScrollIntoView(radGridViewUnofficial.SelectedItem);
                            GridViewRow rowItem2 = radGridViewUnofficial.ItemContainerGenerator.ContainerFromItem(radGridViewUnofficial.SelectedItem) as GridViewRow;

                            if (rowItem2 != null)
                            {
                                factor = (Factor)rowItem2.Item;
                                App.myGlobals.lastIndexRadGridUnofficial = factor;
                            }
                        }
                        else
                        {
                            radGridViewUnofficial.Focus();
                            radGridViewUnofficial.SelectedItem = radGridViewUnofficial.Items[0];
                        }
                    }
                    else
                    {
                        radGridViewUnofficial.Focus();
                        radGridViewUnofficial.SelectedItem = radGridViewUnofficial.Items[0];
                    }
                }
            }
            else
            {
                if (radGridView.Items.Count != 0)
                {
                    if (App.myGlobals.lastIndexRadGrid != null)
                    {
                        radGridView.DataContext = App.myGlobals.lastIndexRadGrid;
                        // cafs may hold several rows with the same FactorId. FirstOrDefault takes
                        // the first in list order, which need not be the first shown in the
                        // name-sorted grid.
                        var rowItem = cafs.Where(x => x.FactorId == App.myGlobals.lastIndexRadGrid.FactorId).FirstOrDefault();
                        if (rowItem != null)
                        {
                            radGridView.CurrentItem = rowItem;
                            radGridView.SelectedItem = radGridView.CurrentItem;
                            radGridView.ScrollIntoView(radGridView.SelectedItem);
                            // When no row container is returned, the global value is left as it
                            // was.
                            GridViewRow rowItem2 = radGridView.ItemContainerGenerator.ContainerFromItem(radGridView.SelectedItem) as GridViewRow;
                            if (rowItem2 != null)
                            {
                                caf = (CommodityAnalyticalFactor)rowItem2.Item;
                                App.myGlobals.lastIndexRadGrid = caf;
                            }
                        }
                        else
                        {
                            radGridView.Focus();
                            radGridView.SelectedItem = radGridView.Items[0];
                        }
                    }
                    else
                    {
                        radGridView.Focus();
                        radGridView.SelectedItem = radGridView.Items[0];
                    }
                }
            }
        }
    }
}
