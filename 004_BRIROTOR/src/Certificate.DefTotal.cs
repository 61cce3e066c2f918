/*
 * Two handlers for the certificate page. The first adds up the wheat defect factor boxes into a
 * total box. If a value can't be parsed, it shows an alert and clears the box that raised the
 * event. The second shows or hides the country controls based on the selected movement.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;

namespace BRIROTOR
{
    public partial class Certificate : Page
    {
        private void DEF_Total(object sender, RoutedEventArgs e)
        {
            try
            {
                // Only wheat is totalled; for any other commodity the total box is left unchanged.
                if (CommodityComboBox.Text.ToLower() == "wheat")
                {
                    TextBox unDEF = (TextBox)FactorsPanel.FindName("TextBox4");
                    TextBox scab = (TextBox)FactorsPanel.FindName("TextBox5");
                    TextBox braz = (TextBox)FactorsPanel.FindName("TextBox6");
                    TextBox DEF_total = (TextBox)FactorsPanel.FindName("TextBox7");

                    if (!String.IsNullOrWhiteSpace(unDEF.Text))
                    {
                        decimal defectTotal = 0;
                        decimal unDefDec = 0;

                        // Unreadable text throws, so the catch below reports it instead of
                        // counting it as zero.
                        unDefDec = decimal.Parse(unDEF.Text);
                        defectTotal = unDefDec;

                        // The values are added as a chain: scab counts only when the first box has
                        // text, and the third box only when scab has text too. For example, 1.5,
                        // blank, 0.5 gives 1.5, not 2.0.
                        if (!String.IsNullOrWhiteSpace(scab.Text))
                        {
                            decimal scabDecimal = 0;
                            scabDecimal = decimal.Parse(scab.Text);
                            defectTotal = unDefDec + scabDecimal;

                            if (!String.IsNullOrWhiteSpace(braz.Text))
                            {
                                decimal brazDecimal = 0;
                                brazDecimal = decimal.Parse(braz.Text);
                                defectTotal = unDefDec + scabDecimal + brazDecimal;
                            }
                        }
                        // If the first box is blank this line is skipped, so any earlier total
                        // stays in place.
                        DEF_total.Text = defectTotal.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                string message = ex.Message.ToString() + "\r\n" + "\n" +
                                 "Click OK to clear value.";

                RadWindow.Alert(new DialogParameters()
                {
                    Header = "Factor Value Error",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    Content = new TextBlock { Text = message, TextWrapping = TextWrapping.Wrap, Width = 250 },
                    OkButtonContent = "OK"
                });

                txtbox = (TextBox)sender;
                // A parseable placeholder is set before Validate runs. The box is then emptied and
                // focused so the user can type a new value.
                txtbox.Text = "1";

                Validator val = new Validator();
                val.Validate(txtbox);

                txtbox.Text = "";
                txtbox.Focus();

                // Marking the routed event handled stops it from going on to other handlers.
                e.Handled = true;
            }
        }

        private void movementList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Because && binds tighter than ||, the certificate type check applies only to the
            // Text test. A newly added "Export" item shows the country controls for any
            // certificate type.
            if ((e.AddedItems.Count > 0 && e.AddedItems[0].ToString() == "Export") ||
                movementList.Text == "Export" &&
                (certType == "Official Commodity (AMA)" || certType == "Official Commodity (AMA) Sample Only"))
            {
                countryLabel.Visibility = Visibility.Visible;
                countryList.Visibility = Visibility.Visible;
            }
            else
            {
                // Collapsed, rather than hidden, also removes both controls from the layout.
                countryLabel.Visibility = Visibility.Collapsed;
                countryList.Visibility = Visibility.Collapsed;
            }
        }
    }
}
