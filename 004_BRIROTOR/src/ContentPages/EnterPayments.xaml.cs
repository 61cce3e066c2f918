/*
 * Lets a user pick a customer, see their address and the totals for the current statement period,
 * and post a check payment for them. Data comes from and goes to the WCF client on App, with the
 * session id passed on every call. The page shares state with the rest of the program through
 * App.myGlobals: the company config supplies the last statement date, customerList feeds the
 * search box, and currentCustomerConfig is set when a customer is chosen and read when a payment
 * is posted. A customer is picked by typing in the combo box; leaving the box loads totals and the
 * grid; posting saves the payment and customer and then resets the form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using System.Windows.Controls.Primitives;
using POCO_Entities;
using Telerik.Windows.Controls;



namespace BRIROTOR.ContentPages
{
    /// <summary>
    /// Interaction logic for EnterPayments.xaml
    /// </summary>
    public partial class EnterPayments : System.Windows.Controls.Page
    {
        /// <summary>
        /// Start of the statement period, filled in by the constructor and used with endDate to
        /// bound the invoices and payments totalled when the customer box loses focus.
        /// </summary>
        public DateTime startDate;
        /// <summary>
        /// Taken once, when the page is built, so records dated after that moment are not in the
        /// totals until a new page is made.
        /// </summary>
        public DateTime endDate = DateTime.Now;
        /// <summary>
        /// Last text the search ran for, so a key that leaves the text unchanged does not run the
        /// search again.
        /// </summary>
        private string previousCustomerSearch = "";
        public EnterPayments()
        {
            // The controls must exist before the combo box source and data context below are set.
            InitializeComponent();
            // With no statement yet, the period starts at the time the page is built.
            if (App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement == null)
            {
                this.startDate = DateTime.Now;
            }
            else
            {
                startDate = App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement.Value;
                // Drops the time of day, then moves one day on, so the period starts at midnight
                // of the day after the last statement; a statement at 3:15 PM on day 10 gives a
                // start of 00:00 on day 11.
                startDate = new DateTime(startDate.Year, startDate.Month, startDate.Day);
                startDate = startDate.AddDays(1);
            }

            // Items are sorted by name for display; the search in CustomerListKeyUp reads
            // customerList directly, in its own order.
            CustomerComboBox.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            // The context is the object held at construction; later changes to the global field
            // point it elsewhere but do not update this DataContext.
            DataContext = App.myGlobals.currentCustomerConfig;

        }

        private void CheckAmtTxtBox_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Enter moves focus to the post button instead of acting in the amount box, and
            // marking it handled stops further handling of that key.
            if (e.Key == Key.Return)
            {
                this.PostPaymentBtn.Focus();
                e.Handled = true;
            }
        }

        private void PostPaymentBtn_Click(object sender, RoutedEventArgs e)
        {
            // A blank amount skips this parse check; if it gets past the validators below,
            // Convert.ToDecimal on it throws and ends in the catch's alert.
            if (!string.IsNullOrWhiteSpace(CheckAmtTxtBox.Text))
            {
                Decimal num = 0;

                if (!Decimal.TryParse(CheckAmtTxtBox.Text, out num))
                {
                    RadWindow.Alert(new DialogParameters { Content = "Please enter a numeric value. \r\nOnly whole numbers or two decimal places allowed. Example: 0 or 0.00", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    // After the alert the box is given non-numeric text and the validator is run
                    // on it; if the validator reports it invalid, the box is cleared and posting
                    // stops.
                    CheckAmtTxtBox.Text = "a";
                    Validator valdate = new Validator();
                    valdate.Validate(CheckAmtTxtBox);

                    if (!valdate.IsValid)
                    {
                        CheckAmtTxtBox.Text = "";
                        return;
                    }
                }
            }

            //Check to make sure the check date is not later than today
            if (CheckDatePicker.SelectedDate != null)
                if (CheckDatePicker.SelectedDate > DateTime.Today)
                {
                    // Today's date passes, since it equals DateTime.Today; tomorrow or later is
                    // cleared and posting stops.
                    RadWindow.Alert(new DialogParameters { Content = "Payments can not be posted past today 12:00 AM.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    CheckDatePicker.SelectedDate = null;
                    return;
                }

            //Checks to see if any values on the form are in error
            Validator validator = new Validator();
            // Runs the form's validation over the whole grid; any control in error stops the post
            // before anything is sent.
            validator.Validate(this.enterPaymentGrid);
            if (!validator.IsValid)
            {
                return;
            }


            //Attempts to save the payment to the DB.
            try
            {
                Payment payment = new Payment();
                payment.CheckNumber = CheckNumTxtBox.Text;

                // A zero amount is allowed only if the amount box passes its own validation.
                if (Convert.ToDecimal(CheckAmtTxtBox.Text) == 0)
                {
                    Validator valdate = new Validator();
                    valdate.Validate(CheckAmtTxtBox);

                    if (!valdate.IsValid)
                    {
                        return;
                    }
                }

                payment.Amount = Convert.ToDecimal(CheckAmtTxtBox.Text);
                // Customer is left null on the payment that is sent; the customer is saved by its
                // own call below.
                payment.Customer = App.myGlobals.currentCustomerConfig.Customer;
                payment.Customer = null;

                // The picked date is saved. DisplayDate is used only when no date was picked.
                payment.Date = CheckDatePicker.SelectedDate ?? CheckDatePicker.DisplayDate;
                // New payments are always posted as not void.
                payment.BoolVoid = false;

                // The payment is saved before the customer; if this call throws, the customer save
                // and the reset are skipped.
                App.WCFClient.savePayment(payment, App.myGlobals.session.ActiveSessionId);
                // These related objects and collections are cleared on the shared global customer
                // before it is sent, and they stay null there afterwards for any other code that
                // reads it.
                App.myGlobals.currentCustomerConfig.Customer.InspectionCompany = null;
                App.myGlobals.currentCustomerConfig.Customer.CustomerConfigs = null;
                App.myGlobals.currentCustomerConfig.Customer.Invoices = null;
                App.myGlobals.currentCustomerConfig.Customer.Payments = null;
                App.WCFClient.saveCustomer(App.myGlobals.currentCustomerConfig.Customer, App.myGlobals.session.ActiveSessionId);

                // Reset after a successful save: the address is hidden, the grid emptied, the
                // amount set to 0 and focus returned to the customer box for the next entry.
                addressPanel.Visibility = System.Windows.Visibility.Hidden;
                AddressLbl.Content = "";
                Address2Lbl.Content = "";
                Address3Lbl.Content = "";
                PaymentGrid.ItemsSource = null;
                PaymentGrid.Rebind();
                CheckNumTxtBox.Text = "";
                CheckAmtTxtBox.Text = "0";
                CustomerComboBox.SelectedValue = null;
                CustomerComboBox.Focus();
            }
            catch (Exception ex)
            {
                // Any failure in saving or resetting the form is reported to the user, and the
                // form keeps what was entered.
                ex.ToString();
                App.myGlobals.logger.LogWarning("EnterPayments.xaml.cs: PostPaymentBtn_Click(): " + ex);
                RadWindow.Alert(new DialogParameters { Content = "The payment could not be posted. Please check the values and try again.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
            }
        }



        //Changes the display and all the info in the payment grid.
        private void CustomerComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Stores the selection, or null when the selection is cleared, as the customer the
            // rest of the program works with.
            var cust = (CustomerConfig)CustomerComboBox.SelectedItem;
            App.myGlobals.currentCustomerConfig = cust;
            if (cust != null)
            {
                addressPanel.Visibility = System.Windows.Visibility.Visible;
                // Each address line is hidden when blank so an empty line takes no visible text;
                // the city line is always shown.
                AddressLbl.Content = cust.FullAddress.Address;
                //this hides the first address line if it is empty(NULL).
                if (this.AddressLbl.Content == null || string.IsNullOrWhiteSpace(this.AddressLbl.Content.ToString()))
                {
                    AddressLbl.Visibility = Visibility.Hidden;
                }
                else
                {
                    AddressLbl.Visibility = Visibility.Visible;
                }


                Address2Lbl.Content = cust.FullAddress.Address2;
                if (this.Address2Lbl.Content != null)
                {
                    if (string.IsNullOrWhiteSpace(this.Address2Lbl.Content.ToString()))
                    {
                        Address2Lbl.Visibility = Visibility.Hidden;
                    }
                    else
                    {
                        Address2Lbl.Visibility = Visibility.Visible;
                    }
                }
                else
                {
                    Address2Lbl.Visibility = Visibility.Hidden;
                }

                // Builds the last line as "City, State Zip"; totals and the grid are not loaded
                // here but when the box loses focus.
                Address3Lbl.Content = cust.FullAddress.City + ", " + cust.FullAddress.State + " " + cust.FullAddress.Zip;
            }

        }

        //This method populates the grids.
        //It takes in 1. startdate and 2. enddate - the dates that bound the payments shown
        //and 3. customerId - the id of the customer the user selected.
        public void PopulateGrid(DateTime startdate, DateTime enddate, int customerId)
        {
            // Payments come back for one customer within the given dates; startdate and enddate
            // are passed through as they are.
            var payments = App.WCFClient.getAllPaymentsbyCustomerandDateRange(customerId, startdate, enddate, App.myGlobals.session.ActiveSessionId);
            List<PaymentHistoryData> pays = new List<PaymentHistoryData>();
            pays.Clear();
            decimal balance = 0;

            foreach (var p in payments)
            {
                var pay = new PaymentHistoryData();
                pay.payment = p;
                // Each payment is matched to the first entry in customerList with the same
                // CustomerId; a payment with no match gets no row in the grid.
                foreach (var custConfig in App.myGlobals.customerList)
                {
                    if (p != null && custConfig != null && custConfig.Customer != null && p.CustomerId == custConfig.Customer.CustomerId)
                    {
                        pay.custConfig = custConfig;
                        pay.CustNumber = custConfig.Number ?? 0;
                        // Links the returned payment object to the cached customer.
                        p.Customer = custConfig.Customer;
                        pay.Name = custConfig.Name;
                        // A payment without a date shows none, and one without an amount counts
                        // as 0, as in the payment history.
                        pay.Date = p.Date;
                        pay.Check = p.CheckNumber;
                        pay.Amount = p.Amount ?? 0;
                        pays.Add(pay);
                        balance += p.Amount ?? 0;
                        break;
                    }
                }
            }

            // Rows are shown oldest first; Rebind refreshes the grid with the new source.
            this.PaymentGrid.ItemsSource = pays.OrderBy(x => x.Date);
            this.PaymentGrid.Rebind();
        }

        private void CheckDatePicker_LostFocus(object sender, RoutedEventArgs e)
        {
            // If either date is null the comparison is false and nothing happens, so an empty
            // picker or a company with no statement yet passes.
            if (CheckDatePicker.SelectedDate < App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement)
            {
                RadWindow.Alert(new DialogParameters { Content = "Payments can only be entered after the date of the last statement", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                // Replaces the date with the day after the last statement, keeping that
                // statement's time of day.
                CheckDatePicker.SelectedDate = App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement.Value.AddDays(1);
            }
        }



        private void customerList_GotFocus(object sender, RoutedEventArgs e)
        {
            // Only focus landing in the combo box's text box opens the drop-down.
            if (e.OriginalSource is TextBox)
            {
                TextBox s = e.OriginalSource as TextBox;
                if (s != null) //Check's to see if the sender object is not null.
                {
                    CustomerComboBox.IsDropDownOpen = true;
                }
            }
        }

        //The method activates anytime a key is pressed remember to check if null whaen modify.
        private void CustomerListKeyUp(object sender, System.Windows.Input.KeyEventArgs e)
        {
            TextBox s = e.OriginalSource as TextBox;
            if (s != null) //Check's to see if the sender object is not null.
            {
                //Get the text from the RadComboBox
                string searchText = "";
                searchText = CustomerComboBox.Text;
                // Runs only for non-empty text that differs from the last search; arrow keys are
                // left out so they can move through the list.
                if (searchText != null && searchText.Length >= 1 && searchText != this.previousCustomerSearch && //If there is one or no more characters in the search box
                    e.Key != Key.Down && e.Key != Key.Up)                                               //and the seach text has not been changed
                {
                    //Get all of the RadComboBox items that contain the search text.

                    this.previousCustomerSearch = searchText;
                    try
                    {
                        // Matches, case-insensitively, customers whose number starts with the text
                        // or whose name or location contains it; typing "12" matches number 12,
                        // number 120 and any name containing "12".
                        var result = from c in App.myGlobals.customerList.Where(c =>
                                        (c.Number != null && c.Number.ToString().ToUpper().StartsWith(searchText.ToUpper())) ||
                                            (c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper())) ||
                                                (c.Location != null && c.Location.ToUpper().Contains(searchText.ToUpper())))
                                     select c;

                        {
                            if (result.Count() > 0)
                            {
                                // An exact number match wins; otherwise the first match in
                                // customerList order is selected.
                                var customerFullMatch = result.Where(x => x.Number.ToString().ToUpper().Equals(searchText.ToUpper())).FirstOrDefault();
                                if (customerFullMatch == null)
                                {
                                    this.CustomerComboBox.SelectedItem = result.FirstOrDefault();
                                }
                                else
                                {
                                    this.CustomerComboBox.SelectedItem = customerFullMatch;
                                }
                            }
                            // These steps run even with no match, so the typed text stays and the
                            // drop-down stays open.
                            CustomerComboBox.Text = searchText;            //Re-adds the search text since the prev statement changes it
                            CustomerComboBox.IsDropDownOpen = true;        //force the combo box drop down to open
                            s.SelectionLength = 0;                         //Keeps the text from being highlighted (problem when forcing the drop down open
                            s.CaretIndex = searchText.Length;              //keeps the carot index at the end of the search text. It tends to move under
                        }
                    }
                    catch (NullReferenceException nre)
                    {
                        // A null reference during the search leaves the combo box with no items.
                        CustomerComboBox.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + nre);
                    }
                }

            }
            else
            {
                // Reached when the key came from anything other than a TextBox.
                MessageBox.Show("Error keyup received but could not find the sender object.");
                App.myGlobals.logger.LogWarning("Certificate.xaml.cs: CustomerListKeyUp(): Error: keyup received but could not find the sender object");
            }

        }

        private void CustomerComboBox_LostFocus(object sender, RoutedEventArgs e)
        {
            if (CustomerComboBox.SelectedItem != null)
            {
                CustomerConfig cust = CustomerComboBox.SelectedItem as CustomerConfig;
                // The cast result is used here before the null check below.
                CustomerComboBox.Text = cust.Name;
                App.myGlobals.currentCustomerConfig = cust;
                if (cust != null)
                {
                    addressPanel.Visibility = System.Windows.Visibility.Visible;
                    AddressLbl.Content = cust.FullAddress.Address;
                    //this hides the first address line if it is empty(NULL).
                    if (this.AddressLbl.Content != null)
                    {
                        if (string.IsNullOrWhiteSpace(this.AddressLbl.Content.ToString()))
                        {
                            AddressLbl.Visibility = Visibility.Hidden;
                        }
                        else
                        {
                            AddressLbl.Visibility = Visibility.Visible;
                        }
                    }
                    else
                    {
                        AddressLbl.Visibility = Visibility.Hidden;
                    }


                    Address2Lbl.Content = cust.FullAddress.Address2;
                    if (this.Address2Lbl.Content != null)
                    {
                        if (string.IsNullOrWhiteSpace(this.Address2Lbl.Content.ToString()))
                        {
                            Address2Lbl.Visibility = Visibility.Hidden;
                        }
                        else
                        {
                            Address2Lbl.Visibility = Visibility.Visible;
                        }
                    }
                    else
                    {
                        Address2Lbl.Visibility = Visibility.Hidden;
                    }

                    Address3Lbl.Content = cust.FullAddress.City + ", " + cust.FullAddress.State + " " + cust.FullAddress.Zip;

                }
                try
                {
                    // Charges are the sum of Quantity times Price over every line of every invoice
                    // between startDate and endDate.
                    var invoices = App.WCFClient.getAllInvoicesbyCustomerandDateRange(App.myGlobals.currentCustomerConfig.CustomerId, startDate, endDate,
                        App.myGlobals.session.ActiveSessionId);
                    decimal currentTotalCharges = 0;
                    foreach (var i in invoices)
                    {
                        foreach (var li in i.InvoiceLineItems)
                        {
                            currentTotalCharges += (li.Quantity * li.Price);
                        }
                    }
                    ChargesBlock.Content = currentTotalCharges.ToString("C");

                    // Payments in the same period are summed, with a missing amount counted as 0.
                    var payments = App.WCFClient.getAllPaymentsbyCustomerandDateRange(App.myGlobals.currentCustomerConfig.CustomerId, startDate, endDate,
                        App.myGlobals.session.ActiveSessionId); ;
                    decimal currentTotalPayments = 0;
                    foreach (var p in payments)
                    {
                        currentTotalPayments += p.Amount ?? 0;
                    }
                    PaymentsBlock.Content = currentTotalPayments.ToString("C");

                    List<int> custs = new List<int>();
                    custs.Add(App.myGlobals.currentCustomerConfig.CustomerId);
                    if (App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement != null)
                    {
                    var prevStatement = App.WCFClient.getAllStatementsbyCustomers(App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement.Value,
                        App.myGlobals.currentCompanyConfig.InspectionCompany.DateOfLastStatement.Value, custs, App.myGlobals.session.ActiveSessionId).SingleOrDefault();
                    }
                    // Beginning balance is the customer's stored Balance, or 0 if none.
                    BegginingBalanceBlock.Content = (App.myGlobals.currentCustomerConfig.Customer.Balance ?? 0).ToString("C");
                    // Current balance is that balance plus charges minus payments; a balance of
                    // 100 with 50 of charges and 30 of payments shows 120.
                    CurrentBalanceBlock.Content = ((App.myGlobals.currentCustomerConfig.Customer.Balance ?? 0) + currentTotalCharges - currentTotalPayments).ToString("C");

                    // The grid covers the current calendar month, from day 1 at 00:00 to the last
                    // day at 00:00; for a 30-day month monthEnd is day 30.
                    DateTime sdate = DateTime.Now;
                    DateTime monthStart = new DateTime(sdate.Year, DateTime.Now.Month, 1);
                    DateTime monthEnd = monthStart.AddMonths(1).AddDays(-1);

                    // The grid uses the calendar month, not the statement period used for the
                    // totals above.
                    PopulateGrid(monthStart, monthEnd, cust.CustomerId);
                }
                catch
                {
                    // Any exception in the loading above, not only a network fault, ends here;
                    // values set before it stay on screen.
                    RadWindow.Alert(new DialogParameters { Content = "Network connection was lost -- Could Not Get Customer Information.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                }


            }
        }

        private void CustomerComboBox_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            // Enter moves from the customer box to the check number box rather than being handled
            // by the combo box.
            if (e.Key == Key.Return)
            {
                CheckNumTxtBox.Focus();
                e.Handled = true;
            }
        }
    }
}
