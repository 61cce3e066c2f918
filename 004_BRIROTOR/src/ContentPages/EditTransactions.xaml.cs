/*
 * Looks up one invoice line item by the transaction number typed into the page, fills the edit
 * fields from it, and then saves edits to it or deletes it through the WCF client. The lookup
 * stores the item in the shared inv field, and the update, delete and confirm handlers all work on
 * that field. An update rewrites the line item, may re-price barge fees by inspection bushels, and
 * then loads the parent invoice to adjust its total by the change in the line's amount. After a
 * successful update or delete the screen is cleared and both buttons are disabled again.
 */
using POCO_Entities;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using System.Windows.Input;

namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// Interaction logic for EditTransactions.xaml
    /// </summary>
    public partial class EditTransactions : Page
    {
        /// <summary>
        /// Set by every lookup, including to null when no item matches; the update and delete
        /// handlers check it for null before using it.
        /// </summary>
        public InvoiceLineItem inv;
        public EditTransactions()
        {
            InitializeComponent();
            ServicePointComboBox.ItemsSource = App.myGlobals.servicePointList;
            GrainComboBox.ItemsSource = App.myGlobals.accAbbreviationList;
            // Both buttons start disabled and are only enabled once a lookup returns a line item.
            UpdateBtn.IsEnabled = false;
            DeleteBtn.IsEnabled = false;
        }

        /// <summary>
        /// Runs the lookup only when the text parses as a 64-bit integer, so blank or non-numeric
        /// input is silently ignored. The query is scoped to the current inspection company and the
        /// active session.
        /// </summary>
        private void FeeTransactionNumTxt_LostFocus(object sender, RoutedEventArgs e)
        {
            Int64 i;
            if (Int64.TryParse(FeeTransactionNumTxt.Text, out i))
            {
                try
                {
                    inv = App.WCFClient.GetInvoiceLineItemByInspectionCompany(Convert.ToInt64(FeeTransactionNumTxt.Text), App.myGlobals.currentCompanyConfig.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
                    if (inv != null)
                    {
                        UpdateBtn.IsEnabled = true;
                        DeleteBtn.IsEnabled = true;
                        // An inspection-linked invoice takes its customer and service point from
                        // the inspection. Otherwise the customer comes from the cached customer
                        // list by the invoice's CustomerId, and the label is left unchanged when
                        // no entry matches.
                        if (inv.Invoice.Inspection != null)
                        {
                            ServicePointComboBox.SelectedValue = inv.Invoice.Inspection.ServicePointId;
                            CustomerNameLbl.Content = inv.Invoice.Inspection.CustomerConfig.Name;
                        }
                        else
                        {
                            var cust = App.myGlobals.customerList.Where(x => x.CustomerId == inv.Invoice.CustomerId).FirstOrDefault();
                            if (cust != null)
                            {
                                CustomerNameLbl.Content = cust.Name;
                            }
                            ServicePointComboBox.SelectedValue = inv.Invoice.ServicePointId;
                        }
                        DescriptionTxt.Text = inv.Description;
                        UnitsTxt.Text = inv.Units.ToString();
                        QuantityTxt.Text = inv.Quantity.ToString();
                        PriceTxt.Text = inv.Price.ToString();
                        // Recomputes the total from the quantity and price just written, rather
                        // than reading a stored total.
                        CalculateTotalPrice();
                        IdentificationTxt.Text = inv.Identification;
                        GrainComboBox.SelectedValue = inv.ACCAbbreviationId;
                        // The user-fee checkbox only applies to invoices linked to an inspection.
                        // It is hidden and unchecked otherwise, so the update handler reads false
                        // for those items.
                        if(inv.Invoice.InspectionId != null)
                        {
                            UserFeeCheckBox.Visibility = Visibility.Visible;
                            UserFeeCheckBox.IsChecked = inv.BoolUserFee;
                        }
                        else
                        {
                            UserFeeCheckBox.Visibility = Visibility.Collapsed;
                            UserFeeCheckBox.IsChecked = false;
                        }                       
                    }
                    else
                    {
                        DialogParameters dp = new DialogParameters();
                        dp.Content = "No transactions found for this number.";
                        dp.Owner = App.myGlobals.BRIROTORMainWindow;
                        dp.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                        RadWindow.Alert(dp);
                        return;
                    }
                }
                catch (Exception ex) {  ex.ToString(); }
            }
        }

        /// <summary>
        /// Multiplies quantity by price and formats the result as currency for the current culture;
        /// for example, 3 × 2.50 shows as 7.50 with the culture's currency symbol. Empty or
        /// non-numeric input makes Convert.ToDecimal throw, and the catch then leaves the previous
        /// total showing.
        /// </summary>
        private void CalculateTotalPrice()
        {
            try
            {
                    TotalTxt.Text = (Convert.ToDecimal(QuantityTxt.Text) * Convert.ToDecimal(PriceTxt.Text)).ToString("c");
            }
            catch (Exception ex) { ex.ToString(); }
        }

        /// <summary>
        /// Units are not part of the total, but leaving this field still refreshes it.
        /// </summary>
        private void UnitsTxt_LostFocus(object sender, RoutedEventArgs e)
        {
            CalculateTotalPrice();
        }

        private void QuantityTxt_LostFocus(object sender, RoutedEventArgs e)
        {
            CalculateTotalPrice();
        }

        /// <summary>
        /// Enter runs the same lookup as leaving the field, and marking the key handled keeps the
        /// TextBox from processing it further.
        /// </summary>
        private void FeeTransactionNumTxt_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                FeeTransactionNumTxt_LostFocus(sender, e);
                e.Handled = true;
            }
        }

        private void PriceTxt_LostFocus(object sender, RoutedEventArgs e)
        {
            CalculateTotalPrice();
        }

        /// <summary>
        /// Both numbers are checked with TryParse before anything on inv changes, so the later
        /// Convert.ToDecimal calls on these fields receive parseable text.
        /// </summary>
        private void UpdateBtn_Click(object sender, RoutedEventArgs e)
        {
            decimal d = 0;
            if (!decimal.TryParse(QuantityTxt.Text, out d))
            {
                DialogParameters dp = new DialogParameters();
                dp.Content = "You must enter a Quantity.";
                dp.Owner = App.myGlobals.BRIROTORMainWindow;
                dp.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                RadWindow.Alert(dp);
                return;
            }
            if (!decimal.TryParse(PriceTxt.Text, out d))
            {
                DialogParameters dp = new DialogParameters();
                dp.Content = "You must enter a Price.";
                dp.Owner = App.myGlobals.BRIROTORMainWindow;
                dp.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                RadWindow.Alert(dp);
                return;
            }

            CalculateTotalPrice();
            if (inv != null)
            {
                if (inv.Invoice.Inspection != null)
                {
                    CustomerNameLbl.Content = inv.Invoice.Inspection.CustomerConfig.Name;
                }
                else
                {
                    var cust = App.myGlobals.customerList.Where(x => x.CustomerId == inv.Invoice.CustomerId).SingleOrDefault();
                    if (cust != null)
                    {
                        CustomerNameLbl.Content = cust.Name;
                    }
                }

                // If the Inspection is not null, I will update the user fee there
                if (inv.Invoice.InspectionId != null)
                {
                    try
                    {
                        // A failure here is only logged, and the rest of the update still goes
                        // ahead.
                        App.WCFClient.UpdateUserFeeOnInspection(inv.Invoice.InspectionId.Value, UserFeeCheckBox.IsChecked.Value, App.myGlobals.session.ActiveSessionId);
                    }
                    catch(Exception ex)
                    {
                        App.myGlobals.logger.LogError("Error updating user fee on inspection (edit transactions) \r\n" + ex.ToString());
                    }
                }
                // If BoolUserFee = true and UserFeeCheckBox is false, then I need to change UserFeeAmount to 0
                if (inv.BoolUserFee == true && UserFeeCheckBox.IsChecked == false)
                {
                    inv.UserFeeAmount = 0;
                }
                
                inv.Description = DescriptionTxt.Text;
                // The old total has to be captured before it is overwritten below, because the
                // invoice total is later adjusted by removing it and adding the new amount.
                decimal oldOrigTotalAmount = inv.TotalAmount;
                // The id is kept here because inv.Invoice is set to null before the save, and the
                // invoice is then reloaded by this id.
                long invId = inv.Invoice.InvoiceId;

                inv.Units = UnitsTxt.Text;
                inv.Quantity = Convert.ToDecimal(QuantityTxt.Text);
                // This is the default total; the weighted barge calculation below may replace it.
                inv.TotalAmount = Convert.ToDecimal(QuantityTxt.Text) * Convert.ToDecimal(PriceTxt.Text);



                // check for weighted fee calculation
                var fee = App.myGlobals.feeList.Where(x => x.FeeDefinitionId == inv.FeeDefinitionId).FirstOrDefault();
                if (fee != null && inv.Invoice != null)
                {
                    if (inv.Invoice.InspectionId != null)
                    {
                        var insp = App.WCFClient.getInspectionById(inv.Invoice.InspectionId.Value, App.myGlobals.session.ActiveSessionId);
                        // The weighted calculation only applies to fees measured in BU whose name
                        // contains "Barge" (a case-sensitive match), and only when the inspection
                        // has a positive bushel count.
                        if (fee.Units == "BU")
                        {
                            if (insp.Bushels != null && fee.FeeName.Contains("Barge"))
                            {

                                    if (insp.Bushels > 0 && insp.Bushels != null)
                                    {
                                        // This charges per started thousand bushels. For example,
                                        // 2,500 bushels gives qty 2.5, which truncates to 2, and
                                        // the remainder of 500 bumps it to 3, so the total is
                                        // fee.Amount × 3. Exactly 2,000 bushels stays at 2.
                                        double qty = ((double)insp.Bushels / 1000);
                                        int goodQty = (int)qty;
                                        // if there was a remainder, need to bump qty up 
                                        if (((double)insp.Bushels % 1000) > 0)
                                        {
                                            goodQty += 1;
                                        }

                                        inv.TotalAmount = ((decimal)fee.Amount * goodQty);
                                        if (UserFeeCheckBox.IsChecked.Value)
                                        {
                                            // The user fee is 0.011 per bushel, with bushels
                                            // rounded to a whole number away from zero. For
                                            // example, 2,500.5 rounds to 2,501, giving a fee of
                                            // 27.511 that is added to the total and stored
                                            // separately.
                                            inv.TotalAmount += (Math.Round((decimal)insp.Bushels, 0, MidpointRounding.AwayFromZero) * 0.011m);
                                            inv.UserFeeAmount = (Math.Round((decimal)insp.Bushels, 0, MidpointRounding.AwayFromZero) * 0.011m);
                                            inv.BoolUserFee = true;
                                        }
                                        inv.Invoice.InvoiceTotal = inv.TotalAmount;
                                    }
                                
                                }
                            }
                        }
                    }

                    inv.Price = Convert.ToDecimal(PriceTxt.Text);
                    inv.Identification = IdentificationTxt.Text;
                    inv.ACCAbbreviation = (ACCAbbreviation)GrainComboBox.SelectedItem;
                    // This overwrites any value set inside the weighted branch, so the stored flag
                    // always matches the checkbox.
                    inv.BoolUserFee = UserFeeCheckBox.IsChecked.Value;
                    
                // set navigations to null for edit, don't want these getting updated when we save the edit
                    inv.Invoice = null;
                    // The line item is saved with its navigation properties nulled, so only its
                    // own columns are sent.
                    inv.FeeDefinition = null;
                    inv.ACCAbbreviation = null;
                    App.WCFClient.saveInvoiceLineItemEditTrans(inv, App.myGlobals.session.ActiveSessionId);

                // get invoice and update the total
                var invoice = App.WCFClient.GetInvoice(invId, App.myGlobals.session.ActiveSessionId);
                if (invoice != null)
                {
                    if (ServicePointComboBox.SelectedValue != null)
                    {
                        invoice.ServicePointId = Convert.ToInt32(ServicePointComboBox.SelectedValue);
                    }

                    // The invoice total is adjusted by the change in this line's amount. For
                    // example, an invoice of 400 whose line goes from 100 to 150 becomes 400 − 100
                    // + 150 = 450.
                    invoice.InvoiceTotal = invoice.InvoiceTotal - oldOrigTotalAmount;
                    invoice.InvoiceTotal = invoice.InvoiceTotal + inv.TotalAmount;

                    // As with the line item, the related collections and objects are cleared so
                    // that saving the invoice writes only its own fields.
                    invoice.InvoiceLineItems = null;
                    invoice.Inspection = null;
                    invoice.Customer = null;
                    invoice.ServicePoint = null;
                    App.WCFClient.saveInvoice(invoice, App.myGlobals.session.ActiveSessionId);
                }

                ClearScreen();
            }
        }

        /// <summary>
        /// Resets every input and disables both buttons. Price goes back to "0" rather than being
        /// left empty.
        /// </summary>
        private void ClearScreen()
        {
            ServicePointComboBox.SelectedValue = null;
            CustomerNameLbl.Content = "";
            DescriptionTxt.Text = "";
            UnitsTxt.Text = "";
            QuantityTxt.Text = "";
            PriceTxt.Text = "0";
            TotalTxt.Text = "";
            IdentificationTxt.Text = "";
            GrainComboBox.SelectedValue = null;
            UserFeeCheckBox.IsChecked = false;
            UpdateBtn.IsEnabled = false;
            DeleteBtn.IsEnabled = false;
        }

        /// <summary>
        /// The delete itself does not happen here; it runs in OnConfirmClosed once the user answers
        /// the confirmation dialog.
        /// </summary>
        private void DeleteBtn_Click(object sender, RoutedEventArgs e)
        {
            if (inv != null)
            {
                DialogParameters dp = new DialogParameters();
                dp.Header = "Confirm";
                dp.Owner = App.myGlobals.BRIROTORMainWindow;
                dp.DialogStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                dp.Closed = OnConfirmClosed;
                dp.Content = "Are you sure you want to delete this transaction?";
                dp.IconContent = "";
                dp.OkButtonContent = "Yes";
                dp.CancelButtonContent = "No";
                // Show a RadConfirm dialog with a specified Header, Content and event handler for the Closed event
                RadWindow.Confirm(dp);
            }
        }

        /// <summary>
        /// Only an explicit Yes with an item still loaded reaches the delete. A No, or a dialog
        /// closed with a null result, leaves everything as it was.
        /// </summary>
        void OnConfirmClosed(object sender, WindowClosedEventArgs e)
        {
            if (e.DialogResult != null)
            {
                // DialogResult is a nullable bool value
                // Compares the dialog result with the Confirm button
                if ((bool)e.DialogResult && inv != null)
                {
                    try
                    {
                        App.WCFClient.DeleteInvoiceLineItem(inv.InvoiceLineItemId, App.myGlobals.session.ActiveSessionId);
                    }
                    catch (Exception ex)
                    {
                        App.myGlobals.logger.LogError("Error DeleteInvoiceLineItem (edit transactions) \r\n" + ex.ToString());
                        // If the delete call throws, the error is logged and the method returns,
                        // so the inspection is not touched and the screen keeps its values.
                        return;
                    }
                    // Deleting a line that carried a user fee clears the flag on its inspection.
                    // This runs only after the delete call succeeded.
                    if(inv.Invoice.InspectionId != null && inv.BoolUserFee )
                    {
                        try
                        {
                            App.WCFClient.UpdateUserFeeOnInspection(inv.Invoice.InspectionId.Value, false, App.myGlobals.session.ActiveSessionId);
                        }
                        catch (Exception ex)
                        {
                            App.myGlobals.logger.LogError("Error updating user fee on inspection (edit transactions) \r\n" + ex.ToString());
                        }
                    }
                    // The screen is cleared only after the delete succeeded; a failure in the
                    // inspection update above is logged and does not stop this.
                    ClearScreen();
                }
            }
        }
    }
}
