/*
 * Shows a modal list of commodity analytical factors and records the one the user picks. The
 * second constructor fills the grid from the global cafList, keeping only entries with the given
 * abbreviation ID and factor ID. A double-click on a row, or Tab or Enter while focus is inside a
 * row, copies that row's item into caf and closes the window. If the window closes any other way,
 * caf stays null.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using POCO_Entities;
using System.ServiceModel;
using System.Windows.Input;
using System.Drawing.Imaging;
using SigPlusNET;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using System.Windows.Controls.Primitives;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// Interaction logic for popupUnits.xaml
    /// </summary>
    public partial class popupUnits : Window
    {

        /// <summary>
        /// Null until one of the two selection handlers below assigns the chosen row's item.
        /// </summary>
        public CommodityAnalyticalFactor caf;

        public popupUnits()
        {
            InitializeComponent();

            // The custom provider empties the grid's built-in commands for Tab and Enter, so only
            // the KeyDown handler acts on those keys.
            radGridView.KeyboardCommandProvider = new CustomKeyboardProvider(this.radGridView);
            radGridView.KeyDown += new KeyEventHandler(radGridView_KeyDown);
        }

        public popupUnits(ACCAbbreviation acc, long factorID)
            : this()
        {
            // If nothing matches both IDs, the grid shows no rows and no selection can be made.
            List<CommodityAnalyticalFactor> unitFactors = App.myGlobals.cafList.Where(x => x.ACCAbbreviationId == acc.ACCAbbreviationId && x.FactorId == factorID).ToList();
            this.radGridView.ItemsSource = unitFactors;
        }

        private void radGridView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            UIElement element = e.OriginalSource as UIElement;
            if (element != null)
            {
                // Walks up the visual tree from the clicked element; clicks on headers or empty
                // space find no row and are ignored.
                var row = element.ParentOfType<GridViewRow>();
                if (row != null && row.Item != null)
                {
                    caf = (CommodityAnalyticalFactor)row.Item;
                    this.Close();
                }
            }
        }

        private void radGridView_KeyDown(object sender, KeyEventArgs e)
        {
            UIElement element = e.OriginalSource as UIElement;
            if (e.Key == Key.Tab || e.Key == Key.Return)
            {
                if (element != null)
                {
                    var row = element.ParentOfType<GridViewRow>();
                    if (row != null && row.Item != null)
                    {
                        caf = (CommodityAnalyticalFactor)row.Item;
                        this.Close();
                    }
                }
            }
        }
    }
}
