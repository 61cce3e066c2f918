/*
 * Builds one invoice in memory and saves it through the WCF client. The user picks a customer and
 * a service point, then adds line items in a modal RadWindow that hosts the RadInvoicePopup panel,
 * which the constructors detach from the page. Lines collect in pendingInvoiceLines, which is
 * bound to InvoiceGrid. The popup opens from the Add Item button or from a grid double-click;
 * wasDoneClicked, wasGridDoubleClicked and pendingLineItem then tell DoneBtn_Click whether to
 * update an existing row or append a new one. Picking a fee item fills the price and fetches tax
 * rates, which ValueChanged combines with the quantity. Save posts the header, then each line,
 * then the header again with totals.
 */
using System.Collections.Generic;
using System;
using System.Linq;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using System.Windows;
using System.Windows.Input;
using System.ComponentModel;
using System.Windows.Controls;
using Telerik.Windows.Controls.Calendar;
using POCO_Entities;
using FeeCalculation;

namespace BRIROTOR.ContentPages
{
    public partial class Invoicing : Page
    {
        /// <summary>
        /// Set true in DoneBtn_Click just before the popup closes; only when this and
        /// wasGridDoubleClicked are both true does Done update pendingLineItem instead of appending
        /// a new line.
        /// </summary>
        public bool wasDoneClicked = false;
        /// <summary>
        /// Set true only when a double-click lands on a grid row that has an item; the Add Item
        /// paths reset it to false so Done appends instead.
        /// </summary>
        public bool wasGridDoubleClicked = false;
        /// <summary>
        /// The row object being edited. The grid is bound to pendingInvoiceLines itself, so
        /// changing this object's fields changes the list entry in place, and PopulateGrid's rebind
        /// shows the new values.
        /// </summary>
        public InvoiceLineItem pendingLineItem;
        /// <summary>
        /// Grain chosen on the most recent Done; preselected in GrainComboBox whenever the popup
        /// opens for a new line. Both constructors start it as null, so the first line has no
        /// preselected grain.
        /// </summary>
        public ACCAbbreviation acc;
        /// <summary>
        /// True while editing a row whose Identification is not blank; DoneBtn_Click then stores
        /// DescriptionTxt as typed instead of prefixing it with "(quantity) ", so the prefix is not
        /// doubled.
        /// </summary>
        public bool editing;
        /// <summary>
        /// Rates returned by GetTaxRate for the currently chosen fee item. The item handlers
        /// replace it with a fresh empty list before any lookup, so it stays empty (tax 0) when no
        /// lookup branch applies or the call fails. ValueChanged and DoneBtn_Click iterate it, so
        /// they expect an item to have been chosen first.
        /// </summary>
        private List<decimal> taxRate;

        /// <summary>
        /// All unsaved lines for the invoice and the grid's items source; Done appends, Delete
        /// removes, ClearScreen empties it, and nothing reaches the service until SaveBtn_Click.
        /// </summary>
        private List<InvoiceLineItem> pendingInvoiceLines = new List<InvoiceLineItem>();
        /// <summary>
        /// A new RadWindow is created on every popup open; its Closed handler sets Content to null
        /// so the same RadInvoicePopup panel can become the content of the next window.
        /// </summary>
        private RadWindow invoicingPopup;

        /// <summary>
        /// Description from the last Done; it prefills DescriptionTxt for the next new line only
        /// when that box is empty, which it is after Done clears it.
        /// </summary>
        public string previousDescription = "";

        /// <summary>
        /// Last grain text that triggered a search; a keyup with the same text is skipped, and
        /// GrainComboBox_LostFocus resets it to the shown text so returning focus does not search
        /// again.
        /// </summary>
        public string previousSearchTextGrain = "";

        /// <summary>
        /// Last customer text that triggered a search, used the same way by CustomerListKeyUp to
        /// skip repeated keyups.
        /// </summary>
        private string previousSearchText = "";

        public Invoicing()
        {
            // The panel is declared on the page but shown only inside a RadWindow; an element that
            // still has a parent cannot be set as another control's content, so it is removed here
            // first.
            InitializeComponent();
            invoicePagePanel.Children.Remove(RadInvoicePopup);

            // Logs the page opening with the current time.
            App.myGlobals.logger.LogStatus("Invoicing Page - " + DateTime.Now);
            
            // fill the customer config panel
            CustomerComboBox.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            // fill the service point panel
            ServicePointComboBox.ItemsSource = App.myGlobals.servicePointList.OrderBy(x => x.FullAddress.City); ;

            // No grain is remembered yet, so the first new line opens with GrainComboBox empty.
            this.acc = null;
        }

        /// <summary>
        /// Opens the page with a customer and service point preselected; a null argument leaves
        /// that box empty. Unlike the default constructor, the customer list here keeps its stored
        /// order rather than sorting by Name.
        /// </summary>
        public Invoicing(CustomerConfig c, ServicePoint sp)
        {
            InitializeComponent();
            // Same panel removal as the default constructor, needed before the popup can host it.
            invoicePagePanel.Children.Remove(RadInvoicePopup);

            // fill the customer config panel
            CustomerComboBox.ItemsSource = App.myGlobals.customerList;

            // select the customer if it was sent in
            if (c != null)
                CustomerComboBox.SelectedItem = c;

            // fill the service point panel
            ServicePointComboBox.ItemsSource = App.myGlobals.servicePointList.OrderBy(x => x.FullAddress.City);

            // select the service point if it was sent in
            if (sp != null)
                ServicePointComboBox.SelectedItem = sp;

            // No grain is remembered yet, so the first new line opens with GrainComboBox empty.
            this.acc = null;
        }

        /// <summary>
        /// Callback for the clear-screen confirm; DialogResult is true only when the OK button,
        /// labelled "Yes", was pressed, so "No" or closing the dialog leaves the page untouched.
        /// </summary>
        private void OnConfirmClosed(object sender, WindowClosedEventArgs e)
        {
            // DialogResult is a nullable bool, so it is checked for null before Value is read.
            if (e.DialogResult != null && e.DialogResult.Value)//yes
            {
                ClearScreen();
            }

        }

        /// <summary>
        /// Empties the pending lines and rebinds so the grid shows no rows, then clears both
        /// selections. The date picker, the remembered grain and previousDescription are left as
        /// they are.
        /// </summary>
        private void ClearScreen()
        {
            pendingInvoiceLines.Clear();
            PopulateGrid();
            ServicePointComboBox.SelectedItem = null;
            CustomerComboBox.SelectedItem = null;
        }

        /// <summary>
        /// event handler for clear screen click 
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void ClearBtn_Click(object sender, RoutedEventArgs e)
        {
            // Only asks the question here; the actual clearing runs in OnConfirmClosed once the
            // dialog closes with "Yes".
            DialogParameters dialogParams = new DialogParameters();
            dialogParams.Header = "Confirm";
            dialogParams.Owner = App.myGlobals.BRIROTORMainWindow;
            dialogParams.DialogStartupLocation = WindowStartupLocation.CenterOwner;

            dialogParams.Closed = OnConfirmClosed;

            dialogParams.Content = "Are you sure you want to clear the screen?";
            dialogParams.IconContent = "";
            dialogParams.OkButtonContent = "Yes";
            dialogParams.CancelButtonContent = "No";
            RadWindow.Confirm(dialogParams);
        }


        /// <summary>
        /// event handler for save click
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void SaveBtn_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogStatus("Invoicing - Save Button Click");

            // Validates the page's input grid first; on failure nothing is sent to the service and
            // the pending lines stay in place.
            var validation = new Validator();
            validation.Validate(invoicePageGrid);
            if (!validation.IsValid)
            {
                return;
            }

                // The header is built from the current selections; its totals are filled in only
                // after every line has been saved.
                Invoice i = new Invoice();
                DateTime Dt = DateTime.Now;
                // Takes the year, month and day from Dt and the time parts from separate
                // DateTime.Now reads.
                i.DateOfPost = (new DateTime(Dt.Year, Dt.Month, Dt.Day, DateTime.Now.Hour, DateTime.Now.Minute, DateTime.Now.Second, DateTime.Now.Millisecond));
                // Expects a customer to be selected; with none, SelectedItem is null and reading
                // CustomerId throws.
                i.CustomerId = ((CustomerConfig)CustomerComboBox.SelectedItem).CustomerId;
                // Convert.ToInt32(null) returns 0, so an unselected service point gives a
                // ServicePointId of 0.
                i.ServicePointId = Convert.ToInt32(ServicePointComboBox.SelectedValue);
                try
                {
                    // The first save creates the header with zero totals, only to get the
                    // InvoiceId that each line must carry.
                    i.InvoiceId = App.WCFClient.saveInvoice(i, App.myGlobals.session.ActiveSessionId);
                }
                catch
                {
                    // At this point nothing has been stored, so returning keeps every pending line
                    // for another try.
                    RadWindow.Alert(new DialogParameters() { Content = "Network connection was lost -- Invoice Not Saved.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    
                    return;
                }
                // Running sums of line amounts and line taxes, written to the header once every
                // line has been saved.
                decimal subTotalAmount = 0;
                decimal salesTaxTotal = 0;
                foreach (InvoiceLineItem pendingLine in pendingInvoiceLines)
                {
                    // Each line gets a save time plus the date from the picker; an empty picker
                    // stores DisplayDate as null.
                    pendingLine.Date = DateTime.Now;
                    pendingLine.InvoiceId = i.InvoiceId;
                    // The attached grain and fee objects are cleared before sending; the line
                    // still keeps Name, Units and Description, which DoneBtn_Click copied from
                    // them.
                    pendingLine.ACCAbbreviation = null;
                    pendingLine.FeeDefinition = null;
                    if (InvoiceDatePicker.SelectedDate != null)
                    {
                        pendingLine.DisplayDate = Convert.ToDateTime(InvoiceDatePicker.SelectedDate);
                    }
                    else
                    {
                        pendingLine.DisplayDate = null;
                    }



                    try
                    {
                        // If a line fails here, the header and any earlier lines are already
                        // stored, and the method returns before the header totals are written.
                        pendingLine.InvoiceLineItemId = App.WCFClient.saveInvoiceLineItem(pendingLine, App.myGlobals.session.ActiveSessionId);
                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters() { Content = "Network connection was lost -- Invoice Not Saved.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });

                        return;
                    }
                    // TotalAmount excludes tax. Example: lines of 2 x 10.00 with tax 1.20 and 1 x
                    // 5.00 with tax 0.30 give InvoiceTotal 25.00 and SalesTaxTotal 1.50.
                    subTotalAmount += pendingLine.TotalAmount;
                    decimal tax = pendingLine.SalesTax;
                    salesTaxTotal += pendingLine.SalesTax;
                }
                i.InvoiceTotal = subTotalAmount;
                i.SalesTaxTotal = salesTaxTotal;
                App.myGlobals.logger.LogStatus("Invoicing - Saving invoices & line items");
                try
                {
                    // The second save sends the same Invoice object, now carrying its InvoiceId
                    // and the totals, so the header stored by the first call receives them.
                    i.InvoiceId = App.WCFClient.saveInvoice(i, App.myGlobals.session.ActiveSessionId);
                }
                catch
                {
                    RadWindow.Alert(new DialogParameters() { Content = "Network connection was lost -- Invoice Not Saved.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });

                    return;
                }
                App.myGlobals.logger.LogStatus("Saved.");

                // Clears the lines and both selections, then selects the saved service point again
                // by value; the customer stays cleared.
                ClearScreen();
                ServicePointComboBox.SelectedValue = i.ServicePointId;
        }

        /// <summary>
        /// event handler for add item button click
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void AddItemBtn_Click(object sender, RoutedEventArgs e)
        {
            // A fresh add: both flags are reset, so DoneBtn_Click takes the append branch.
            wasDoneClicked = false;
            wasGridDoubleClicked = false;
            App.myGlobals.logger.LogStatus("Invoicing - Add item button");

            // The grain and fee lists are rebuilt each time the popup opens, so changes to the
            // global lists show up.
            PopulateComboBoxes();
            editing = false;

            // Clears the previous line's inputs; DescriptionTxt is deliberately not cleared here,
            // so it can be prefilled below.
            taxLabel.Content = null;
            ExtPriceLbl.Content = "";
            PriceTxt.Text = null;
            QuantityTxt.Text = "";
            GrainComboBox.SelectedItem = null;
            ItemComboBox.SelectedItem = null;

            // Preselects the grain used on the last completed line.
            if (acc != null)
            {
                GrainComboBox.SelectedItem = acc;
            }
            if (DescriptionTxt.Text == "")
            {
                DescriptionTxt.Text = previousDescription;
            }
            ItemComboBox.Focus();
            App.myGlobals.logger.LogStatus("Invoicing - Open invoice popup");

            // The panel is made visible and placed in a new RadWindow; handlers are attached to
            // that new window, so each window carries its own subscriptions.
            RadInvoicePopup.Visibility = Visibility.Visible;
            invoicingPopup = new RadWindow();

            invoicingPopup.Height = 291;
            invoicingPopup.Width = 350;
            invoicingPopup.Owner = App.myGlobals.BRIROTORMainWindow;
            invoicingPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;

            invoicingPopup.Header = "Invoice Line";
            invoicingPopup.Opened += new RoutedEventHandler(RadInvoicePopup_Opened);
            invoicingPopup.Activated += new EventHandler(RadInvoicePopup_Activated);

            // RadInvoicePopup_Closed detaches the panel from this window so the next window can
            // host it.
            invoicingPopup.Closed += new EventHandler<Telerik.Windows.Controls.WindowClosedEventArgs>(RadInvoicePopup_Closed);
            invoicingPopup.Content = RadInvoicePopup;
            invoicingPopup.ShowDialog();
        }
        /// <summary>
        /// event handler for calculating total amounts
        /// </summary>
        private void ValueChanged(object sender, RoutedEventArgs e)
        {
            // Recalculates the tax and extended price labels from the text boxes; when the price
            // text does not parse, nothing changes.
            decimal newNum = new decimal(0);
            if (decimal.TryParse(PriceTxt.Text, out newNum))
            {
                App.myGlobals.logger.LogStatus("Invoicing - Value Changed");
                decimal? quantity = null;
                decimal? price = null;
                // A quantity of a lone "." is cleared to empty, so no calculation runs until a
                // digit is typed.
                if (QuantityTxt.Text.Contains(".") && QuantityTxt.Text.Length == 1)
                {
                    QuantityTxt.Text = "";
                }
                if (!string.IsNullOrWhiteSpace(QuantityTxt.Text))
                {
                    decimal newQuanNum = new decimal(0);
                    // A quantity that does not parse leaves quantity null, and the labels keep
                    // their old values.
                    if (decimal.TryParse(QuantityTxt.Text, out newQuanNum))
                    {
                        quantity = newQuanNum;
                    }
                }

                // The price already passed TryParse above, so this conversion succeeds.
                if (PriceTxt.Text.Length != 0)
                    price = Convert.ToDecimal(PriceTxt.Text);

                // Each rate is applied and rounded separately, then summed. Example: price 12.50,
                // quantity 3, rates 0.06 and 0.01 give 2.25 and 0.375, which rounds to 0.38, for a
                // tax of 2.63 and an extended price of 37.50.
                if (quantity.HasValue && price.HasValue)
                {
                    decimal taxRateCalculated = 0;
                    foreach (decimal rate in taxRate)
                    {
                        taxRateCalculated += decimal.Round(rate * price.Value * quantity.Value, 2);
                    }

                   

                    decimal calcExtPrice = quantity.Value * price.Value;//the extended price = total amount 

                    // A total of zero or less is shown as 0; rounding again changes nothing, since
                    // every term was already rounded to two places.
                    if(taxRateCalculated>0)
                    {
                        taxRateCalculated = decimal.Round(taxRateCalculated, 2);
                    }
                    else{
                        taxRateCalculated =0;
                    }
                        

                    // The labels use currency formatting; DoneBtn_Click reads taxLabel back after
                    // removing '$'.
                    taxLabel.Content = taxRateCalculated.ToString("C");
                    ExtPriceLbl.Content = calcExtPrice.ToString("C");
                }
            }
        }

        /// <summary>
        /// event handler for done button click 
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void DoneBtn_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogStatus("Invoicing - DoneBtnClick");
            Validator validation = new Validator();
            // On a validation failure the popup stays open; the quantity message appears only when
            // the quantity is not numeric, otherwise the method returns silently.
            validation.Validate(invoiceLineGrid);
            if (!validation.IsValid)
            {
                decimal num = new decimal(0);
                if (!decimal.TryParse(QuantityTxt.Text, out num))
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "\r\n" +
                                  "Please enter a numeric value for Quantity.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                }
                return;
            }
            decimal priceAmount = new decimal(0);
            // A price that does not parse also returns silently, leaving the popup open.
            if (!decimal.TryParse(PriceTxt.Text, out priceAmount))
            {
                return;
            }

            // The popup is closed before the fields are read; its controls belong to this page and
            // keep their values after the window closes.
            wasDoneClicked = true;
            invoicingPopup.Close();

            // Recomputes taxLabel from the current text so the tax parsed below matches the
            // quantity and price being saved.
            ValueChanged(sender, e);
            if (wasDoneClicked == true && wasGridDoubleClicked == true)
            {

                App.myGlobals.logger.LogStatus("Invoicing - Updating Grid - was double clicked");
                InvoiceLineItem editLineItem = pendingLineItem;
                // Reads the tax back from the label text, for example "$2.63" becomes "2.63"; a
                // null label gives "0".
                string taxString = (taxLabel.Content ?? (decimal)0).ToString();
                taxString = taxString.Replace('$', ' ').Trim();
                editLineItem.SalesTax = Convert.ToDecimal(taxString);
                var quantityValue = Convert.ToDecimal(QuantityTxt.Text);
                var priceValue = Convert.ToDecimal(PriceTxt.Text);
                decimal temptax = 0;
                foreach (decimal rate in taxRate)
                {
                    temptax += rate * (quantityValue * priceValue);
                }
                var amount = quantityValue * priceValue;

                // As in ValueChanged, the stored amount is quantity times price, with tax kept
                // separately in SalesTax.
                editLineItem.TotalAmount = amount;


                // Name, Units and Description all come from the selected fee item; Description is
                // always the fee name, while the user's text goes into Identification.
                editLineItem.Name = ((FeeDefinition)ItemComboBox.SelectedItem).FeeName;
                editLineItem.Quantity = Convert.ToDecimal(QuantityTxt.Text);
                string priceString = PriceTxt.Text.ToString();
                priceString = priceString.Replace('$', ' ').Trim();
                editLineItem.Price = Convert.ToDecimal(priceString);
                editLineItem.Units = ((FeeDefinition)ItemComboBox.SelectedItem).Units;
                editLineItem.ACCAbbreviation = (ACCAbbreviation)GrainComboBox.SelectedItem;
                // Remembers the grain so the next new line opens with it preselected.
                acc = (ACCAbbreviation)GrainComboBox.SelectedItem;
                editLineItem.FeeDefinition = (FeeDefinition)ItemComboBox.SelectedItem;
                editLineItem.Description = editLineItem.FeeDefinition.FeeName;

                // When editing a row whose identification was "(3) Lot A", the text is saved as
                // shown; otherwise "(3) " is prefixed, where 3 is the quantity text.
                if (editing)
                {
                    editLineItem.Identification = DescriptionTxt.Text;
                }
                else
                {
                    editLineItem.Identification = "(" + QuantityTxt.Text + ") " + DescriptionTxt.Text;
                }

            }
            else
            {
                // Any exception while building a new line is only logged; no line is added, but
                // the popup is already closed and the inputs are still cleared below.
                try
                {
                    App.myGlobals.logger.LogStatus("Invoicing - Updating Grid - not double clicked");
                    InvoiceLineItem lineItem = new InvoiceLineItem();
                    string taxString = (taxLabel.Content ?? (decimal)0).ToString();
                    taxString = taxString.Replace('$', ' ').Trim();
                    lineItem.SalesTax = Convert.ToDecimal(taxString);
                    var quantityValue = Convert.ToDecimal(QuantityTxt.Text);
                    var priceValue = Convert.ToDecimal(PriceTxt.Text);
                    decimal temptax = 0;
                    foreach (decimal rate in taxRate)
                    {
                        temptax += rate * (quantityValue * priceValue);
                    }
                    var amount = quantityValue * priceValue;

                    lineItem.TotalAmount = amount;
                    lineItem.Name = ((FeeDefinition)ItemComboBox.SelectedItem).FeeName;
                    lineItem.Quantity = Convert.ToDecimal(QuantityTxt.Text);
                    string priceString = PriceTxt.Text.ToString();
                    priceString = priceString.Replace('$', ' ').Trim();
                    lineItem.Price = Convert.ToDecimal(priceString);
                    lineItem.Units = ((FeeDefinition)ItemComboBox.SelectedItem).Units;
                    lineItem.ACCAbbreviation = (ACCAbbreviation)GrainComboBox.SelectedItem;
                    acc = (ACCAbbreviation)GrainComboBox.SelectedItem;
                    lineItem.FeeDefinition = (FeeDefinition)ItemComboBox.SelectedItem;
                    lineItem.Description = lineItem.FeeDefinition.FeeName;

                    lineItem.Identification = "(" + QuantityTxt.Text + ") " + DescriptionTxt.Text;
                    // Only the append branch adds to the list; the edit branch changed
                    // pendingLineItem in place.
                    pendingInvoiceLines.Add(lineItem);
                }
                catch (Exception ex)
                {
                    App.myGlobals.logger.LogError("Invoicing - DoneBtnClick" + ex.ToString());
                }
            }
            // Both branches end here: the grid is rebound, the description is remembered for the
            // next line, the inputs are cleared and focus returns to Add Item.
            PopulateGrid();
            this.previousDescription = DescriptionTxt.Text;
            taxLabel.Content = null;
            ExtPriceLbl.Content = "";
            PriceTxt.Text = null;
            QuantityTxt.Text = "";
            DescriptionTxt.Text = "";
            GrainComboBox.SelectedItem = null;
            ItemComboBox.SelectedItem = null;
            AddItemBtn.Focus();

        }

        /// <summary>
        /// event handler for selection change in the item combo box
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void ItemComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            App.myGlobals.logger.LogStatus("Invoicing - ItemBox Selection changed");

            // Looks up the fee by the combo's selected id; SingleOrDefault throws if two fees
            // share that id, and no selection converts to id 0.
            FeeDefinition feeDef =
            (App.myGlobals.feeList.Where(x => x.FeeDefinitionId == Convert.ToInt32(ItemComboBox.SelectedValue))
                           .SingleOrDefault());

            if (feeDef != null)
            {
                // An item shown as "Freight" forces a quantity of 1.
                if (ItemComboBox.Text == "Freight")
                {
                    QuantityTxt.Text = "1";
                }
                // The price is always reset to the fee's Amount, replacing any price typed before
                // this selection.
                this.PriceTxt.Text = "" + feeDef.Amount;
                // A new empty list, so rates from the previously chosen item never carry over.
                taxRate = new List<decimal>();
                // No tax lookup for units "TE", or for units "MI" when the company id is 4; the
                // empty list then makes the tax 0.
                if ((feeDef.Units != "TE") && !(feeDef.Units == "MI" && App.myGlobals.currentCompanyConfig.InspectionCompanyId == 4))
                {
                    try
                    {
                        // Only the first matching branch runs. A company in IA uses the service
                        // point's SalesTax value; one in SD passes the selected customer's
                        // Customer.Password value; company id 7 uses the service point only when
                        // the customer's state is IA. An IA company with no service point selected
                        // falls through to the later tests.
                        if (App.myGlobals.currentCompanyConfig.FullAddress.State == "IA" && ServicePointComboBox.SelectedItem != null)
                        {
                            taxRate = App.WCFClient.GetTaxRate("IA", ((ServicePoint)this.ServicePointComboBox.SelectedItem).SalesTax,
                                                                      App.myGlobals.session.ActiveSessionId);

                        }
                        else if (App.myGlobals.currentCompanyConfig.FullAddress.State == "SD" && CustomerComboBox.SelectedItem != null)
                        {
                            taxRate = App.WCFClient.GetTaxRate("SD", ((CustomerConfig)this.CustomerComboBox.SelectedItem).Customer.Password,
                                                                      App.myGlobals.session.ActiveSessionId);

                        }
                        else if (App.myGlobals.currentCompanyConfig.InspectionCompanyId == 7 && CustomerComboBox.SelectedItem != null)
                        {
                            if (((CustomerConfig)this.CustomerComboBox.SelectedItem).FullAddress.State == "IA" && ServicePointComboBox.SelectedItem != null)
                            {
                                taxRate = App.WCFClient.GetTaxRate("IA", ((ServicePoint)this.ServicePointComboBox.SelectedItem).SalesTax,
                                                                          App.myGlobals.session.ActiveSessionId);
                            }
                        }
                    }
                    catch
                    {
                        // On a failed call taxRate stays the empty list, so the line is priced
                        // with tax 0.
                        RadWindow.Alert(new DialogParameters() { Content = "Network connection was lost -- Could not get sales tax rate.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    }
                }
                // Refreshes the labels using the new price and rates.
                ValueChanged(sender, e);
            }

        }

        /// <summary>
        /// populate the grid with the line items for the invoice
        /// </summary>
        public void PopulateGrid()
        {
            // The same list instance is reassigned; a List<T> raises no change notifications, so
            // Rebind is needed for the grid to show additions and removals.
            InvoiceGrid.ItemsSource = pendingInvoiceLines;
            InvoiceGrid.Rebind();
        }
        /// <summary>
        /// populate the grain and billing items combo boxes
        /// </summary>
        public void PopulateComboBoxes()
        {
            // Grains are copied into a new list and shown sorted by Name.
            List<ACCAbbreviation> comboBoxGrains = new List<ACCAbbreviation>();

            foreach (ACCAbbreviation aa in App.myGlobals.accAbbreviationList)
            {
                comboBoxGrains.Add(aa);
            }
            this.GrainComboBox.ItemsSource = comboBoxGrains.OrderBy(x => x.Name);

            // Only active fees whose Type, trimmed and lower-cased, equals "invoice" can be
            // chosen.
            this.ItemComboBox.ItemsSource =
                App.myGlobals.feeList.Where(x =>
                                        (x.Type.ToLower().Trim() == "invoice" && x.BoolActive == true))
                                        .OrderBy(x => x.FeeName);
        }



        /// <summary>
        /// event handler for grid mouse double click
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void InvoiceGrid_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // A double-click starts as not done and not editing; the row branch below decides the
            // rest.
            wasDoneClicked = false;
            editing = false;

            PopulateComboBoxes();
            // ParentOfType walks up from the clicked element to find the grid row, if the click
            // was inside one.
            UIElement element = e.OriginalSource as UIElement;
            if (element != null)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();
                if (row != null)
                {
                    // A row without an item opens nothing.
                    if (row.Item != null)
                    {
                        InvoiceLineItem currentLine = ((InvoiceLineItem)row.Item);

                        // Edit mode: DoneBtn_Click will update this object instead of appending a
                        // new one.
                        wasGridDoubleClicked = true;
                        pendingLineItem = currentLine;

                        // Order matters: selecting the fee fires ItemComboBox_SelectionChanged,
                        // which resets the price to the fee amount and refetches the rates; the
                        // next line then restores the line's stored price.
                        GrainComboBox.SelectedItem = currentLine.ACCAbbreviation;
                        ItemComboBox.SelectedItem = currentLine.FeeDefinition;
                        PriceTxt.Text = "" + currentLine.Price;
                        QuantityTxt.Text = currentLine.Quantity.ToString();
                        decimal temptax = currentLine.SalesTax;
                        // The labels show the stored tax and amount until a value change
                        // recalculates them.
                        taxLabel.Content = currentLine.SalesTax.ToString("C");
                        ExtPriceLbl.Content = currentLine.TotalAmount.ToString("C");
                        DescriptionTxt.Text = currentLine.Identification;
                        ItemComboBox.Focus();

                        // Editing is set only when the stored identification is not blank, which
                        // keeps Done from adding another "(quantity) " prefix.
                        if (!string.IsNullOrWhiteSpace(DescriptionTxt.Text))
                        {
                            editing = true;
                        }

                        // Opens the popup the same way as AddItemBtn_Click, with a new window
                        // hosting the same panel.
                        RadInvoicePopup.Visibility = Visibility.Visible;
                        invoicingPopup = new RadWindow();


                        invoicingPopup.Height = 291;
                        invoicingPopup.Width = 350;
                        invoicingPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                        invoicingPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;

                        invoicingPopup.Header = "Invoice Line";
                        invoicingPopup.Opened += new RoutedEventHandler(RadInvoicePopup_Opened);
                        invoicingPopup.Activated += new EventHandler(RadInvoicePopup_Activated);


                        invoicingPopup.Closed += new EventHandler<Telerik.Windows.Controls.WindowClosedEventArgs>(RadInvoicePopup_Closed);
                        invoicingPopup.Content = RadInvoicePopup;
                        invoicingPopup.ShowDialog();
                        return;
                    }
                }
                else
                {
                    // A double-click outside any row behaves like the Add Item button, including
                    // the grain preselect and the description prefill.
                    wasDoneClicked = false;
                    wasGridDoubleClicked = false;
                    App.myGlobals.logger.LogStatus("Invoicing - Add item button");

                    PopulateComboBoxes();


                    taxLabel.Content = null;
                    ExtPriceLbl.Content = "";
                    PriceTxt.Text = null;
                    QuantityTxt.Text = "";
                    GrainComboBox.SelectedItem = null;
                    ItemComboBox.SelectedItem = null;

                    if (acc != null)
                    {
                        GrainComboBox.SelectedItem = acc;
                    }
                    if (DescriptionTxt.Text == "")
                    {
                        DescriptionTxt.Text = previousDescription;
                    }
                    ItemComboBox.Focus();
                    App.myGlobals.logger.LogStatus("Invoicing - Open invoice popup");

                    RadInvoicePopup.Visibility = Visibility.Visible;
                    invoicingPopup = new RadWindow();

                    invoicingPopup.Height = 291;
                    invoicingPopup.Width = 350;
                    invoicingPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                    invoicingPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;

                    invoicingPopup.Header = "Invoice Line";
                    invoicingPopup.Opened += new RoutedEventHandler(RadInvoicePopup_Opened);
                    invoicingPopup.Activated += new EventHandler(RadInvoicePopup_Activated);

                    invoicingPopup.Closed += new EventHandler<Telerik.Windows.Controls.WindowClosedEventArgs>(RadInvoicePopup_Closed);
                    invoicingPopup.Content = RadInvoicePopup;
                    invoicingPopup.ShowDialog();
                }
            }
        }


        /// <summary>
        /// event handler for closing the invoicing controls page
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void RadInvoicePopup_Closed(object sender, Telerik.Windows.Controls.WindowClosedEventArgs e)
        {
            // Detaching the panel lets the next RadWindow take it as content; the controls and
            // their values stay on this page.
            invoicingPopup.Content = null;
        }


        /// <summary>
        /// event handler for delete button click
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void DeleteBtn_Click(object sender, RoutedEventArgs e)
        {
            // Removes every selected row from the pending list and then rebinds; nothing has been
            // saved, so nothing is deleted on the service.
            foreach (InvoiceLineItem item in InvoiceGrid.SelectedItems)
            {
                pendingInvoiceLines.Remove(item);
            }
            PopulateGrid();
        }

        /// <summary>
        /// on keyup populate the customer list with matches
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void CustomerListKeyUp(object sender, RoutedEventArgs e)
        {
            // Runs only for keyups from the combo's editable TextBox.
            TextBox textBox = e.OriginalSource as TextBox;
            if (textBox != null)
            {
                var searchText = CustomerComboBox.Text;

                // Skips empty text, text equal to the last search, and Up and Down keys, so
                // arrowing through the open list does not restart the search.
                if (searchText != null && searchText.Length >= 1 && searchText != previousSearchText && ((KeyEventArgs)e).Key != Key.Down && ((KeyEventArgs)e).Key != Key.Up)
                {
                    previousSearchText = searchText;
                    try
                    {
                        var allList = App.myGlobals.customerList;
                        // Case-insensitive match: number starts with the text, or name or location
                        // contains it; sorted by Name. For "12", number 123 and name "A12 Farm"
                        // both match.
                        var configList = allList.Where(c => (c.Number != null && c.Number.ToString().ToUpper().StartsWith(searchText.ToUpper())) || ((c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper())) || (c.Location != null && c.Location.ToUpper().Contains(searchText.ToUpper())))).Select(c => c).OrderBy(x => x.Name);


                        if (configList.Count() > 0)
                        {
                            // An exact number match is preferred; otherwise the first match by
                            // Name is selected.
                            CustomerConfig cc =
                                    configList
                                    .Where(x => x.Number.ToString().ToUpper().Equals(searchText.ToUpper()))
                                    .FirstOrDefault();
                            if (cc == null)
                            {
                                this.CustomerComboBox.SelectedItem = configList.FirstOrDefault();
                            }
                            else
                            {
                                this.CustomerComboBox.SelectedItem = cc;
                            }
                        }

                        // Puts back the typed text, which changing SelectedItem can replace, keeps
                        // the list open and moves the caret to the end so typing continues.
                        this.CustomerComboBox.Text = searchText;
                        this.CustomerComboBox.IsDropDownOpen = true;
                        textBox.SelectionLength = 0;
                        textBox.CaretIndex = searchText.Length;
                    }
                    catch (NullReferenceException fnre)
                    {

                        // A null reference during matching empties the customer list instead of
                        // surfacing the error.
                        this.CustomerComboBox.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + fnre);

                    }
                }
            }
        }


        /// <summary>
        /// event handler for date lost focus 
        /// currently unused
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void InvoiceDatePicker_LostFocus(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// event handler to hack in the grid height
        /// </summary>
        /// <param name="sender"> who sent the message </param>
        /// <param name="e"> the event info </param>
        private void GridHeightHack(object sender, RoutedEventArgs e)
        {
            // arbitrary numbers determined in emperical gridHeightStudy gui
            this.InvoiceGrid.MaxHeight = App.myGlobals.contentHeight - 124;
            // Max and min are the same, so the grid height is fixed at the content height less
            // 124.
            this.InvoiceGrid.MinHeight = App.myGlobals.contentHeight - 124;
        }

        /// <summary>
        /// Repeats the SelectionChanged lookup whenever the item box loses focus, so the price is
        /// reset to the fee amount and the rates are fetched again, replacing any price typed
        /// before focus left the box.
        /// </summary>
        private void ItemComboBox_LostFocus(object sender, RoutedEventArgs e)
        {
            App.myGlobals.logger.LogStatus("Invoicing - ItemComboBox lostfocus");

            FeeDefinition feeDef =
              (App.myGlobals.feeList.Where(x => x.FeeDefinitionId == Convert.ToInt32(ItemComboBox.SelectedValue))
                             .SingleOrDefault());

            if (feeDef != null)
            {
                if (ItemComboBox.Text == "Freight")
                {
                    QuantityTxt.Text = "1";
                }
                // Same price fill as in ItemComboBox_SelectionChanged.
                this.PriceTxt.Text = feeDef.Amount.ToString();
                taxRate = new List<decimal>();

                // Same lookup as in ItemComboBox_SelectionChanged, with the same handling of a
                // service failure.
                if ((feeDef.Units != "TE") && !(feeDef.Units == "MI" && App.myGlobals.currentCompanyConfig.InspectionCompanyId == 4))
                {
                    try
                    {
                        if (App.myGlobals.currentCompanyConfig.FullAddress.State == "IA" && (ServicePointComboBox.SelectedItem != null))
                        {
                            taxRate = App.WCFClient.GetTaxRate("IA", ((ServicePoint)this.ServicePointComboBox.SelectedItem).SalesTax,
                                                                      App.myGlobals.session.ActiveSessionId);

                        }
                        else if (App.myGlobals.currentCompanyConfig.FullAddress.State == "SD" && CustomerComboBox.SelectedItem != null)
                        {
                            taxRate = App.WCFClient.GetTaxRate("SD", ((CustomerConfig)this.CustomerComboBox.SelectedItem).Customer.Password,
                                                                      App.myGlobals.session.ActiveSessionId);

                        }
                        else if (App.myGlobals.currentCompanyConfig.InspectionCompanyId == 7 && CustomerComboBox.SelectedItem != null)
                        {
                            if (((CustomerConfig)this.CustomerComboBox.SelectedItem).FullAddress.State == "IA" && ServicePointComboBox.SelectedItem != null)
                            {
                                taxRate = App.WCFClient.GetTaxRate("IA", ((ServicePoint)this.ServicePointComboBox.SelectedItem).SalesTax,
                                                                          App.myGlobals.session.ActiveSessionId);
                            }
                        }
                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters() { Content = "Network connection was lost -- Could not get sales tax rate.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    }
                }
                // Refreshes the labels using the new price and rates.
                ValueChanged(sender, e);
            }
        }



        /// <summary>
        /// Focus goes to the item box both when the window opens and each time it is activated.
        /// </summary>
        private void RadInvoicePopup_Opened(object sender, RoutedEventArgs e)
        {
            ItemComboBox.Focus();
        }

        private void RadInvoicePopup_Activated(object sender, EventArgs e)
        {
            ItemComboBox.Focus();
        }

        private void CloseBtn_Click(object sender, RoutedEventArgs e)
        {
            // Closes without adding or changing a line; the Closed handler then detaches the
            // panel.
            invoicingPopup.Close();
        }

        private void CustomerComboBox_LostFocus(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Grain search needs at least 2 characters and, like the customer search, skips repeated
        /// text and Up and Down keys.
        /// </summary>
        private void GrainComboBox_KeyUp(object sender, System.Windows.Input.KeyEventArgs e)
        {
            TextBox textBox = e.OriginalSource as TextBox;
            if (textBox != null)
            {
                var searchText = GrainComboBox.Text;

                if (searchText != null && searchText.Length >= 2 && searchText != this.previousSearchTextGrain && e.Key != Key.Down && e.Key != Key.Up)
                {
                    this.previousSearchTextGrain = searchText;
                    try
                    {
                        var allList = App.myGlobals.accAbbreviationList;
                        // Compares the search text with the start of the abbreviation or name,
                        // ignoring case. Values shorter than the text fall to a Contains test that
                        // cannot match longer text, so this acts as a prefix match; "co" matches
                        // the name "CORN".
                        var configList =
                            allList.Where(a =>
                                (a.Abbreviation != null && a.Abbreviation.Length >= searchText.Length ?
                                a.Abbreviation.ToUpper().Substring(0, searchText.Length).Contains(searchText.ToUpper()) :
                                a.Abbreviation.Contains(searchText)) ||
                                ((a.Name != null && a.Name.ToUpper().Length >= searchText.Length) ?
                                a.Name.ToUpper().Substring(0, searchText.Length).Contains(searchText.ToUpper()) :
                                a.Name.ToUpper().Contains(searchText)))
                                .Select(a => a)
                                .OrderBy(x => x.Name);
                        if (configList.Count() > 0)
                        {
                            // An exact abbreviation match, ignoring case, is preferred over the
                            // first match by Name.
                            if (configList.Where(x => x.Abbreviation.ToLower() == searchText.ToLower()).FirstOrDefault() != null)
                            {
                                this.GrainComboBox.SelectedItem =
                                    configList
                                    .Where(x => x.Abbreviation.ToUpper() == searchText.ToUpper())
                                    .FirstOrDefault();
                            }
                            else
                            {
                                this.GrainComboBox.SelectedItem = configList.FirstOrDefault();
                            }
                        }

                        // Restores the typed text and caret after the selection change, as in
                        // CustomerListKeyUp.
                        this.GrainComboBox.Text = searchText;
                        this.GrainComboBox.IsDropDownOpen = true;
                        textBox.SelectionLength = 0;
                        textBox.CaretIndex = searchText.Length;
                    }
                    catch (NullReferenceException fnre)
                    {

                        // A null reference during matching empties the grain list and is logged as
                        // a warning.
                        this.GrainComboBox.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Invoicing.xaml.cs: " + fnre);

                    }
                }
            }
            else
            {
                // Reached when the keyup came from something other than the editable TextBox.
                MessageBox.Show("Error keyup received but could not find the sender object.");
                App.myGlobals.logger.LogWarning("Invoicing.xaml.cs: GrainComboBoxKeyUp(): Error: keyup received but could not find the sender object");
            }

        }

        private void GrainComboBox_GotFocus(object sender, RoutedEventArgs e)
        {
            // The grain list opens as soon as the box gets focus.
            this.GrainComboBox.IsDropDownOpen = true;
        }

        private void GrainComboBox_LostFocus(object sender, RoutedEventArgs e)
        {
            // After leaving the box it shows the selected grain's Name, and that text is stored as
            // the last search so coming back does not search again.
            var selectedValue = (ACCAbbreviation)GrainComboBox.SelectedItem;

            if (selectedValue != null)
            {
                this.GrainComboBox.Text = selectedValue.Name;
            }
            this.previousSearchTextGrain = this.GrainComboBox.Text;
        }

        private void DeleteBtn_GotFocus_1(object sender, RoutedEventArgs e)
        {
            // Closes the customer list, which CustomerListKeyUp leaves open, when the Delete
            // button gets focus.
            this.CustomerComboBox.IsDropDownOpen = false;
        }
    }
}
