/*
 * Runs a page for creating or editing one customer together with its customer config; everything
 * it reads and writes lives on the shared App.myGlobals object rather than in page fields. The
 * constructor decides whether the config is new, binds the form to the globals and translates
 * stored one- and two-letter preference codes into combo box selections. Saving calls isValid
 * first, maps the selections back to codes, and then makes two service calls: one for the customer
 * and one for the config. It then re-fetches the customer and swaps the refreshed config into the
 * shared customerList. Delete asks for confirmation and, once the service call succeeds, removes
 * every list entry for that customer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using System.Windows.Controls;
using Telerik.Windows.Data;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using POCO_Entities;
using System.ServiceModel;
using System.Text.RegularExpressions;
using System.Windows.Media;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Customers.xaml
    /// </summary>
    public partial class Customers : Page
    {

        public const string
            MatchEmailPattern =
                @"^([a-zA-Z0-9_\.\-\'])+\@(([a-zA-Z0-9\-])+\.)+([a-zA-Z0-9]{2,4})+$";

        /// <summary>
        /// Set only in the constructor; it decides whether the number box can be edited and whether
        /// a number may collide with an existing customer.
        /// </summary>
        public bool isNewCustomer;

        /// <summary>
        /// The config passed in becomes the page's working state, so every other member of this
        /// page reads and writes App.myGlobals.currentCustomerConfig instead of a field.
        /// </summary>
        public Customers(CustomerConfig CustConfig)
        {
            App.myGlobals.currentCustomerConfig = CustConfig;

            InitializeComponent();

            try
            {
                // A config counts as new when either its CustomerId is 0 or it has no Customer
                // object attached, so a config with an id but no loaded customer is also treated
                // as new.
                if (App.myGlobals.currentCustomerConfig.CustomerId == 0 ||
                    App.myGlobals.currentCustomerConfig.Customer == null)  // need new customer object
                {
                    // A new customer's suggested number is one above the highest in the loaded
                    // list. If the highest is 120, the new customer gets 121. On an empty list Max
                    // returns null, so the number box starts empty and must be filled in.
                    App.myGlobals.currentCustomerConfig.Number =
                        App.myGlobals.customerList.Max(n => n.Number) + 1;
                    // The new customer is tied to the inspection company of the currently selected
                    // company config.
                    App.myGlobals.currentCustomerConfig.Customer = new Customer();
                    App.myGlobals.currentCustomerConfig.Customer.InspectionCompany =
                        App.myGlobals.currentCompanyConfig.InspectionCompany;
                    isNewCustomer = true;
                }
            }
            catch
            {
                // Any exception while preparing a new customer sends the user back to Home.
                // Because of the early return, the data context and the combo box items below are
                // never set up in that case.
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source =
                    new Uri("/ContentPages/Home.xaml", UriKind.Relative);
                return;
            }

            // An existing customer's number cannot be edited, which is why the duplicate-number
            // checks only run for new customers.
            if (isNewCustomer == false)
                number.IsEnabled = false;

            // Bindings in the XAML resolve their paths from the globals object, so edits flow
            // straight into currentCustomerConfig and its Customer.
            customerGrid.DataContext = App.myGlobals;

            //populate the results list box
            ResultsList.Items.Add("None");
            ResultsList.Items.Add("Email");
            ResultsList.Items.Add("Fax");
            ResultsList.Items.Add("Email and Fax");

            // setup statement results combo box
            StatementResultsComboBox.Items.Add("Printed");
            StatementResultsComboBox.Items.Add("Email");
            StatementResultsComboBox.Items.Add("Printed and Email");

            // The item strings added above must match these selections and the reverse mapping in
            // Button_Save exactly. Stored "E", "F" and "EF" select their items, and any other
            // non-null code selects "None"; a null code leaves nothing selected.
            if (App.myGlobals.currentCustomerConfig.Customer.PreferredResults != null)
            {
                switch (App.myGlobals.currentCustomerConfig.Customer.PreferredResults)
                {
                    case "E":
                        ResultsList.SelectedValue = "Email";
                        break;

                    case "F":
                        ResultsList.SelectedValue = "Fax";
                        break;

                    case "EF":
                        ResultsList.SelectedValue = "Email and Fax";
                        break;

                    default:
                        ResultsList.SelectedValue = "None";
                        break;
                }
            }
            // Only "P", "E" and "PE" are recognised here. A null or any other code leaves the
            // statement combo box with no selection, and Button_Save then keeps the stored value
            // unchanged.
            if (App.myGlobals.currentCustomerConfig.Customer.PreferredStatementResults != null)
            {
                switch (App.myGlobals.currentCustomerConfig.Customer.PreferredStatementResults)
                {
                    case "P":
                        StatementResultsComboBox.SelectedValue = "Printed";
                        break;

                    case "E":
                        StatementResultsComboBox.SelectedValue = "Email";
                        break;

                    case "PE":
                        StatementResultsComboBox.SelectedValue = "Printed and Email";
                        break;

                }
            }
        }

        #region Save, Clear, Close Button Methods
        /// <summary>
        /// Checks that required user input is present.
        /// </summary>
        /// <returns></returns>
        protected bool isValid()
        {
            // Validation runs in two phases. In the first phase every failing required field turns
            // red and may raise its own alert, so several alerts can appear at once, and retVal
            // records the failure. In the second phase the phone, fax, email and number checks
            // return false at the first failure.
            bool retVal = true;

            // Borders are reset to the normal color first, so fields corrected since the last
            // attempt lose their red highlight.
            ResultsList.BorderBrush = 
                (SolidColorBrush)new BrushConverter().ConvertFrom("#FF83A5D2");
            faxFee.BorderBrush = 
                (SolidColorBrush)new BrushConverter().ConvertFrom("#FF83A5D2");
            name.BorderBrush =
                (SolidColorBrush)new BrushConverter().ConvertFrom("#FF83A5D2");
            state.BorderBrush =
                (SolidColorBrush)new BrushConverter().ConvertFrom("#FF83A5D2");
            city.BorderBrush =
                (SolidColorBrush)new BrushConverter().ConvertFrom("#FF83A5D2");

            // Name is only highlighted, with no alert. Whitespace-only text passes this check
            // because it uses IsNullOrEmpty rather than IsNullOrWhiteSpace.
            if (string.IsNullOrEmpty(name.Text))
            {
                retVal = false;
                name.BorderBrush =
                    (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
            }

            // State must be present and at most two characters after trimming, so " TX " passes
            // and "Tex" fails.
            if (string.IsNullOrWhiteSpace(state.Text))
            {
                retVal = false;
                state.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please enter a two letter abbreviation for State.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
            }
            else if (state.Text.Trim().Length > 2)
            {
                retVal = false;
                state.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please use the two letter abbreviation for State.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
            }

            if (string.IsNullOrWhiteSpace(city.Text))
            {
                retVal = false;
                city.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please enter a City.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
            }
            // The location fields are checked with IsNullOrEmpty, so a single space passes. The
            // location state gets the same two-character limit as the customer state.
            if (string.IsNullOrEmpty(locationName.Text))
            {
                retVal = false;
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please enter a Location Name",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
                locationName.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
            }
            if(string.IsNullOrEmpty(locationCity.Text))
            {
                retVal = false;
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please enter a Location City",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
                locationCity.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
            }
            if (string.IsNullOrEmpty(locationState.Text))
            {
                retVal = false;
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please enter a Location State",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
                locationState.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
            }
            else if (locationState.Text.Trim().Length > 2)
            {
                retVal = false;
                locationState.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please use the two letter abbreviation for Location State.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
            }

            // An empty fax fee is allowed. Text that is not a decimal only turns red, with no
            // alert.
            if (!string.IsNullOrEmpty(faxFee.Text))
            {
                decimal tryFax = 0;
                if (!decimal.TryParse(faxFee.Text, out tryFax))
                {
                    retVal = false;
                    faxFee.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
                }
            }

            // The phone and fax fields are accepted if double.TryParse accepts them under the
            // current culture. "5551234567" passes, but "555-123-4567" or "(555) 123 4567" fail.
            if (!string.IsNullOrWhiteSpace(phone.Text))
            {
                double tryPhone;
                bool p1 = double.TryParse(phone.Text, out tryPhone);
                if (!p1)
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Phone Number 1 must only contain numbers.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                    return false;
                }
            }

            if (!string.IsNullOrWhiteSpace(phone2.Text))
            {
                double tryPhone;
                bool p2 = double.TryParse(phone2.Text, out tryPhone);
                if (!p2)
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Phone Number 2 must only contain numbers.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                    return false;
                }
            }

            if (!string.IsNullOrWhiteSpace(fax.Text))
            {
                double tryFax;
                bool f = double.TryParse(fax.Text, out tryFax);
                if (!f)
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Fax Number must only contain numbers.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                    return false;
                }
            }
            if (!string.IsNullOrWhiteSpace(resultsFax.Text))
            {
                double tryFax;
                bool r = double.TryParse(resultsFax.Text, out tryFax);
                if (!r)
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Results Fax Number must only contain numbers.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                    return false;
                }
            }
            if (!string.IsNullOrWhiteSpace(email.Text))
            {
                string[] emails = email.Text.Split(','); // multiple emails split by comma

                foreach (string e in emails)
                {
                    if (string.IsNullOrWhiteSpace(e))
                        continue;
                    // The first address that fails stops the whole validation; the three email
                    // loops below behave the same way for their fields.
                    if (!Regex.IsMatch(e.Trim(), MatchEmailPattern))
                    {
                        RadWindow.Alert(new DialogParameters()
                        {
                            Content =
                                @"Make sure all emails are valid and separated by commas. " + "\r\n" +
                                       e + " is not a valid email address",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner,
                        });
                        return false;
                    }
                }
            }
            if (!string.IsNullOrWhiteSpace(certEmailAddress.Text))
            {
                string[] emails = certEmailAddress.Text.Split(','); // multiple emails split by comma

                foreach (string e in emails)
                {
                    if (string.IsNullOrWhiteSpace(e))
                        continue;
                    if (!Regex.IsMatch(e.Trim(), MatchEmailPattern))
                    {
                        RadWindow.Alert(new DialogParameters()
                        {
                            Content =
                                @"Make sure certificate are valid and separated by commas. " + "\r\n" +
                                       e + " is not a valid email address",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner,
                        });
                        return false;
                    }
                }
            }
            if (!string.IsNullOrWhiteSpace(resultsEmail.Text))
            {
                string[] emails = resultsEmail.Text.Split(','); // multiple emails split by comma

                foreach (string e in emails)
                {
                    if (string.IsNullOrWhiteSpace(e))
                        continue;
                    if (!Regex.IsMatch(e.Trim(), MatchEmailPattern))
                    {
                        RadWindow.Alert(new DialogParameters()
                        {
                            Content =
                                @"Make sure all results emails are valid and separated by commas. " + "\r\n" +
                                       e + " is not a valid email address",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner,
                        });
                        return false;
                    }
                }
            }
            if (!string.IsNullOrWhiteSpace(statementEmail.Text))
            {
                string[] emails = statementEmail.Text.Split(','); // multiple emails split by comma

                foreach (string e in emails)
                {
                    if (string.IsNullOrWhiteSpace(e))
                        continue;
                    if (!Regex.IsMatch(e.Trim(), MatchEmailPattern))
                    {
                        RadWindow.Alert(new DialogParameters()
                        {
                            Content =
                             @"Make sure all statement emails are valid and separated by commas. " + "\r\n" +
                                    e + " is not a valid email address",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner,
                        });
                        return false;
                    }
                }
            }
            // The number is required for both new and existing customers. The disabled box still
            // carries the bound number when editing.
            if (!string.IsNullOrWhiteSpace(number.Text))
            {
                int tryNumber = 0;
                bool isNumber = Int32.TryParse(number.Text, out tryNumber);

                // If parsing fails tryNumber stays 0, so the duplicate lookup then searches for
                // number 0 before the not-a-number alert is reached.
                var cust = (from x in App.myGlobals.customerList
                            where x.Number == tryNumber
                            select x).FirstOrDefault();
                if (cust != null && isNewCustomer) //editing existing customer don't need to check this
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content =
                            @"A customer with that number already exists, please enter another number.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                    number.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
                    return false;
                }
                // Unlike the duplicate check, the parse check applies when editing an existing
                // customer too.
                if (!isNumber)
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content =
                            @"Please make sure customer number is actually a number.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                    return false;
                }
            }
            else
            {
                // An empty number box fails here even if every earlier check passed; this is the
                // case for a new customer created from an empty list.
                RadWindow.Alert(new DialogParameters()
                {
                    Content = "Please fill in a customer number.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                });
                return false;
            }
            // Reaching this line means every check with an early return passed, so the result is
            // whatever the first phase recorded.
            return retVal;
        }

        /// <summary>
        /// The order matters. Preferences are mapped back to codes, navigation properties are
        /// detached, and the customer is saved to obtain its id. That id is put on the config, and
        /// the config is stripped and saved. Finally the customer is re-fetched, the old list entry
        /// is removed and the fresh config is added back to the list.
        /// </summary>
        private void Button_Save(object sender, RoutedEventArgs e)
        {
            // Nothing is mapped or sent unless validation passes; the alerts raised by isValid are
            // the only feedback.
            if (isValid())
            {
                //Since combobox's can't have a sub datasource, we'll have to manually do this.
                if (ResultsList.SelectedValue != null)
                {
                    switch (ResultsList.SelectedValue.ToString())
                    {
                        case "Email":
                            App.myGlobals.currentCustomerConfig.Customer.PreferredResults = "E";
                            break;

                        case "Fax":
                            App.myGlobals.currentCustomerConfig.Customer.PreferredResults = "F";
                            break;

                        case "Email and Fax":
                            App.myGlobals.currentCustomerConfig.Customer.PreferredResults = "EF";
                            break;

                        // "None" and any unrecognised selection store an empty string rather than
                        // null. That empty string then selects "None" again when the page is
                        // reopened.
                        default:
                            App.myGlobals.currentCustomerConfig.Customer.PreferredResults = "";
                            break;
                    }
                }

                // sets up the config statement results for UI
                if (StatementResultsComboBox.SelectedValue != null)
                {
                    // With no default branch, a selection outside these three leaves
                    // PreferredStatementResults as it was.
                    switch (StatementResultsComboBox.SelectedValue.ToString())
                    {
                        case "Printed":
                            App.myGlobals.currentCustomerConfig.Customer.PreferredStatementResults = "P";
                            break;

                        case "Email":
                            App.myGlobals.currentCustomerConfig.Customer.PreferredStatementResults = "E";
                            break;

                        case "Printed and Email":
                            App.myGlobals.currentCustomerConfig.Customer.PreferredStatementResults = "PE";
                            break;
                    }
                }

                // this corrects a bug that comes up when the text is not changed but the focus changes to another field
                App.myGlobals.currentCustomerConfig.Customer.StatementEmail = statementEmail.Text;

                //these lines are needed to take a graph and disassemble it so it can be updated to the DB
                App.myGlobals.currentCustomerConfig.Customer.InspectionCompany = null;
                // These navigation properties stay null on the working customer if the save below
                // fails.
                App.myGlobals.currentCustomerConfig.Customer.CustomerConfigs = null;
                App.myGlobals.currentCustomerConfig.Customer.Invoices = null;

                // saveCustomer returns the customer's database id, which a new customer needs
                // before its config can reference it.
                int custID = 0;
                try
                {
                    custID = App.WCFClient.saveCustomer(
                        App.myGlobals.currentCustomerConfig.Customer,
                        App.myGlobals.session.ActiveSessionId);
                }
                catch
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = @"Network connection was lost -- Customer Not Saved.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                    return;
                }
                // The config must carry the customer id before it is saved, or a new config would
                // not point at the customer just created.
                App.myGlobals.currentCustomerConfig.CustomerId = custID;

                //Remove the old record for this Customer Config
                var cc = new CustomerConfig();
                // The search compares by CustomerConfigId. If several entries share the id, the
                // last one found is the one replaced later.
                foreach (var conf in App.myGlobals.customerList)
                {
                    if (conf.CustomerConfigId == App.myGlobals.currentCustomerConfig.CustomerConfigId)
                    {
                        cc = conf;
                    }
                }
                //these lines are needed to take a graph and disassemble it so it can be updated to the DB
                var savedCustomer = App.myGlobals.currentCustomerConfig.Customer;
                // The customer object is held in savedCustomer so it can be reattached if the
                // config save fails.
                App.myGlobals.currentCustomerConfig.Inspections = null;
                App.myGlobals.currentCustomerConfig.LocationInspections = null;
                App.myGlobals.currentCustomerConfig.Customer = null;
                App.myGlobals.currentCustomerConfig.CustomerConfigOld = null;
                App.myGlobals.currentCustomerConfig.CustomerConfigNew = null;

                //update concatenation of location fields
                var custConfig = App.myGlobals.currentCustomerConfig;
                // The location string is rebuilt from the three location fields, with the state
                // trimmed. For example, "Plant A", "Austin" and "TX " become "Plant A - Austin,
                // TX".
                if (custConfig.Location != null && locationName.Text == null)
                    custConfig.Location = location.Text;
                else
                    custConfig.Location = locationName.Text + " - " + locationCity.Text + ", " + locationState.Text.Trim();

                // The config save, the customer re-fetch and the list update share one try block,
                // so a failure in any of them shows the same alert and leaves the list untouched.
                try
                {
                    // save the currentCustomerConfigs DB object to get a PK to foreign key it to the Customer config
                    var cCResult = App.WCFClient.saveCustomerConfig(
                        App.myGlobals.currentCustomerConfig,
                        App.myGlobals.session.ActiveSessionId);

                    // need to get metadata again
                    cCResult.Customer = App.WCFClient.getCustomer(
                        App.myGlobals.currentCustomerConfig.CustomerId,
                        App.myGlobals.session.ActiveSessionId);

                    //make the new local object the same as the one on the DB 
                    App.myGlobals.currentCustomerConfig = cCResult;

                    // The old entry is removed before the refreshed config is added, so the list
                    // does not hold two entries for the same config.
                    if (cc != null)
                    {
                        App.myGlobals.customerList.Remove(cc);
                    }

                    //Add the new record for this Customer Config to the collection
                    App.myGlobals.customerList.Add(cCResult);

                    // On success the page leaves for the customer list; on failure it stays open
                    // so the user can retry.
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source =
                                new Uri("/ContentPages/CustomerList.xaml", UriKind.Relative);
                }
                catch
                {
                    // The customer is reattached with the id returned by the first save. A retry
                    // therefore updates that customer instead of creating a second one.
                    savedCustomer.CustomerId = custID;
                    App.myGlobals.currentCustomerConfig.Customer = savedCustomer;
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Network connection was lost -- Customer Not Saved.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                }
            }
        }

        /// <summary>
        /// Clearing only drops the form's binding, so the fields go blank. currentCustomerConfig
        /// and the combo box items are left as they are.
        /// </summary>
        private void Button_Clear(object sender, RoutedEventArgs e)
        {
            customerGrid.DataContext = null;
        }

        /// <summary>
        /// Close goes to Home without saving, while BackBtn_Click goes to the customer list.
        /// Unsaved edits already pushed into the bound config remain in the globals.
        /// </summary>
        private void Button_Close(object sender, RoutedEventArgs e)
        {
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source =
                new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }
        #endregion

        #region Textbox Methods
        //Auto construct location field
        private void locationName_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Each of the three location handlers rebuilds the same preview string. Unlike
            // Button_Save, the state is not trimmed here, so the preview can show trailing spaces
            // the saved value will not have.
            location.Text = locationName.Text + " - " + locationCity.Text + ", " + locationState.Text;
        }

        private void locationCity_TextChanged(object sender, TextChangedEventArgs e)
        {
            location.Text = locationName.Text + " - " + locationCity.Text + ", " + locationState.Text;
        }

        private void locationState_TextChanged(object sender, TextChangedEventArgs e)
        {
            location.Text = locationName.Text + " - " + locationCity.Text + ", " + locationState.Text;
        }
        #endregion

        /// <summary>
        /// Also called directly by OnConfirmDelete with null arguments, which is possible because
        /// neither argument is read.
        /// </summary>
        private void BackBtn_Click(object sender, RoutedEventArgs e)
        {
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source =
                    new Uri("/ContentPages/CustomerList.xaml", UriKind.Relative);
        }

        private void Button_Delete(object sender, RoutedEventArgs e)
        {
            // The confirm dialog returns at once; the actual delete happens in OnConfirmDelete
            // when the dialog closes.
            RadWindow.Confirm(
                new DialogParameters()
                {
                    Header = "Confirm Delete",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    Closed = this.OnConfirmDelete,
                    Content = @"Are you sure you want to permanently delete this Customer?",
                    IconContent = "",
                    OkButtonContent = "Yes",
                    CancelButtonContent = "No",
                });
        }

        void OnConfirmDelete(object sender, WindowClosedEventArgs e)
        {
            // DialogResult is a nullable bool, so only the Yes button proceeds; No or closing the
            // dialog does nothing.
            if (e.DialogResult == true)
            {
                try
                {
                    App.WCFClient.deleteCustomer(
                        App.myGlobals.currentCustomerConfig.CustomerId,
                        App.myGlobals.session.ActiveSessionId);

                    // Every config for this customer is removed from the list, not just the
                    // current one. ToList materialises the matches so the list is not changed
                    // while the query over it is still being enumerated.
                    var cc = (from x in App.myGlobals.customerList
                              where x.CustomerId == App.myGlobals.currentCustomerConfig.CustomerId
                              select x).ToList();
                    foreach (var conf in cc)
                    {
                        App.myGlobals.customerList.Remove(conf);
                    }
                    // The page only navigates away after the service call succeeds and the local
                    // list has been updated.
                    BackBtn_Click(null, null);
                }
                catch(Exception ex)
                {
                    // The full exception is logged, while the user only sees a generic retry
                    // message.
                    App.myGlobals.logger.LogError("Error deleting customer: " + ex.ToString());
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "There was an error deleting this customer, please try again later.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });
                }
            }
        }

        /// <summary>
        /// Gives early duplicate-number feedback as soon as the box loses focus; isValid repeats
        /// the same check at save time.
        /// </summary>
        private void number_LostFocus(object sender, RoutedEventArgs e)
        {
            bool isNumber;
            if (isNewCustomer)
            {
                // Clearing the local value removes a red border left by an earlier check, so the
                // border falls back to its style or default.
                number.ClearValue(TextBox.BorderBrushProperty);
                int tryNumber = 0;
                // Text that is not a number is silently ignored here; isValid reports that case
                // when the user saves.
                isNumber = Int32.TryParse(number.Text, out tryNumber);
                if (isNumber)
                {
                    var cust = (from x in App.myGlobals.customerList
                                where x.Number == tryNumber
                                select x).FirstOrDefault();
                    // Any existing entry with the same number triggers the alert. For example, if
                    // customer 121 exists, typing 121 turns the box red.
                    if (cust != null)
                    {
                        RadWindow.Alert(new DialogParameters()
                        {
                            Content =
                                @"A customer with that number already exists, please enter another number.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner,
                        });
                        number.BorderBrush = (SolidColorBrush)new BrushConverter().ConvertFrom("#FF0000");
                    }
                }
            }
        }
    }
}
