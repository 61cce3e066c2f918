/*
 * Shows the globally loaded account abbreviations in a searchable grid inside a popup window. The
 * grid is refilled when the window opens, when Search is clicked and after the search box is
 * cleared.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using POCO_Entities;
using BRIROTOR.ContentPages;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// Interaction logic for popupGrainCodes.xaml
    /// </summary>
    public partial class popupGrainCodes : Window
    {
        public popupGrainCodes()
        {
            InitializeComponent();
            this.PopulateGrid();
        }

        public void PopulateGrid()
        {
            // Blank or whitespace text shows every entry. Otherwise a row is kept when its name or
            // abbreviation contains the text, ignoring case, so "ab" matches both "Abc" and "Xab".
            // Results are always ordered by abbreviation.
            if (string.IsNullOrWhiteSpace(SearchTxtBox.Text))
                AbbreviationGrid.ItemsSource = App.myGlobals.accAbbreviationList.OrderBy(x => x.Abbreviation);
            else
                AbbreviationGrid.ItemsSource = App.myGlobals.accAbbreviationList
                    .Where(x => x.Name.ToLower().Contains(SearchTxtBox.Text.ToLower()) || x.Abbreviation.ToLower().Contains(SearchTxtBox.Text.ToLower()))
                    .OrderBy(x => x.Abbreviation);
        }

        private void SearchBtn_Click(object sender, RoutedEventArgs e)
        {
            this.PopulateGrid();
        }

        private void ClearBtn_Click(object sender, RoutedEventArgs e)
        {
            this.SearchTxtBox.Text = "";
            this.PopulateGrid();
        }

        private void closeBtn_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
