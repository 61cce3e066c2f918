/*
 * Handles the moment a factor text box on the certificate page loses focus. The box's trailing
 * name number finds its label (the factor abbreviation) and unit label, and the entered value is
 * validated or passed through depending on the exemption checkbox. Certain factors then open modal
 * Telerik popups: stones, fumonisin, zearalenone, aflatoxin kit, remark, isomer and unit pickers,
 * and unit selection. Results are written into AutoRemarks and the IDW value fields, tracked
 * through the lastAflatoxinRemark fields and testMethodType. All 18 factor panels are then checked
 * for missing units, and the grade is recalculated with CalculateGrade. Any exception in the
 * sequence ends in the same value-error prompt.
 */
namespace BRIROTOR
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Documents;
    using System.Windows.Ink;
    using System.Windows.Input;
    using System.Windows.Media;
    using System.Windows.Media.Animation;
    using POCO_Entities;
    using Telerik.Windows.Controls;
    using Telerik.Windows.Controls.GridView;
    using System.Windows.Interop;
    using System.Windows.Threading;
    using System.Text.RegularExpressions;
    using System.Threading;

    public partial class Certificate : Page
    {
    #region TextBox Events
        /// <summary>
        /// The sender is a factor box named "TextBox&lt;n&gt;", with matching "Label&lt;n&gt;" and
        /// "UnitLbl&lt;n&gt;" elements in FactorsPanel. Steps run in a fixed order: the ODOR Yes/No
        /// early exit, the DON panel toggle, value validation, clearing for a blank label, the
        /// factor popups, the ODOR mapping, the unit check over every panel, and finally the grade
        /// calculation. Each popup uses ShowDialog, so later steps run only after it closes.
        /// </summary>
        private void TextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            // Conversions can throw here: a name without trailing digits, non-numeric text given
            // to Convert.ToDecimal or Convert.ToInt64, or a FindName lookup that returns null.
            // Every such exception lands in the catch block's prompt instead of escaping the event
            // handler.
            try
            {
                // The box is kept in the txtbox field rather than a local. The catch block reads
                // it, and so does the delayed refocus lambda below, which gets whatever the field
                // holds when that lambda runs.
                txtbox = (TextBox)sender;

                //Get the factor name and find the abbreviation in POCO list to check if it requires units
                string pattern = @"(\d+)$";
                // The pattern keeps only the trailing digits, so "TextBox7" yields "7" and label
                // "Label7". A name with no trailing digits gives an empty match value, and
                // Convert.ToInt64 throws FormatException, which ends in the catch prompt.
                Match match = Regex.Match(txtbox.Name, pattern);
                long id = Convert.ToInt64(match.Value);
                TextBlock txtbk = (TextBlock)FactorsPanel.FindName("Label" + id);
                //When ODOR The override is T or F and will change it to 2 or 3
                if (txtbk.Text == "ODOR")
                {
                    // Because && binds tighter than ||, this reads as (non-blank and "Yes") or
                    // (non-blank and "No"). Any other ODOR text falls through to normal
                    // processing.
                    if (!string.IsNullOrWhiteSpace(txtbox.Text) && txtbox.Text == "Yes" || !string.IsNullOrWhiteSpace(txtbox.Text) && txtbox.Text == "No")
                    {
                        Validator vd = new Validator();
                        string saveVal = txtbox.Text;
                        // The Validator is given "1" in place of the Yes/No word so it sees a
                        // number, and then the word is restored. The return skips every later
                        // step, including CalculateGrade.
                        txtbox.Text = "1";
                        vd.Validate(txtbox);
                        txtbox.Text = saveVal;
                        return;
                    }
                }
                // While IDWValueDON is blank, a non-blank DON entry shows the vomitoxin panel and
                // disables Save and SpecialGrades. Once IDWValueDON has a value, every LostFocus
                // on any factor takes the else branch and re-enables those controls.
                if (string.IsNullOrWhiteSpace(this.IDWValueDON))
                {
                    if (!string.IsNullOrWhiteSpace(txtbox.Text) && txtbk.Text == "DON")
                    {
                        //vomitoxin popup
                        this.HotkeyPanel.Visibility = System.Windows.Visibility.Collapsed;
                        this.VomitoxinPanel.Visibility = System.Windows.Visibility.Visible;
                        this.SaveBtn.IsEnabled = false;
                        this.SpecialGrades.IsEnabled = false;
                        // After 700 ms a pool thread puts focus back on the box. The work is sent
                        // through PanTicketNum's Dispatcher because WPF controls may only be
                        // touched on their UI thread. Dispatcher.Invoke blocks the pool thread
                        // until the focus call has run.
                        ThreadPool.QueueUserWorkItem(new WaitCallback((dummy) =>
                        {
                            Thread.Sleep(700);
                            this.PanTicketNum.Dispatcher.Invoke(new System.Action(delegate
                            {
                                txtbox.Focus();
                            }));
                        }));
                        // Marking the routed event as handled stops parent handlers that don't ask
                        // for handled events. The rest of this method still runs.
                        e.Handled = true;
                    }
                }
                else
                {
                    this.SaveBtn.IsEnabled = true;
                    this.SpecialGrades.IsEnabled = true;
                    this.HotkeyPanel.Visibility = System.Windows.Visibility.Visible;
                    this.VomitoxinPanel.Visibility = System.Windows.Visibility.Collapsed;
                }
                //Check value here for a single decimal point and replace it with 0. ONLY for that one case
                if (txtbox.Text.Length == 1 && txtbox.Text.Contains(".") && txtbox.Text != "")
                {
                    txtbox.Text = "0";
                }
                //Exemption checkbox was checked let them pass validation and save exactly what was typed.
                if (exemptionChckBox.IsChecked == true)
                {
                    txtbox = (TextBox)sender;
                    //If they still input the factor and then mistakenly make an extra decimal point.
                    if (txtbox.Text.Contains("..") || txtbox.Text.Contains("...") || txtbox.Text.Contains("...."))
                    {
                        Validator validExtraDecimal = new Validator();
                        validExtraDecimal.Validate(txtbox);
                        if (!validExtraDecimal.IsValid)
                        {
                            return;
                        }
                    }
                    if (txtbox.Text.Contains("."))
                    {
                        // Convert.ToDecimal followed by ToString normalizes how the number is
                        // written: ".5" becomes "0.5" and "007.25" becomes "7.25". Trailing zeros
                        // such as "5.50" stay, because decimal keeps its scale. Text like "1.2.3"
                        // throws and ends in the catch prompt.
                        decimal decimalPlaces = Convert.ToDecimal(txtbox.Text);
                        txtbox.Text = decimalPlaces.ToString();
                    }

                    // The pattern allows an optional minus, optional digits and an optional
                    // fraction with at least one digit. "12", "-3.5" and even "" match, while
                    // "abc" and "5." do not.
                    pattern = @"^-?\d*(\.\d+)?$";
                    Match numMatch = Regex.Match(txtbox.Text, pattern);
                    if (numMatch.Success)
                    {
                        // Under the exemption, a matching number is kept exactly as typed whether
                        // or not it is at most 9999. The blank check comes before
                        // Convert.ToDecimal, so an empty match is never converted.
                        if (!string.IsNullOrWhiteSpace(txtbox.Text) && Convert.ToDecimal(txtbox.Text) <= 9999)
                        {
                            Validator validExemption = new Validator();
                            string spell = txtbox.Text;
                            txtbox.Text = spell;
                        }
                    }
                    else
                    {
                        // Text that is not a plain number is still run through the Validator under
                        // the exemption. Its IsValid result is not checked here, so processing
                        // continues.
                        Validator validExemptionOutIfValues = new Validator();
                        validExemptionOutIfValues.Validate(txtbox);
                    }
                }
                else
                {
                    string pattern1 = @"(\d+)$";
                    Match match1 = Regex.Match(txtbox.Name, pattern1);
                    long id1 = Convert.ToInt64(match1.Value);
                    // This repeats the label lookup from the top of the method using the same
                    // trailing-number rule, so txtblk1 is the same label as txtbk.
                    TextBlock txtblk1 = (TextBlock)FactorsPanel.FindName("Label" + id1);
                    txtbox = (TextBox)sender;
                    if (!string.IsNullOrWhiteSpace(txtbox.Text))
                    {
                        //Validate checks to make sure the value entered is valid
                        Validator validationsOn = new Validator();
                        // When the Validator rejects a value, FN, FSUB, ZEAR and AFLA values up to
                        // 9999 are still accepted. Validation is re-run with "1" in place of the
                        // value, the text is restored, and valueKept suppresses the prompt. A
                        // non-numeric value for those factors makes Convert.ToDecimal throw into
                        // the catch prompt.
                        validationsOn.Validate(txtbox);
                        if (!validationsOn.IsValid)
                        {
                            bool valueKept = false;
                            if (!string.IsNullOrWhiteSpace(txtbox.Text))
                            {
                                if (txtblk1.Text == "FN" || txtblk1.Text == "FSUB" || txtblk1.Text == "ZEAR" || txtblk1.Text == "AFLA")
                                {
                                    if (!string.IsNullOrWhiteSpace(txtbox.Text) && Convert.ToDecimal(txtbox.Text) <= 9999)
                                    {
                                        Validator validation1Check = new Validator();
                                        string val1 = txtbox.Text;
                                        txtbox.Text = "1";
                                        validationsOn.Validate(txtbox);
                                        txtbox.Text = val1;
                                        valueKept = true;
                                    }
                                }
                            }
                            if (!valueKept)
                            {
                                // The prompt is pre-filled with the rejected text. Both the
                                // "Change value" and "Validation Exemption" choices close through
                                // OnConfirmClosedFactorValidation. The method then carries on with
                                // the steps below.
                                RadWindow.Prompt(new DialogParameters
                                {
                                    Header = "Factor Value Error",
                                    Owner = App.myGlobals.BRIROTORMainWindow,
                                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                                    Closed = OnConfirmClosedFactorValidation,
                                    Content = "Change Value:\r\nEnter a valid # in the text box below. (values <100)\r\n\nValidation Exemption:\r\nApplies the exemption check box. (values >100)\r\n",
                                    DefaultPromptResultValue = txtbox.Text.ToString(),
                                    OkButtonContent = "Change value",
                                    CancelButtonContent = "Validation Exemption",
                                    Theme = new Windows7Theme() // set a theme (optional)
                                });
                            }
                        }
                    }
                }
                string pattern3 = @"(\d+)$";
                Match match3 = Regex.Match(txtbox.Name, pattern3);
                // id24 is the same panel number again. It is used below for the UnitLbl and
                // TextBox lookups of this panel.
                long id24 = Convert.ToInt64(match3.Value);
                TextBlock txtbk24 = (TextBlock)FactorsPanel.FindName("Label" + id24);

                // Once the text is cleared, every factor-specific branch below sees an empty box
                // and does nothing. If both text and label are blank, the final CalculateGrade is
                // skipped as well.
                if (string.IsNullOrWhiteSpace(txtbk24.Text))
                {
                    //this should zero out the textbox value. if the label.Text is null or space it was leaving the factorvalue
                    //qualitative results behind after gridview was ungenerated. This zero's out the factors as the component is removed.
                    txtbox.Text = "";
                }
                //Check if the textbox has a value and then find the selected abbreviation text.
                List<ACCAbbreviation> myList = App.myGlobals.accAbbreviationList;
                // The grain code is matched to its abbreviation without regard to case. If nothing
                // matches, found is null and the stones step is skipped entirely.
                ACCAbbreviation found = myList.Where(x => x.Abbreviation.ToUpper() == grainCode.Text.ToUpper()).FirstOrDefault();
                if (found != null)
                {
                    bool showStonesPopup = false;
                    long accAbbreviationId = found.ACCAbbreviationId;
                    // The stones popup opens only for grain codes whose abbreviation id is in this
                    // fixed set. For any other grain code, a STON value is accepted without it.
                    if (accAbbreviationId == 3 || accAbbreviationId == 4 || accAbbreviationId == 7 || accAbbreviationId == 8 ||
                        accAbbreviationId == 10 || accAbbreviationId == 12 || accAbbreviationId == 86 || accAbbreviationId == 87 ||
                        accAbbreviationId == 88 || accAbbreviationId == 89 || accAbbreviationId == 90 || accAbbreviationId == 91)
                    {
                        showStonesPopup = true;
                    }
                    //Stones
                    if (txtbk24.Text == "STON" && !string.IsNullOrWhiteSpace(txtbox.Text))
                    {
                        if (showStonesPopup)
                        {
                            // Each time, a new RadWindow is built around the same RadStonesPopup
                            // element. Because the window is new, stonesPopup_Closed is attached
                            // only once per window, and ShowDialog blocks until the window closes.
                            stonesPopup = new RadWindow();
                            stonesPopup.VerticalAlignment = VerticalAlignment.Center;
                            stonesPopup.HorizontalAlignment = HorizontalAlignment.Center;
                            stonesPopup.Header = "Stones Data Entry";
                            stonesPopup.Margin = new System.Windows.Thickness(0, 0, 0, 0);
                            RadStonesPopup.Visibility = System.Windows.Visibility.Visible;
                            stonesPopup.Content = RadStonesPopup;
                            stonesPopup.Closed += new EventHandler<WindowClosedEventArgs>(stonesPopup_Closed);
                            stonesPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                            stonesPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                            stonesPopup.ShowDialog();
                        }
                    }
                }
                //Fumonisin
                if (txtbk24.Text == "FUM" && !string.IsNullOrWhiteSpace(txtbox.Text))
                {
                    // The two qualitative and three quantitative fumonisin statements are loaded
                    // into the popup's text blocks. The box is kept in fumonisinTxtBox for the
                    // popup's handlers to use.
                    string txtBoxFUM1 = "Fumonisin equal to or less than 1 ppm.";
                    string txtBoxFUM2 = "Fumonisin exceeds 1 ppm.";
                    string txtBoxFUM3 = "Fumonisin (result rounded to the nearest whole number) ppm.";
                    string txtBoxFUM4 = "Fumonisin (result in tenths) ppm.";
                    string txtBoxFUM5 = "Fumonisin not detected.";

                    txtBlockQualFum1.Text = txtBoxFUM1;
                    txtBlockQualFum2.Text = txtBoxFUM2;

                    txtBlockQuanFum1.Text = txtBoxFUM3;
                    txtBlockQuanFum2.Text = txtBoxFUM4;
                    txtBlockQuanFum3.Text = txtBoxFUM5;

                    fumonisinTxtBox = txtbox;

                    fumPopup = new RadWindow();
                    fumPopup.VerticalAlignment = VerticalAlignment.Center;
                    fumPopup.HorizontalAlignment = HorizontalAlignment.Center;
                    fumPopup.Header = "Certificate Statement - Fumonisin";
                    fumPopup.Margin = new System.Windows.Thickness(0, 0, 0, 0);

                    Rad_FUM_Popup.Visibility = System.Windows.Visibility.Visible;

                    fumPopup.Content = Rad_FUM_Popup;

                    // The company's fumonisin kit threshold is displayed in the popup. This needs
                    // currentCompanyConfig and its InspectionCompany to be loaded.
                    FumKitThresholdTxt.Text = App.myGlobals.currentCompanyConfig.InspectionCompany.FumKitThreshold.ToString();

                    fumPopup.Closed += new EventHandler<WindowClosedEventArgs>(fumPopup_Closed);
                    fumPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                    fumPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                    // With CanClose false, the window's own close button is disabled, so the
                    // dialog has to be ended from its own controls.
                    fumPopup.CanClose = false;
                    fumPopup.ResizeMode = System.Windows.ResizeMode.NoResize;
                    // FUMRadioBtn_Checked is run once with a null sender and null args before the
                    // dialog appears.
                    FUMRadioBtn_Checked(null, null);
                    fumPopup.ShowDialog();
                    // After the dialog returns, the box text is replaced by FumonisinDisplayValue,
                    // whatever value that field holds at that point.
                    fumonisinTxtBox.Text = FumonisinDisplayValue;
                }
                //ZEAR
                if (txtbk24.Text == "ZEAR" && !string.IsNullOrWhiteSpace(txtbox.Text))
                {
                    // In each template, XX takes the typed value and UU takes the unit label text.
                    // With "2" and "ppm", the third template becomes "Zearalenone exceeds 2 ppm."
                    // and the third short value becomes ">2". The short value templates contain no
                    // UU, so the unit replacement leaves them unchanged.
                    string zearTemplate1 = "Zearalenone equal to or less than XX UU.";
                    string zearTemplate2 = "Zearalenone XX UU.";
                    string zearTemplate3 = "Zearalenone exceeds XX UU.";
                    string zearTemplate4 = "Zearalenone does not exceed XX UU.";
                    string txtBoxZEARValue1 = "<=XX";
                    string txtBoxZEARValue2 = "XX";
                    string txtBoxZEARValue3 = ">XX";
                    string txtBoxZEARValue4 = "<XX";

                    // This is the unit label of the same panel. If it is missing, FindName returns
                    // null, and the Text read throws into the catch prompt.
                    TextBlock txtblk2 = (TextBlock)FactorsPanel.FindName("UnitLbl" + id24);

                    var newZEAR1 = zearTemplate1.Replace("XX", txtbox.Text).Replace("UU", txtblk2.Text);
                    var newZEAR2 = zearTemplate2.Replace("XX", txtbox.Text).Replace("UU", txtblk2.Text);
                    var newZEAR3 = zearTemplate3.Replace("XX", txtbox.Text).Replace("UU", txtblk2.Text);
                    var newZEAR4 = zearTemplate4.Replace("XX", txtbox.Text).Replace("UU", txtblk2.Text);

                    var newZEARValue1 = txtBoxZEARValue1.Replace("XX", txtbox.Text).Replace("UU", txtblk2.Text);
                    var newZEARValue2 = txtBoxZEARValue2.Replace("XX", txtbox.Text).Replace("UU", txtblk2.Text);
                    var newZEARValue3 = txtBoxZEARValue3.Replace("XX", txtbox.Text).Replace("UU", txtblk2.Text);
                    var newZEARValue4 = txtBoxZEARValue4.Replace("XX", txtbox.Text).Replace("UU", txtblk2.Text);

                    txtBlockZear1.Text = newZEAR1;
                    txtBlockZear2.Text = newZEAR2;
                    txtBlockZear3.Text = newZEAR3;
                    txtBlockZear4.Text = newZEAR4;

                    // All four full statements and all four IDW short values are stored in fields
                    // before the popup opens, one for each choice the popup offers.
                    txtBoxZEAR1 = newZEAR1;
                    txtBoxZEAR2 = newZEAR2;
                    txtBoxZEAR3 = newZEAR3;
                    txtBoxZEAR4 = newZEAR4;

                    IDWValueZEAR1 = (newZEARValue1);
                    IDWValueZEAR2 = (newZEARValue2);
                    IDWValueZEAR3 = (newZEARValue3);
                    IDWValueZEAR4 = (newZEARValue4);

                    zearPopup = new RadWindow();
                    zearPopup.Height = 286;
                    zearPopup.Width = 432;
                    zearPopup.VerticalAlignment = VerticalAlignment.Center;
                    zearPopup.HorizontalAlignment = HorizontalAlignment.Center;
                    zearPopup.Header = "Certificate Statement - Zearalenone";
                    zearPopup.Margin = new System.Windows.Thickness(0, 0, 0, 0);
                    Rad_ZEAR_Popup.Visibility = System.Windows.Visibility.Visible;
                    zearPopup.Content = Rad_ZEAR_Popup;

                    zearPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                    zearPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                    zearPopup.Closed += new EventHandler<WindowClosedEventArgs>(zearPopup_Closed);
                    zearPopup.CanClose = false;
                    zearPopup.ResizeMode = System.Windows.ResizeMode.NoResize;
                    zearPopup.ShowDialog();
                }
                //Aflatoxin
                if (String.IsNullOrWhiteSpace(lastAflatoxinRemark) && String.IsNullOrWhiteSpace(lastAflatoxinRemarkmgkg) &&  //If == String.Empty then no
                       String.IsNullOrWhiteSpace(lastAflatoxinRemarkppm) && txtbox.IsEnabled)   //preexisting remark was placed in the autoremarks.
                {
                    // This branch only opens the kit and remark popups and writes no remark text.
                    // The remark-building code is in the else-if below, which runs when one of the
                    // three last-remark fields is already set or the box is disabled.
                    if (txtbk24.Text == "AFLA" && !string.IsNullOrWhiteSpace(txtbox.Text))
                    {
                        string aflatoxinKit = null;
                        // If the company config names a kit, that kit is used directly. Otherwise
                        // the kit dialog is shown, and the config value is read again after it
                        // closes. If it is still null, the filter below matches only remarks whose
                        // TestKit is null.
                        if (App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit != null)
                        {
                            KitComboBox.Text = App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit;

                            aflatoxinKit = KitComboBox.Text;
                        }
                        else
                        {
                            aflaKitPopup = new RadWindow();
                            aflaKitPopup.VerticalAlignment = VerticalAlignment.Center;
                            aflaKitPopup.HorizontalAlignment = HorizontalAlignment.Center;
                            aflaKitPopup.Header = "Aflatoxin Kit Selection";
                            RadAflatoxinKitPopup.Visibility = System.Windows.Visibility.Visible;
                            aflaKitPopup.Content = RadAflatoxinKitPopup;
                            aflaKitPopup.Closed += new EventHandler<WindowClosedEventArgs>(aflaKitPopup_Closed);
                            aflaKitPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                            aflaKitPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                            aflaKitPopup.ShowDialog();

                            //handle close event and user selection
                            aflatoxinKit = App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit;
                        }

                        // The grid lists remarks for the chosen kit first, followed by every
                        // remark whose TestMethod is "Optional".
                        List<AflatoxinRemarks> kitRemarks = App.myGlobals.aflatoxinRemarksList.Where(x => x.TestKit == aflatoxinKit).ToList();
                        //The optional remarks are always shown together with the remarks of the selected kit
                        List<AflatoxinRemarks> optionalRemarks = App.myGlobals.aflatoxinRemarksList.Where(x => x.TestMethod == "Optional").ToList();
                        kitRemarks.AddRange(optionalRemarks.ToList()); //Concat all together
                        AflatoxinGrid.ItemsSource = kitRemarks;

                        aflaPopup = new RadWindow();

                        aflaPopup.VerticalAlignment = VerticalAlignment.Center;
                        aflaPopup.HorizontalAlignment = HorizontalAlignment.Center;
                        aflaPopup.Header = "Aflatoxin Certification";
                        RadAflatoxinPopup.Visibility = System.Windows.Visibility.Visible;
                        aflaPopup.Content = RadAflatoxinPopup;
                        aflaPopup.Closed += new EventHandler<WindowClosedEventArgs>(aflaPopup_Closed);
                        aflaPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                        aflaPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                        aflaPopup.CanClose = false;
                        aflaPopup.ResizeMode = System.Windows.ResizeMode.NoResize;
                        // The grid gets focus before ShowDialog, so keyboard input goes to the
                        // remark list when the dialog opens.
                        AflatoxinGrid.Focus();
                        aflaPopup.ShowDialog();
                    }
                }
                else if (txtbk24.Text == "AFLA" && !string.IsNullOrWhiteSpace(txtbox.Text)) //this is designed for running aflatoxin twice in a certificate
                {                                                                        //never leaving the certificate.
                    // If no remark is held in ar, the same kit and remark dialogs run first. If ar
                    // is still null when they return, the ar.FormatString read below throws and
                    // the catch prompt appears.
                    if (ar == null)
                    {
                        string aflatoxinKit = null;
                        if (App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit != null)
                        {
                            KitComboBox.Text = App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit;

                            aflatoxinKit = KitComboBox.Text;
                        }
                        else
                        {
                            aflaKitPopup = new RadWindow();
                            aflaKitPopup.VerticalAlignment = VerticalAlignment.Center;
                            aflaKitPopup.HorizontalAlignment = HorizontalAlignment.Center;
                            aflaKitPopup.Header = "Aflatoxin Kit Selection";
                            RadAflatoxinKitPopup.Visibility = System.Windows.Visibility.Visible;
                            aflaKitPopup.Content = RadAflatoxinKitPopup;
                            aflaKitPopup.Closed += new EventHandler<WindowClosedEventArgs>(aflaKitPopup_Closed);
                            aflaKitPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                            aflaKitPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                            aflaKitPopup.ShowDialog();

                            //handle close event and user selection
                            aflatoxinKit = App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit;
                        }

                        List<AflatoxinRemarks> kitRemarks = App.myGlobals.aflatoxinRemarksList.Where(x => x.TestKit == aflatoxinKit).ToList();
                        List<AflatoxinRemarks> optionalRemarks = App.myGlobals.aflatoxinRemarksList.Where(x => x.TestMethod == "Optional").ToList();
                        kitRemarks.AddRange(optionalRemarks.ToList()); //Concat all together
                        AflatoxinGrid.ItemsSource = kitRemarks;

                        aflaPopup = new RadWindow();

                        aflaPopup.VerticalAlignment = VerticalAlignment.Center;
                        aflaPopup.HorizontalAlignment = HorizontalAlignment.Center;
                        aflaPopup.Header = "Aflatoxin Certification";
                        RadAflatoxinPopup.Visibility = System.Windows.Visibility.Visible;
                        aflaPopup.Content = RadAflatoxinPopup;
                        aflaPopup.Closed += new EventHandler<WindowClosedEventArgs>(aflaPopup_Closed);
                        aflaPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                        aflaPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                        aflaPopup.CanClose = false;
                        aflaPopup.ResizeMode = System.Windows.ResizeMode.NoResize;
                        AflatoxinGrid.Focus();
                        aflaPopup.ShowDialog();
                    }

                    // formatString begins as the raw remark format. autoRemarksString is a
                    // snapshot of the remarks before this pass. Every append branch below rebuilds
                    // from that snapshot, not from edits made earlier in the same pass.
                    var formatString = ar.FormatString.ToString();
                    var autoRemarksString = AutoRemarks.Text.ToString();

                    // Any non-empty IDW format is first stored unchanged. The placeholder steps
                    // that follow may overwrite it.
                    if (ar.IDWFormat != null)
                    {
                        if (ar.IDWFormat != "")
                        {
                            this.IDWValueAFLA = ar.IDWFormat.ToString();
                        }
                    }

                    if (!string.IsNullOrWhiteSpace(ar.IDWFormat))
                    {
                        if (ar.IDWFormat.Contains("ZZ"))
                        {
                            // CalculateGrade runs first so that calculate.FactorDataList holds the
                            // aflatoxin result, whose DisplayValue fills the placeholder. For
                            // example, "<=XX" with a DisplayValue of "20" becomes "<=20". If there
                            // is no aflatoxin entry, tempIF is null and the DisplayValue read
                            // throws into the catch.
                            this.CalculateGrade();

                            InspectionFactorData tempIF = calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                            this.IDWValueAFLA = ar.IDWFormat.Replace("ZZ", tempIF.DisplayValue);

                        }
                        // When the format has neither ZZ nor XX, the branch below puts back the
                        // raw format.
                        if (ar.IDWFormat.Contains("XX"))
                        {
                            this.CalculateGrade();
                            InspectionFactorData tempIF = calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                            this.IDWValueAFLA = ar.IDWFormat.Replace("XX", tempIF.DisplayValue);
                        }
                        else if (!ar.IDWFormat.Contains("ZZ"))
                        {
                            // With neither XX nor ZZ, the IDW value is the raw format.
                            this.IDWValueAFLA = ar.IDWFormat.ToString();
                        }
                    }
                    //The remark placeholders are replaced based on the grid selection
                    if (ar.FormatString.Contains("XX") || ar.FormatString.Contains("ZZ") || ar.FormatString.Contains("YY") || ar.FormatString.Contains("WW") ||
                        ar.FormatString.Contains("TT") || ar.FormatString.Contains("UU"))
                    {
                        //We need to calculate a grade to get the aflatoxin value.
                        if (ar.TestMethod == "Quantitative" && ar.FormatString.Contains("XX"))
                        {
                            // For Quantitative remarks, XX takes the calculated aflatoxin
                            // DisplayValue, not the typed text. If there is no aflatoxin entry,
                            // the format is written with XX still in it.
                            this.CalculateGrade();
                            InspectionFactorData tempIF = calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                            if (tempIF != null)
                            {
                                formatString = ar.FormatString.Replace("XX", tempIF.DisplayValue);
                            }
                            // The previous remark is stored with one leading space, exactly as it
                            // was inserted, so it can be found and swapped. For example, with
                            // remarks "Grade 2. R10" and last remark " R10", a new remark "R15"
                            // gives "Grade 2. R15". If the old remark is not found, the new one is
                            // appended to the snapshot after a space.
                            if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + formatString);
                            }
                            else
                            {
                                AutoRemarks.Text = autoRemarksString.ToString() + " " + formatString.ToString();
                            }
                            // The method name is stored with a leading space. A later "Type"
                            // remark uses it to fill in or swap the method keyword.
                            testMethodType = " " + ar.TestMethod;
                            lastAflatoxinRemark = " " + formatString;
                        }

                        //For our case ar.FormatString.Contains("ZZ") is our Isomer insertion.
                        if (ar.TestMethod == "HPLC" && ar.FormatString.Contains("YY") && ar.FormatString.Contains("ZZ")
                                                                && ar.FormatString.Contains("XX") || ar.TestMethod == "HPLC"
                            && ar.FormatString.Contains("YY") && ar.FormatString.Contains("ZZ"))
                        {
                            //put YY in place of selected Isomer
                            isomerPopup = new RadWindow();
                            // The condition comes down to an HPLC remark that has both YY and ZZ,
                            // since its first alternative only adds an XX test on top of those.
                            isomerPopup.Height = 200;
                            isomerPopup.Width = 250;
                            isomerPopup.VerticalAlignment = VerticalAlignment.Center;
                            isomerPopup.HorizontalAlignment = HorizontalAlignment.Center;
                            isomerPopup.Header = "Individual Aflatoxin Isomers";
                            RadIsomerPopup.Visibility = System.Windows.Visibility.Visible;
                            isomerPopup.Content = RadIsomerPopup;
                            isomerPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                            isomerPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                            isomerPopup.Closed += new EventHandler<WindowClosedEventArgs>(isomerPopup_Closed);
                            isomerPopup.ShowDialog();
                            if (RadComboBoxIsomer.SelectedValue != null)
                            {
                                isomerPopup.Close();
                            }
                            // XX takes the typed text and YY takes the selected isomer. ZZ becomes
                            // "1" for B1 or B2 and "2" for G1 or G2; any other selection leaves ZZ
                            // in the text. For example, "YY ZZ: XX" with G2 and a typed 4 gives
                            // "G2 2: 4".
                            formatString = formatString.Replace("XX", txtbox.Text.ToString());
                            formatString = formatString.Replace("YY", RadComboBoxIsomer.SelectionBoxItem.ToString());

                            if (RadComboBoxIsomer.SelectionBoxItem.ToString() == "B1" || RadComboBoxIsomer.SelectionBoxItem.ToString() == "B2")
                            {
                                formatString = formatString.Replace("ZZ", "1");
                            }
                            if (RadComboBoxIsomer.SelectionBoxItem.ToString() == "G1" || RadComboBoxIsomer.SelectionBoxItem.ToString() == "G2")
                            {
                                formatString = formatString.Replace("ZZ", "2");
                            }
                            //+ " " is the join necessary to keep the gap at the beginning of the line being added.
                            formatString = " " + formatString;

                            //Spaces when joining the remarks together are important.
                            if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + formatString);
                            }
                            else
                            {
                                AutoRemarks.Text = autoRemarksString.ToString() + " " + formatString.ToString();
                            }
                            testMethodType = " " + ar.TestMethod;
                            lastAflatoxinRemark = " " + formatString;
                        }
                        else if (ar.TestMethod == "HPLC" && ar.FormatString.Contains("XX"))
                        {
                            // This applies to HPLC remarks with XX but without the YY and ZZ pair.
                            // XX takes the calculated DisplayValue, and a missing aflatoxin entry
                            // throws into the catch.
                            this.CalculateGrade();
                            InspectionFactorData tempIF = calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                            formatString = ar.FormatString.Replace("XX", tempIF.DisplayValue);
                            //This works by overwriting the last aflatoxin remark with the new aflatoxin remark each time it gets generated.
                            if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + formatString);
                            }
                            else
                            {
                                AutoRemarks.Text = autoRemarksString.ToString() + " " + formatString.ToString();
                            }
                            testMethodType = " " + ar.TestMethod;
                            lastAflatoxinRemark = " " + formatString;
                        }
                    }
                    else
                    {   //Save the last remark so the next remark can overwrite it in the auto remarks.
                        // A remark with none of the six placeholders is inserted exactly as its
                        // format reads, replacing the previous aflatoxin remark if that remark is
                        // still present.
                        if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                        {
                            AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + ar.FormatString);
                        }
                        else
                        {
                            AutoRemarks.Text = autoRemarksString.ToString() + " " + ar.FormatString.ToString();
                        }
                        testMethodType = " " + ar.TestMethod;
                        lastAflatoxinRemark = " " + ar.FormatString;
                    }
                    //ppm remarks contain XX and WW
                    if (ar.TestMethod == "ppm")
                    {
                        // For ppm remarks, the earlier placeholder block writes nothing, so the
                        // remark is built here. XX takes the typed value and WW takes that value
                        // divided by 1000, so "25" gives "0.025". Convert.ToInt64 accepts only
                        // whole numbers, so "2.5" throws into the catch. This remark is tracked in
                        // its own lastAflatoxinRemarkppm field.
                        formatString = ar.FormatString.Replace("XX", txtbox.Text.ToString());
                        Int64 XXValue = Convert.ToInt64(txtbox.Text.ToString());
                        decimal WWParseValue = (decimal)XXValue / 1000;
                        string WWValue = Convert.ToString(WWParseValue);
                        formatString = formatString.Replace("WW", WWValue);
                        //To overwrite the old remark check the auto remarks for the saved value and overwrite it if found
                        if (AutoRemarks.Text.Contains(lastAflatoxinRemarkppm) && !string.IsNullOrWhiteSpace(lastAflatoxinRemarkppm))
                        {
                            AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemarkppm, " " + formatString);
                        }
                        else
                        {
                            AutoRemarks.Text = autoRemarksString.ToString() + " " + formatString.ToString();
                        }
                        lastAflatoxinRemarkppm = " " + formatString;
                    }
                    if (ar.TestMethod == "mg/kg_mcg/kg")
                    {
                        // For this method, formatString is still the raw format, because no
                        // earlier step changes it. XX takes the typed value. With mg/kg, TT
                        // becomes the value divided by 1000 plus " mg/kg", so "20" gives "0.02
                        // mg/kg"; with µg/kg it gives "20 µg/kg". Decimal input makes
                        // Convert.ToInt64 throw.
                        mgkggPopup = new RadWindow();
                        mgkggPopup.Height = 200;
                        mgkggPopup.Width = 310;
                        mgkggPopup.VerticalAlignment = VerticalAlignment.Center;
                        mgkggPopup.HorizontalAlignment = HorizontalAlignment.Center;
                        mgkggPopup.Header = "Conversion ppm=mg/kg (or) ppb=µg/kg";
                        mgkggPopup.Content = RadMgKgGPopup;
                        RadMgKgGPopup.Visibility = System.Windows.Visibility.Visible;
                        mgkggPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                        mgkggPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                        mgkggPopup.Closed += new EventHandler<WindowClosedEventArgs>(mgkggPopup_Closed);
                        mgkggPopup.ShowDialog();
                        if (RadComboBoxMGKG.SelectedValue != null)
                        {
                            mgkggPopup.Close();
                        }
                        //mg/kg = ppm
                        //µg/kg = ppb
                        formatString = formatString.Replace("XX", txtbox.Text.ToString());
                        if (RadComboBoxMGKG.SelectionBoxItem.ToString() == "mg/kg")
                        {
                            Int64 XXValue = Convert.ToInt64(txtbox.Text.ToString());
                            decimal WWParseValue = (decimal)XXValue / 1000;
                            string WWValue = Convert.ToString(WWParseValue);
                            formatString = formatString.Replace("TT", WWValue + " mg/kg");
                        }
                        if (RadComboBoxMGKG.SelectionBoxItem.ToString() == "µg/kg")
                        {
                            formatString = formatString.Replace("TT", txtbox.Text.ToString() + " µg/kg");
                        }
                        //Spaces when joining the remarks together are important.
                        if (AutoRemarks.Text.Contains(lastAflatoxinRemarkmgkg) && !string.IsNullOrWhiteSpace(lastAflatoxinRemarkmgkg))
                        {
                            AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemarkmgkg, " " + formatString);
                        }
                        else
                        {
                            AutoRemarks.Text = autoRemarksString.ToString() + " " + formatString.ToString();
                        }
                        lastAflatoxinRemarkmgkg = " " + formatString;
                    }
                    //{XX} Quantitative method of analysis
                    if (ar.TestMethod == "Type")
                    {
                        // XX takes the stored method name, leading space included. If the remarks
                        // already contain HPLC, Quantitative or Qualitative, each such keyword is
                        // swapped for the current name and the Type remark itself is not appended.
                        // Replace changes every occurrence, including any inside other remark
                        // text.
                        formatString = ar.FormatString.Replace("XX", testMethodType);
                        //Replace a test method keyword that is already in the remarks with the current test method.
                        if (AutoRemarks.Text.Contains("HPLC") || AutoRemarks.Text.Contains("Quantitative") || AutoRemarks.Text.Contains("Qualitative"))
                        {
                            if (AutoRemarks.Text.Contains("HPLC") && !string.IsNullOrWhiteSpace(testMethodType))
                            {
                                // The method name is trimmed, so a swap adds no space before it.
                                AutoRemarks.Text = AutoRemarks.Text.Replace("HPLC", testMethodType.Trim());
                            }
                            if (AutoRemarks.Text.Contains("Quantitative") && !string.IsNullOrWhiteSpace(testMethodType))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace("Quantitative", testMethodType.Trim());
                            }
                            if (AutoRemarks.Text.Contains("Qualitative") && !string.IsNullOrWhiteSpace(testMethodType))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace("Qualitative", testMethodType.Trim());
                            }
                        }
                        else
                        {
                            AutoRemarks.Text = autoRemarksString.ToString() + " " + formatString.ToString();
                        }
                        // testMethodType keeps only the method name with one leading space, so a
                        // later swap writes just that name in place of the keyword.
                        testMethodType = string.IsNullOrWhiteSpace(testMethodType) ? testMethodType : " " + testMethodType.Trim();
                    }
                }
                //ODOR sets the field's value from the selected odor.
                if (!string.IsNullOrWhiteSpace(txtbk24.Text) && txtbk24.Text == "ODOR")
                {
                    // The selected odor, compared in lower case, sets the panel's value: sour
                    // gives 1, musty 2, commercially objectionable foreign odor 3, and none 0. Any
                    // other text leaves the box unchanged. The written value is not validated
                    // again, but CalculateGrade below uses it.
                    if (OdorComboBox.SelectedValue != null)
                    {
                        if (OdorComboBox.SelectedValue.ToString() != null)
                        {
                            TextBox txtbx2 = (TextBox)FactorsPanel.FindName("TextBox" + id24);
                            if (OdorComboBox.SelectedValue != null)
                            {
                                if (OdorComboBox.Text.ToString().ToLower() == "sour")
                                {
                                    txtbx2.IsEnabled = true;
                                    txtbx2.Text = "1";
                                    odorTextValue = txtbx2.Text;
                                    e.Handled = true;
                                }
                                else if (OdorComboBox.Text.ToString().ToLower() == "musty")
                                {
                                    txtbx2.Text = "2";
                                    odorTextValue = txtbx2.Text;
                                    e.Handled = true;
                                    txtbx2.IsEnabled = true;
                                }
                                else if (OdorComboBox.Text.ToString().ToLower() == "commercially objectionable foreign odor")
                                {
                                    txtbx2.Text = "3";
                                    odorTextValue = txtbx2.Text;
                                    e.Handled = true;
                                    txtbx2.IsEnabled = true;
                                }
                                else if (OdorComboBox.Text.ToString().ToLower() == "none")
                                {
                                    txtbx2.Text = "0";
                                    odorTextValue = txtbx2.Text;
                                    txtbx2.IsEnabled = true;
                                }
                            }
                        }
                    }
                    // The Yes/No odor choice is copied whenever the label is ODOR, whether or not
                    // an odor is selected.
                    odorComboBoxYesNoLblSelectedPublic = odorComboBoxYesNo.Text;
                }

                List<string> txtboxHasValueOrNot = new List<string>();
                // Every panel from 1 to 18 is checked, not only the one that lost focus. A missing
                // "TextBox<i>" or "UnitLbl<i>" element makes the Text read throw.
                // factor_textbox_Dictionary is indexed only for non-blank boxes, so its keys are
                // needed only for panels that hold a value.
                for (int i = 1; i <= 18; i++) //  18 factor panels are the limit.
                {
                    var txtbox1 = (TextBox)FactorsPanel.FindName("TextBox" + i);
                    var txtbk1 = (TextBlock)FactorsPanel.FindName("UnitLbl" + i);

                    if (!string.IsNullOrWhiteSpace(txtbox1.Text))
                    {
                        if (this.reqFactors.Contains(Convert.ToInt32(this.factor_textbox_Dictionary[i])))
                        {
                            txtboxHasValueOrNot.Add("y");
                        }
                        // A unit label reading " !" means units are still needed for a filled-in
                        // panel. UnitsGrid is filled with the analytical factors matching the
                        // label Tag's factor, and the Pick Units dialog is shown.
                        if (txtbk1.Text == " !")
                        {
                            ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == grainCode.Text).FirstOrDefault();
                            UnitsGrid.KeyboardCommandProvider = new CustomKeyboardProvider(UnitsGrid);
                            this.UnitsGrid.KeyDown += new KeyEventHandler(radGridView_KeyDown);
                            // caf is cleared before the dialog and again afterwards, so a unit is
                            // applied only if caf was set while this dialog was open. That keeps a
                            // choice from one panel from being applied to another.
                            caf = null;

                            // The unit label's Tag holds the factor's enum description, set with
                            // its " !" marker.
                            List<CommodityAnalyticalFactor> cafSelected = App.myGlobals.cafList.Where(x => x.FactorId == (long)EnumUtils.GetValueFromDescription<FactorValueId>(txtbk1.Tag.ToString())).ToList();

                            UnitsGrid.ItemsSource = cafSelected;

                            unitsPopup = new RadWindow();

                            unitsPopup.Height = 150;
                            unitsPopup.Width = 350;
                            unitsPopup.Header = "Pick Units";
                            RadUnitsPopup.Visibility = System.Windows.Visibility.Visible;
                            unitsPopup.Content = RadUnitsPopup;
                            unitsPopup.Closed += new EventHandler<WindowClosedEventArgs>(unitsPopup_Closed);
                            unitsPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                            unitsPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                            unitsPopup.ShowDialog();
                            // A chosen unit replaces the " !" marker and resets the label to black
                            // at size 12.
                            if (caf != null)
                            {
                                txtbk1.Text = caf.UnitsAbbreviation;
                                txtbk1.Foreground = System.Windows.Media.Brushes.Black;
                                txtbk1.FontSize = 12;
                            }
                            caf = null;
                        }
                    }
                }

                // The grade is recalculated unless both the box text and its label are blank.
                if (!string.IsNullOrWhiteSpace(txtbox.Text) || !string.IsNullOrWhiteSpace(txtbk24.Text))
                {
                    this.CalculateGrade();
                }
            }
            catch (Exception ex)
            {
                // The error prompt shows the exception message above the same instructions as the
                // validation prompt. It is pre-filled from the txtbox field and closes through the
                // same handler.
                RadWindow.Prompt(new DialogParameters
                {
                    Header = "Factor Value Error",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    Closed = OnConfirmClosedFactorValidation,
                    Content = ex.Message + "\r\nChange Value:\r\nEnter a valid # in the text box below. (values <100)\r\n\nValidation Exemption:\r\nApplies the exemption check box. (values >100)\r\n",
                    DefaultPromptResultValue = txtbox.Text.ToString(),
                    OkButtonContent = "Change value",
                    CancelButtonContent = "Validation Exemption",
                    Theme = new Windows7Theme() // set a theme (optional)
                });
            }
        }
        #endregion
    }
}
