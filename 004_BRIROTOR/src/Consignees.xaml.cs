/*
 * Provides a page for editing one consignee and saving it, together with its results fax setting,
 * through the WCF client. The page works on the shared App.myGlobals state rather than a private
 * copy: the constructor puts the passed consignee into currentConsignee, and Button_Save writes
 * back to currentConsignee, consigneeList and consigneeConfigList. A consignee that already exists
 * and has no InspectionCompanyId puts the page in a global mode, where Page_Loaded locks most
 * fields and Button_Save stores only the per-company results fax config.
 * AddGlobalConsigneeBtn_Click shows a popup grid of global consignees that are not yet in the
 * local list, and a double-click on one of them opens a new page for it.
 */
namespace BRIROTOR
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text.RegularExpressions;
    using System.Windows;
    using System.Windows.Controls;
    using Telerik.Windows.Controls;
    using Telerik.Windows.Controls.GridView;
    using POCO_Entities;

    /// <summary>
    /// Interaction logic for Consignees.xaml
    /// </summary>
    public partial class Consignees : Page
    {
        /// <summary>
        /// Grid rows built from dataList by AddGlobalConsigneeBtn_Click, with emails and the fax
        /// number formatted for display.
        /// </summary>
        public List<ConsigneeSimpleDisplay> displayList;
        /// <summary>
        /// Global consignees not yet in App.myGlobals.consigneeList, each marked editable only when
        /// it has an InspectionCompanyId.
        /// </summary>
        public List<ConsigneeMaintenanceData> dataList;
        /// <summary>
        /// The popup window that hosts RadGlobalConsigneePopup; it is rebuilt each time the global
        /// list is opened and closed by a double-click on a row.
        /// </summary>
        public RadWindow ConsigneePopup;
        /// <summary>
        /// The last result of GetGlobalConsignees; GlobalConsignee_MouseDoubleClick maps a clicked
        /// row's ConId back to its full Consignee through this list.
        /// </summary>
        public List<Consignee> globalConsigneeList;
        /// <summary>
        /// Set once by the constructor; Page_Loaded and Button_Save both branch on it.
        /// </summary>
        public bool isConfiguringGlobalConsignee = false;

        public const string MatchEmailPattern =
                @"^([a-zA-Z0-9_\.\-\'])+\@(([a-zA-Z0-9\-])+\.)+([a-zA-Z0-9]{2,4})+$";

        /// <summary>
        /// A ConsigneeId of 0 means a new consignee; any other value is treated as an existing
        /// record.
        /// </summary>
        public Consignees(Consignee myConsignee)
        {
            //sets the global variable current consignee (used to pass data between pages) with this selected consignee
            App.myGlobals.currentConsignee = myConsignee;
            // This must run before any named control, such as customerGrid or ResultsList, is
            // used.
            this.InitializeComponent();

            // Global mode applies only to a saved consignee that has no inspection company; a new
            // consignee always uses the normal edit path.
            if (myConsignee.ConsigneeId != 0)
            {
                if (!myConsignee.InspectionCompanyId.HasValue)
                {
                    isConfiguringGlobalConsignee = true;
                }
            }

            // The popup content is detached from the page's grid here so that
            // AddGlobalConsigneeBtn_Click can later set it as a RadWindow's content, because a WPF
            // element can have only one parent.
            customerGrid.Children.Remove(RadGlobalConsigneePopup);

            //if no consignee is selected, this will create a new one that is properly setup to save to the database
            if (App.myGlobals.currentConsignee.ConsigneeId == 0)
            {
                // The passed object is replaced with a fresh Consignee tied to the current
                // company, so a new record starts blank and is linked to that company.
                App.myGlobals.currentConsignee = new Consignee();
                App.myGlobals.currentConsignee.InspectionCompany = App.myGlobals.currentCompanyConfig.InspectionCompany;
            }

            // Bindings in customerGrid resolve against App.myGlobals, so the fields show
            // currentConsignee through paths on that object.
            customerGrid.DataContext = App.myGlobals;

            // The three display strings added here are the values Button_Save converts back to the
            // short codes E, F and EF.
            ResultsList.Items.Add("Email");
            ResultsList.Items.Add("Fax");
            ResultsList.Items.Add("Email and Fax");
            // Both the long text and the short code are accepted, so an "EF" stored by Button_Save
            // selects "Email and Fax". A null value leaves nothing selected, and Button_Save then
            // stores "E".
            if (App.myGlobals.currentConsignee.PreferredResults != null)
            {
                switch (App.myGlobals.currentConsignee.PreferredResults)
                {
                    case "Email":
                    case "E":
                        ResultsList.SelectedValue = "Email";
                        break;

                    case "Fax":
                    case "F":
                        ResultsList.SelectedValue = "Fax";
                        break;

                    case "Email and Fax":
                    case "EF":
                        ResultsList.SelectedValue = "Email and Fax";
                        break;

                    default:
                        ResultsList.SelectedValue = "Email";
                        break;
                }
            }

            // The results fax is not a field of the consignee. It is read from the first config
            // whose ConsigneeId matches, and it stays empty when there is none.
            var config = App.myGlobals.consigneeConfigList.Where(x => x.ConsigneeId == App.myGlobals.currentConsignee.ConsigneeId).FirstOrDefault();
            if (config != null)
            {
                resultsFax.Text = config.ResultsFaxNumber;
            }
        }

        //Called when the save button is clicked
        private void Button_Save(object sender, RoutedEventArgs e)
        {
            // Nothing is changed or sent unless every fax and email field passes Valid, which has
            // already shown its own alert on failure.
            if (Valid())
            {
                // In global mode the consignee itself is never saved; only this company's results
                // fax config is updated or created.
                if (isConfiguringGlobalConsignee)
                {
                    var con = App.myGlobals.consigneeConfigList.Where(x => x.ConsigneeId == App.myGlobals.currentConsignee.ConsigneeId).FirstOrDefault();

                    if (con != null)
                    {
                        // update single field in config
                        con.ResultsFaxNumber = resultsFax.Text;
                        // On a service failure the user is alerted and stays on the page. The
                        // in-memory config already holds the new fax number at this point.
                        try
                        {
                            App.WCFClient.SaveConsigneeConfig(con, App.myGlobals.session.ActiveSessionId);
                        }
                        catch
                        {
                            RadWindow.Alert(new DialogParameters
                            {
                                Content = "Internet connection lost - Could not save consignee.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                            return;
                        }
                        // Navigation back to the consignee list happens only after a successful
                        // save.
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/ConsigneeList.xaml", UriKind.Relative);
                    }
                    else
                    {
                        // add new config
                        var newConfig = new ConsigneeConfig();
                        // The new config links the global consignee to the current inspection
                        // company.
                        newConfig.ConsigneeId = App.myGlobals.currentConsignee.ConsigneeId;
                        newConfig.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                        newConfig.ResultsFaxNumber = resultsFax.Text;
                        try
                        {
                            // The service returns the new config's id, which is stored so that
                            // later saves find and update this record.
                            newConfig.ConsigneeConfigId = App.WCFClient.SaveConsigneeConfig(newConfig, App.myGlobals.session.ActiveSessionId);
                        }
                        catch
                        {
                            RadWindow.Alert(new DialogParameters
                            {
                                Content = "Internet connection lost - Could not save consignee.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                            return;
                        }
                        // Both shared lists are updated locally, so the consignee now counts as
                        // one of this company's and the global popup no longer lists it.
                        App.myGlobals.consigneeConfigList.Add(newConfig);
                        App.myGlobals.consigneeList.Add(App.myGlobals.currentConsignee);
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/ConsigneeList.xaml", UriKind.Relative);
                    }
                }
                else
                {
                    // The selection is stored as a short code, for example "Email and Fax" becomes
                    // "EF". No selection falls to the default, "E".
                    switch (Convert.ToString(ResultsList.SelectedValue))
                    {
                        case "Email":
                            App.myGlobals.currentConsignee.PreferredResults = "E";
                            break;

                        case "Fax":
                            App.myGlobals.currentConsignee.PreferredResults = "F";
                            break;

                        case "Email and Fax":
                            App.myGlobals.currentConsignee.PreferredResults = "EF";
                            break;

                        default:
                            App.myGlobals.currentConsignee.PreferredResults = "E";
                            break;
                    }

                    // The consignee is linked to the current company through its id alone, and the
                    // InspectionCompany and Inspections references are cleared before the object
                    // is sent.
                    App.myGlobals.currentConsignee.InspectionCompany = null;
                    App.myGlobals.currentConsignee.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                    App.myGlobals.currentConsignee.Inspections = null;

                    // The service returns a new object, so the old reference is taken out of the
                    // shared list here and the returned one is added after the save.
                    App.myGlobals.consigneeList.Remove(App.myGlobals.currentConsignee);

                    try
                    {
                        // currentConsignee is replaced by the service result, so for a new
                        // consignee its assigned ConsigneeId is available to the config lookup
                        // below.
                        App.myGlobals.currentConsignee = App.WCFClient.saveConsignee(App.myGlobals.currentConsignee, App.myGlobals.session.ActiveSessionId);
                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "Internet connection lost - Could not save Consignee.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                        return;
                    }

                    // The saved consignee is added back only when the call succeeded.
                    App.myGlobals.consigneeList.Add(App.myGlobals.currentConsignee);

                    // The lookup uses the id returned by the save. A new consignee therefore finds
                    // no config and gets one created.
                    var config = App.myGlobals.consigneeConfigList.Where(x => x.ConsigneeId == App.myGlobals.currentConsignee.ConsigneeId).FirstOrDefault();

                    if (config != null)
                    {
                        // update single field in config
                        config.ResultsFaxNumber = resultsFax.Text;

                        // A failure here comes after the consignee itself has been saved. Only the
                        // fax config is missing, and the page stays open.
                        try
                        {
                            App.WCFClient.SaveConsigneeConfig(config, App.myGlobals.session.ActiveSessionId);
                        }
                        catch
                        {
                            RadWindow.Alert(new DialogParameters
                            {
                                Content = "Internet connection lost - Could not save consignee.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                            return;
                        }
                    }
                    else
                    {
                        // add new config
                        var newConfig = new ConsigneeConfig();
                        // This mirrors the global-mode branch, but uses the id returned by the
                        // save.
                        newConfig.ConsigneeId = App.myGlobals.currentConsignee.ConsigneeId;
                        newConfig.InspectionCompanyId = App.myGlobals.currentCompanyConfig.InspectionCompanyId;
                        newConfig.ResultsFaxNumber = resultsFax.Text;

                        try
                        {
                            // The returned id is kept so the locally cached config matches the
                            // stored record.
                            newConfig.ConsigneeConfigId = App.WCFClient.SaveConsigneeConfig(newConfig, App.myGlobals.session.ActiveSessionId);
                        }
                        catch
                        {
                            RadWindow.Alert(new DialogParameters
                            {
                                Content = "Internet connection lost - Could not save consignee.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                            return;
                        }

                        // Unlike the global branch, consigneeList is not touched here because the
                        // saved consignee was already added above.
                        App.myGlobals.consigneeConfigList.Add(newConfig);
                    }

                    // Reached after every step in this branch has succeeded, since each catch
                    // returns first.
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/ConsigneeList.xaml", UriKind.Relative);
                }
            }
        }

        //checks the fax numbers and the email addresses
        //Since the email fields can have multiple items, it checks all of the email addresses
        //It also checks that the list of certificate email addresses is valid
        private Boolean Valid()
        {
            // parsedFax only receives the parse result; the check uses just the success flag, and
            // the number itself is not kept.
            double parsedFax;
            // Empty or whitespace fax fields are allowed. A field with content must parse as a
            // double, so formatted text such as "(555) 123-4567" is rejected.
            if (!String.IsNullOrWhiteSpace(this.fax.Text))
            {
                var check = Double.TryParse(this.fax.Text, out parsedFax);
                if (!check)
                {
                    RadWindow.Alert(new DialogParameters
                    {
                        Content = "Fax Number must only contain numbers.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                    return false;
                }
            }

            // This applies the same rule to the results fax that Button_Save writes into the
            // consignee config.
            if (!String.IsNullOrWhiteSpace(this.resultsFax.Text))
            {
                var check = Double.TryParse(this.resultsFax.Text, out parsedFax);
                if (!check)
                {
                    RadWindow.Alert(new DialogParameters
                    {
                        Content = "Results Fax Number must only contain numbers.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                    });
                    return false;
                }
            }

            if (!String.IsNullOrWhiteSpace(this.email.Text))
            {
                var emails = this.email.Text.Split(',');
                foreach (var e in emails)
                {
                    if (!Regex.IsMatch(e.Trim(), MatchEmailPattern))
                    {
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "Make sure all emails are valid and separated by commas.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                        return false;
                    }
                }
            }

            // The certificate email field is checked the same way, with its own alert text.
            if (!String.IsNullOrWhiteSpace(this.certEmail.Text))
            {
                var emails = this.certEmail.Text.Split(',');
                foreach (var e in emails)
                {
                    if (!Regex.IsMatch(e.Trim(), MatchEmailPattern))
                    {
                        RadWindow.Alert(new DialogParameters
                        {
                            Content = "Make sure all certificate emails are valid and separated by commas.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                        return false;
                    }
                }
            }

            // Reached only when every non-empty field has passed.
            return true;
        }

        //Clears all information on the page
        private void Button_Clear(object sender, RoutedEventArgs e)
        {
            // Unbinding the grid only blanks the controls; currentConsignee and the shared lists
            // keep their values.
            customerGrid.DataContext = null;
        }

        //Called when the X button is clicked, navigates to the home page
        private void Button_Close(object sender, RoutedEventArgs e)
        {
            // The page is left without saving, and any edits already pushed into currentConsignee
            // by bindings remain in memory.
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }
        private void AddGlobalConsigneeBtn_Click(object sender, RoutedEventArgs e)
        {
            // The list is reset first, so a failed call leaves it null and the popup is not shown.
            globalConsigneeList = null;
            try
            {
                globalConsigneeList = App.WCFClient.GetGlobalConsignees(App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Error getting global consignees: " + ex.ToString());
                RadWindow.Alert(new DialogParameters
                {
                    Content = "There was an error getting the global consignees, please try again later.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }

            // The popup is built only when the service call returned a list.
            if (globalConsigneeList != null)
            {
                this.dataList = new List<ConsigneeMaintenanceData>();

                foreach (var t in globalConsigneeList)
                {
                    // Global consignees already in the local consigneeList are left out, so each
                    // can be added only once.
                    if (App.myGlobals.consigneeList.Find(x => x.ConsigneeId == t.ConsigneeId) == null)
                    {
                        ConsigneeMaintenanceData test = new ConsigneeMaintenanceData { consignee = t };
                        // A global consignee, one with no company id, is marked not editable; one
                        // tied to a company is marked editable.
                        if (!t.InspectionCompanyId.HasValue)
                        {
                            test.isEditable = false;
                        }
                        else
                        {
                            test.isEditable = true;
                        }

                        dataList.Add(test);
                    }
                }

                // Each remaining entry becomes a display row; commas in email lists become line
                // breaks so each address shows on its own line.
                displayList = new List<ConsigneeSimpleDisplay>();
                foreach (var x in dataList)
                {
                    var temp = new ConsigneeSimpleDisplay();
                    temp.ConId = x.consignee.ConsigneeId;
                    temp.InspectionCompanyId = x.consignee.InspectionCompanyId;
                    temp.Code = x.consignee.Code;
                    temp.Name = x.consignee.Name;
                    temp.Email = String.IsNullOrWhiteSpace(x.consignee.Email) ? "" : x.consignee.Email.Replace(",", "\r\n");

                    // The fax column comes from this company's config for the consignee, if one
                    // exists and has a value.
                    if (App.myGlobals.consigneeConfigList.Where(z => z.ConsigneeId == x.consignee.ConsigneeId).FirstOrDefault() != null)
                    {
                        var tmpFax = App.myGlobals.consigneeConfigList.Where(z => z.ConsigneeId == x.consignee.ConsigneeId).FirstOrDefault().ResultsFaxNumber;
                        if (!String.IsNullOrWhiteSpace(tmpFax))
                        {
                            double check;
                            var result = Double.TryParse(tmpFax, out check);
                            if (result)
                            {
                                string tmp = tmpFax;
                                // A numeric fax longer than ten characters loses its first
                                // character, for example "15551234567" becomes "5551234567". The
                                // format then gives "(555) 123-4567". Text that does not parse is
                                // shown unchanged.
                                if (tmpFax.Length > 10)
                                {
                                    tmp = tmp.Substring(1, tmp.Length - 1);
                                }
                                temp.Fax = String.Format("{0:(###) ###-####}", Double.Parse(tmp));
                            }
                            else
                            {
                                temp.Fax = tmpFax;
                            }
                        }
                    }

                    temp.PreferredResults = x.consignee.PreferredResults;
                    temp.CertEmail = String.IsNullOrWhiteSpace(x.consignee.CertEmail) ? "" : x.consignee.CertEmail.Replace(",", "\r\n");

                    displayList.Add(temp);
                }

                // Rows are shown sorted by Name.
                GlobalConsigneeGrid.ItemsSource = displayList.OrderBy(x => x.Name);

                // The previous window's content is cleared so RadGlobalConsigneePopup is detached
                // from it before it is placed in the new window.
                if (ConsigneePopup != null)
                {
                    ConsigneePopup.Content = null;
                }
                ConsigneePopup = new RadWindow();
                ConsigneePopup.VerticalAlignment = VerticalAlignment.Center;
                ConsigneePopup.HorizontalAlignment = HorizontalAlignment.Center;
                ConsigneePopup.Header = "Global Consignee Selection";
                // The popup content was removed from the page in the constructor; it is made
                // visible here because it is shown only inside this window.
                RadGlobalConsigneePopup.Visibility = Visibility.Visible;
                ConsigneePopup.Content = RadGlobalConsigneePopup;
                ConsigneePopup.Owner = App.myGlobals.BRIROTORMainWindow;
                ConsigneePopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                // ShowDialog is modal. The window is closed by GlobalConsignee_MouseDoubleClick or
                // by the user.
                ConsigneePopup.ShowDialog();
            }
        }

        /// <summary>
        /// A double-click on a grid row opens the chosen global consignee in a new Consignees page.
        /// </summary>
        private void GlobalConsignee_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // The click may land on a cell's inner element, so the search walks up from
            // OriginalSource to the enclosing GridViewRow. Clicks outside a row are ignored.
            UIElement element = e.OriginalSource as UIElement;
            if (null != element)
            {
                GridViewRow row = element.ParentOfType<GridViewRow>();
                if (null != row && null != row.Item)
                {
                    ConsigneeSimpleDisplay con = (ConsigneeSimpleDisplay)row.Item;
                    // The display row holds only ConId, so the full Consignee is looked up in
                    // globalConsigneeList by id.
                    Consignee cTemp = globalConsigneeList.Where(x => x.ConsigneeId == con.ConId).FirstOrDefault();
                    // Only consignees without a company id open a new page; rows marked editable
                    // do nothing on double-click.
                    if (!cTemp.InspectionCompanyId.HasValue)
                    {
                        App.myGlobals.currentConsignee = cTemp;
                        // The new page's constructor sees a nonzero id and no company id, and so
                        // opens in global mode.
                        App.myGlobals.BRIROTORMainWindow.ContentFrame.Navigate(new Consignees(App.myGlobals.currentConsignee));
                        ConsigneePopup.Close();
                    }
                }
            }
        }

        /// <summary>
        /// In global mode every consignee field is locked except resultsFax, which matches
        /// Button_Save storing only the fax config in that mode.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            if (isConfiguringGlobalConsignee)
            {
                name.IsEnabled = false;
                code.IsEnabled = false;
                email.IsEnabled = false;
                fax.IsEnabled = false;
                certEmail.IsEnabled = false;
                ResultsList.IsEnabled = false;
                username.IsEnabled = false;
                password.IsEnabled = false;
                notes.IsEnabled = false;
            }
        }
    }
}
