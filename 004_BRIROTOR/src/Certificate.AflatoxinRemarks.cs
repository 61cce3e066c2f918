/*
 * Builds the certificate page's aflatoxin remark text, picks analytical factors from grids, and
 * fills the grade panel with "or better" radio buttons. A double-click on an aflatoxin row turns
 * that row's format string into a remark, filling its placeholders from the calculated aflatoxin
 * factor, from txtbox, or from a choice made in a modal popup window. The remark is then written
 * into AutoRemarks. Fields such as lastAflatoxinRemark, lastAflatoxinRemarkppm,
 * lastAflatoxinRemarkmgkg and testMethodType persist across double-clicks, so a new choice
 * overwrites the text of the previous one instead of piling up. Each popup is a new RadWindow
 * hosting a shared page element, and its Closed handler clears Content so that element can be
 * hosted again. CreateOrBetterWindow rebuilds the grade buttons and disables grades better than
 * the calculated one.
 */
using FeeCalculation;
using GradeCalculation;
using POCO_Entities;
using System;
using System.Data;
using System.Linq;
using System.Security.Policy;
using System.Text.RegularExpressions;
using System.Transactions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BitFactory.Logging;
using Telerik.Windows.Controls;


namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : System.Windows.Controls.Page
    {
        /// <summary>
        /// Read only after CalculateGrade has run, for FactorDataList (aflatoxin display value) and
        /// gradeData (current grade).
        /// </summary>
        public GradeCalculator calculate;
        /// <summary>
        /// Its Text is the number substituted for XX, WW and TT in the isomer, ppm and mg/kg
        /// remarks; OnConfirmClosedFactorValidation also rewrites it.
        /// </summary>
        public TextBox txtbox;
        public AflatoxinRemarks ar;
        /// <summary>
        /// Compared case-insensitively with "reinspect" and "correct" in CreateOrBetterWindow, so
        /// it must be set before a non-numeric grade reaches that check.
        /// </summary>
        public string mode;
        /// <summary>
        /// Each window is created anew every time it is needed and shown modally.
        /// </summary>
        private RadWindow isomerPopup;
        private RadWindow mgkggPopup;
        private RadWindow fumPopup;
        private RadWindow zearPopup;
        private RadWindow aflaPopup;
        private RadWindow stonesPopup;

        /// <summary>
        /// Clearing Content detaches the hosted element so the same element can become the Content
        /// of a window created later, since a WPF element can have only one logical parent.
        /// </summary>
        private void stonesPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            stonesPopup.Content = null;
        }

        private void unitsPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            unitsPopup.Content = null;
        }

        private void zearPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            zearPopup.Content = null;
        }

        private void fumPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            fumPopup.Content = null;
        }

        private void mgkggPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            mgkggPopup.Content = null;
        }

        /// <summary>
        /// A null DialogResult counts as a confirmation with the current text, so the box keeps its
        /// value. On confirm the prompt text is written back and focus returns.
        /// </summary>
        private void OnConfirmClosedFactorValidation(object sender, WindowClosedEventArgs e)
        {
            if (e.DialogResult == null)
            {
                e.DialogResult = true;
                e.PromptResult = txtbox.Text;
            }
            if (e.DialogResult != null && e.DialogResult.Value)
            {
                txtbox.Text = e.PromptResult;
                txtbox.Focus();
            }
            else
            {
                // On cancel every non-digit character is stripped, so "12.5a" becomes "125", and
                // the exemption box is checked.
                var regex = new Regex(@"[^\d]");
                txtbox.Text = regex.Replace(txtbox.Text, "");
                exemptionChckBox.IsChecked = true;
            }
        }

        /// <summary>
        /// A null DialogResult counts as confirmation, and a confirmation closes the window that
        /// raised the event.
        /// </summary>
        private void OnConfirmClosedPopupValidation(object sender, WindowClosedEventArgs e)
        {

            if (e.DialogResult == null)
            {
                e.DialogResult = true;
            }
            if (e.DialogResult != null && e.DialogResult.Value)
            {
                RadWindow window = sender as RadWindow;
                window.Close();
            }
        }

        private void Aflatoxin_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // The click's original source is walked up to its grid row, so a double-click anywhere
            // inside a row selects that row's item.
            UIElement source = e.OriginalSource as UIElement;
            if (source != null)
            {
                Telerik.Windows.Controls.GridView.GridViewRow row = source.ParentOfType<Telerik.Windows.Controls.GridView.GridViewRow>();
                if (row != null && row.Item != null)
                {

                    ar = row.Item as AflatoxinRemarks;
                    // remark starts as the raw format string, and the branches below substitute
                    // its placeholders. autocertificateremark is a snapshot of AutoRemarks taken
                    // before any change, and the append paths build on it.
                    var remark = ar.FormatString.ToString();
                    var autocertificateremark = AutoRemarks.Text.ToString();


                    // IDWValueAFLA first gets the raw format; the ZZ or XX branches below may
                    // overwrite it with the filled-in text.
                    if (ar.IDWFormat != null && ar.IDWFormat != "")
                    {
                        IDWValueAFLA = ar.IDWFormat.ToString();
                    }
                    if (!string.IsNullOrWhiteSpace(ar.IDWFormat) && !string.IsNullOrWhiteSpace(ar.IDWFormat))
                    {
                        // ZZ is tested before XX, so a format holding both gets only ZZ replaced.
                        // CalculateGrade runs first so that FactorDataList reflects the current
                        // inputs.
                        if (ar.IDWFormat.Contains("ZZ"))
                        {
                          CalculateGrade();
                         // The aflatoxin factor is the one whose display value replaces the marker. When
                         // it is absent, the text from the assignment above is kept unchanged.
                         InspectionFactorData aflatoxinData = calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();

                         if (aflatoxinData != null)
                         {
                             IDWValueAFLA = ar.IDWFormat.Replace("ZZ",aflatoxinData.DisplayValue);
                         }
                        }
                        else if (ar.IDWFormat.Contains("XX"))
                        {
                            CalculateGrade();
                            InspectionFactorData aflatoxinData = calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();

                            if (aflatoxinData != null)
                            {
                                IDWValueAFLA = ar.IDWFormat.Replace("XX", aflatoxinData.DisplayValue);
                            }
                        }
                        else
                        {
                            IDWValueAFLA = ar.IDWFormat.ToString();
                        }
                    }
                    // Any of the six markers routes to the substitution branches. A format with
                    // none of them is inserted verbatim by the else branch.
                    if (ar.FormatString.Contains("XX") || ar.FormatString.Contains("ZZ") || ar.FormatString.Contains("YY") || ar.FormatString.Contains("WW") || ar.FormatString.Contains("TT") || ar.FormatString.Contains("UU"))
                    {
                        // If no aflatoxin factor exists, remark stays the raw format with XX still
                        // in it.
                        if (ar.TestMethod == "Quantitative" && ar.FormatString.Contains("XX"))
                        {
                          CalculateGrade();
                            InspectionFactorData aflatoxinData = calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                           
                            if(aflatoxinData!=null)
                            {
                                remark = ar.FormatString.Replace("XX", aflatoxinData.DisplayValue);
                            }

                           // Replace-or-append: if the previous remark is still in the text, it is
                           // swapped for the new one; otherwise the new one is appended to the
                           // snapshot. Contains("") is true, so the whitespace check is what sends
                           // the first selection to the append path. Example: with "Sound." and
                           // remark "Afla 5", the text becomes "Sound. Afla 5" and the stored
                           // remark becomes " Afla 5".
                           if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + remark);
                            }
                           else
                            {
                                AutoRemarks.Text = autocertificateremark.ToString() + " " + remark.ToString();
                            }
                            // Kept with a leading space for the "Type" branch, which inserts it
                            // into its own format string.
                            testMethodType = " " + ar.TestMethod;
                            lastAflatoxinRemark = " " + remark;
                        }
                        // The second test alone already covers the first, so any HPLC format with
                        // both YY and ZZ opens the isomer popup, whether or not it has XX.
                        if ((ar.TestMethod == "HPLC" && ar.FormatString.Contains("YY") && ar.FormatString.Contains("ZZ") && ar.FormatString.Contains("XX")) || (ar.TestMethod == "HPLC" && ar.FormatString.Contains("YY") && ar.FormatString.Contains("ZZ")))
                        {
                            isomerPopup = new RadWindow();
                            isomerPopup.Height = 200;
                            isomerPopup.Width = 250;
                            isomerPopup.VerticalAlignment = VerticalAlignment.Center;
                            isomerPopup.HorizontalAlignment = HorizontalAlignment.Center;
                            isomerPopup.Header = "Individual Aflatoxin Isomers";
                            RadIsomerPopup.Visibility = Visibility.Visible;
                            isomerPopup.Content = RadIsomerPopup;
                            isomerPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                            isomerPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                            isomerPopup.Closed += isomerPopup_Closed;
                            // ShowDialog blocks until the window closes, so the combo box
                            // selection read below is the user's final choice.
                            isomerPopup.ShowDialog();
                            if (RadComboBoxIsomer.SelectedValue != null)
                            {
                                isomerPopup.Close();
                            }

                            // XX takes the typed value, YY the chosen isomer, and ZZ its group:
                            // "1" for B1 or B2, "2" for G1 or G2. Example: "YY: XX ppb (group ZZ)"
                            // with G1 and 3 gives "G1: 3 ppb (group 2)". With any other choice ZZ
                            // stays in the text.
                            remark = remark.Replace("XX", txtbox.Text.ToString());
                            remark = remark.Replace("YY", Convert.ToString(RadComboBoxIsomer.SelectionBoxItem));
                            if (Convert.ToString(RadComboBoxIsomer.SelectionBoxItem) == "B1" || Convert.ToString(RadComboBoxIsomer.SelectionBoxItem) == "B2")
                            {

                                remark = remark.Replace("ZZ", "1");
                            }
                            if (Convert.ToString(RadComboBoxIsomer.SelectionBoxItem) == "G1" || Convert.ToString(RadComboBoxIsomer.SelectionBoxItem) == "G2")
                            {
                                remark = remark.Replace("ZZ", "2");
                            }
                            // Both the inserted text and the stored remark gain a further leading
                            // space below, so both start with two spaces and still match on the
                            // next replace.
                            remark = " " + remark;
                            if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + remark);
                            }
                            else
                            {
                                AutoRemarks.Text = autocertificateremark.ToString() + " " + remark.ToString();
                            }
                            testMethodType = " " + ar.TestMethod;
                            lastAflatoxinRemark = " " + remark;
                        }
                        else if (ar.TestMethod == "HPLC" && ar.FormatString.Contains("XX"))
                        {
                            CalculateGrade();
                            InspectionFactorData aflatoxinData = calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                            if (aflatoxinData != null)
                            {
                                remark = ar.FormatString.Replace("XX", aflatoxinData.DisplayValue);
                            }

                            if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + remark);
                            }
                            else
                            {
                                AutoRemarks.Text = autocertificateremark.ToString() + " " + remark.ToString();
                            }
                            testMethodType = " " + ar.TestMethod;
                            lastAflatoxinRemark = " " + remark;
                        }
                     
                    }
                    else
                    {
                        // Same replace-or-append as above, using the format string itself.
                        if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                        {
                            AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + ar.FormatString);
                        }
                        else
                        {
                            AutoRemarks.Text = autocertificateremark.ToString() + " " + ar.FormatString.ToString();
                        }
                        testMethodType = " " + ar.TestMethod;
                        lastAflatoxinRemark = " " + ar.FormatString;
                    }
                    // ppm text is tracked in its own field, so it is replaced independently of the
                    // main aflatoxin remark. remark restarts from the raw format here.
                    if (ar.TestMethod == "ppm")
                    {
                        remark = ar.FormatString.Replace("XX", txtbox.Text.ToString());
                        // Empty or non-numeric text is treated as 0. The entry is divided by
                        // 1000 for the WW value, so 2500 gives 2.5.
                        decimal PPM;
                        // A failed parse leaves PPM at 0, so blank or non-numeric input gives "0".
                        decimal.TryParse(txtbox.Text.ToString(), out PPM);
                        var ppm = PPM / 1000;
                        string ppmconvert = Convert.ToString(ppm);
                        remark = remark.Replace("WW", ppmconvert);


                        // The append path builds on the snapshot from the start of the handler,
                        // not on text written earlier in this call.
                        if (AutoRemarks.Text.Contains(lastAflatoxinRemarkppm) && !string.IsNullOrWhiteSpace(lastAflatoxinRemarkppm))
                        {
                            AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemarkppm, " " + remark);
                        }
                        else
                        {
                            AutoRemarks.Text = autocertificateremark.ToString() + " " + remark.ToString();
                        }
                        lastAflatoxinRemarkppm = " " + remark;
                    }
                    // For this method no earlier substitution branch applies, so remark is still
                    // the raw format string.
                    if (ar.TestMethod == "mg/kg_mcg/kg")
                    {

                        mgkggPopup = new RadWindow();
                        mgkggPopup.Height = 200;
                        mgkggPopup.Width = 310;
                        mgkggPopup.VerticalAlignment = VerticalAlignment.Center;
                        mgkggPopup.HorizontalAlignment = HorizontalAlignment.Center;
                        mgkggPopup.Header = "Conversion ppm=mg/kg (or) ppb=µg/kg";
                        mgkggPopup.Content = RadMgKgGPopup;
                        RadMgKgGPopup.Visibility = Visibility.Visible;
                        mgkggPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                        mgkggPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                        mgkggPopup.Closed += mgkggPopup_Closed;
                        mgkggPopup.ShowDialog();
                        if (RadComboBoxMGKG.SelectedValue != null)
                        {
                            mgkggPopup.Close();
                        }

                        // mg/kg divides the entry by 1000, so 20 gives "0.02 mg/kg". µg/kg uses
                        // the entry unchanged. With neither unit selected TT is left in place.
                        remark = remark.Replace("XX", txtbox.Text.ToString());
                        if (Convert.ToString(RadComboBoxMGKG.SelectionBoxItem) == "mg/kg")
                        {
                            decimal MGKG;
                            decimal.TryParse(txtbox.Text.ToString(), out MGKG);
                            var mgkg = MGKG / 1000;
                            string mgkgconvert = Convert.ToString(mgkg);
                            remark = remark.Replace("TT", mgkgconvert + " mg/kg");
                        }
                        if (Convert.ToString(RadComboBoxMGKG.SelectionBoxItem) == "µg/kg")
                        {
                            remark = remark.Replace("TT", txtbox.Text.ToString() + " µg/kg");
                        }


                        if (AutoRemarks.Text.Contains(lastAflatoxinRemarkmgkg) && !string.IsNullOrWhiteSpace(lastAflatoxinRemarkmgkg))
                        {
                            AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemarkmgkg, " " + remark);
                        }
                        else
                        {
                            AutoRemarks.Text = autocertificateremark.ToString() + " " + remark.ToString();
                        }
                        lastAflatoxinRemarkmgkg = " " + remark;
                    }
                    // XX takes the stored test method, which begins with a space.
                    if (ar.TestMethod == "Type")
                    {

                        remark = ar.FormatString.Replace("XX", testMethodType);

                        // If AutoRemarks already names a method, each occurrence of HPLC,
                        // Quantitative or Qualitative is replaced by the last chosen method. For
                        // example, "Qualitative" becomes "HPLC" after an HPLC row. If no method
                        // has been chosen yet, nothing changes here.
                        if (AutoRemarks.Text.Contains("HPLC") || AutoRemarks.Text.Contains("Quantitative") || AutoRemarks.Text.Contains("Qualitative"))
                        {
                            if (AutoRemarks.Text.Contains("HPLC") && !string.IsNullOrWhiteSpace(testMethodType))
                            {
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
                            AutoRemarks.Text = autocertificateremark.ToString() + " " + remark.ToString();
                        }
                        // Normalizes a non-blank value to exactly one leading space and leaves a
                        // blank one as it is.
                        testMethodType = string.IsNullOrWhiteSpace(testMethodType) ? testMethodType : " " + testMethodType.Trim();
                    }
                    // Every handled row closes the aflatoxin selection window, which must already
                    // exist.
                    aflaPopup.Close();
                }
            }
        }
        private void isomerPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            isomerPopup.Content = null;
        }

        /// <summary>
        /// Stores the double-clicked CommodityAnalyticalFactor in caf and closes the units window.
        /// Its Closed handler then releases the hosted content.
        /// </summary>
        private void radGridView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            UIElement source = e.OriginalSource as UIElement;
            if (source != null)
            {
                Telerik.Windows.Controls.GridView.GridViewRow row = source.ParentOfType<Telerik.Windows.Controls.GridView.GridViewRow>();
                if (row != null && row.Item != null)
                {

                    caf = row.Item as CommodityAnalyticalFactor;
                    unitsPopup.Close();
                }
            }
        }
        #region Event Handlers

        /// <summary>
        /// Editing starts only on the Quantity column; a double-click on any other column does
        /// nothing.
        /// </summary>
        private void FeeGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (FeesGrid.CurrentColumn.UniqueName == "Quantity")
            {
                FeesGrid.BeginEdit();
            }
        }

        /// <summary>
        /// Tab and Enter select a row the same way a double-click does.
        /// </summary>
        private void radGridView_KeyDown(object sender, KeyEventArgs e)
        {
            UIElement source = e.OriginalSource as UIElement;
            if (e.Key == Key.Tab || e.Key == Key.Enter)
            {
                if (source != null)
                {
                    Telerik.Windows.Controls.GridView.GridViewRow row = source.ParentOfType<Telerik.Windows.Controls.GridView.GridViewRow>();
                    if (row != null && row.Item != null)
                    {

                        caf = row.Item as CommodityAnalyticalFactor;
                        unitsPopup.Close();
                    }
                }
            }
        }
         #endregion

        #region Desinger Calls

        private void CreateOrBetterWindow(string code)
        {
            var acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == code).FirstOrDefault();
            // The panel is cleared even when the code is not found, so an unknown abbreviation
            // leaves it empty.
            gradePanel.Children.Clear();
            if (acc != null)
            {

                // A fresh NameScope on each call lets the same names be registered again, since
                // registering a duplicate name in one scope throws.
                NameScope.SetNameScope(gradePanel, new NameScope());

                // The hidden label carries the abbreviation by name only; it is registered but
                // never added to Children.
                Label label = new Label();
                label.Name = "ACCLbl";
                gradePanel.RegisterName(label.Name, label);
                label.Visibility = Visibility.Collapsed;
                label.Content = acc.Abbreviation;

                // GradeValue is sorted as a string, which orders the single digits 2 to 6 as
                // expected.
                var gradeList = App.myGlobals.gradeList.Where(x => x.ACCAbbreviationId == acc.ACCAbbreviationId).OrderBy(x => x.GradeValue).ToList();

                foreach (Grade item in gradeList)
                {
                    // Only grades "2" to "6" produce a button; all other values are skipped.
                    switch (item.GradeValue)
                    {
                        case "2":
                        case "3":
                        case "4":
                        case "5":
                        case "6":
                            var radioBtn = new RadioButton();
                            string replacement = item.GradeValue.Replace(" ", string.Empty);

                            // For example, grade 3 yields a button named "radioBtnGrade3".
                            radioBtn.Name = "radioBtnGrade" + replacement;
                            gradePanel.RegisterName(radioBtn.Name, radioBtn);
                            radioBtn.GroupName = "RadioBtnGroup";
                            radioBtn.Content = "No. " + item.GradeValue + " or better";
                            gradePanel.Children.Add(radioBtn);

                            // With a numeric current grade, better (lower-numbered) grades are
                            // disabled: a current grade of 3 disables only the button for 2.
                            if (calculate != null && calculate.gradeData != null && calculate.gradeData.Grade != null)
                            {

                                string Grade = calculate.gradeData.Grade.ToString();

                                int lower;
                                bool result = Int32.TryParse(Grade, out lower);

                                if (result)
                                {
                                    int upper = Convert.ToInt32(item.GradeValue);

                                    if (lower > upper)
                                    {
                                        radioBtn.IsEnabled = false;
                                    }
                                }
                                else
                                {
                                    // A non-numeric grade disables every button unless its text
                                    // contains "or better".
                                    if (!Grade.ToLower().Contains("or better"))
                                    {
                                        radioBtn.IsEnabled = false;
                                    }

                                    if (mode.ToLower() == "reinspect" || mode.ToLower() == "correct")
                                    {
                                        // In reinspect or correct mode the fifth character is read
                                        // as the grade digit, so "No. 3 or better" gives 3 and
                                        // disables the button for 2. The grade text needs at least
                                        // five characters here.
                                        string strLower = Grade.Substring(4, 1);

                                        int lowerGrade;
                                        bool gradeConvert = Int32.TryParse(strLower, out lowerGrade);

                                        if (gradeConvert)
                                        {
                                            int upperGrade = Convert.ToInt32(item.GradeValue);

                                            if (lowerGrade > upperGrade)
                                            {
                                                radioBtn.IsEnabled = false;
                                            }
                                        }
                                    }
                                }
                            }
                        break;
                    }
                }

                // "Regular Grade" is always added last and never disabled. It shares the group
                // name, so choosing it clears any "or better" choice.
                RadioButton radioBtngrade = new RadioButton();

                radioBtngrade.Name = "radioBtnGrade";
                gradePanel.RegisterName(radioBtngrade.Name, radioBtngrade);
                radioBtngrade.GroupName = "RadioBtnGroup";
                radioBtngrade.Content = "Regular Grade";
                gradePanel.Children.Add(radioBtngrade);
            }
        }
        #endregion
    }
}
