/*
 * Event handlers for the Certificate page's popup windows. One handler builds a weight inspection
 * from the current global inspection and the page fields, then opens the weight certificate page
 * in a RadWindow; the F8, F9, F11 and F12 keys pick a weight type and open the same window. Other
 * handlers cover StarLink entry for a factor slot, special grade picking, stones values and
 * fumigation threshold checks. Page fields carry state between calls: StarlinkRemark is read and
 * written when a StarLink slot gets focus, and SpecialGradeList is written by the special grades
 * save button and read when that grid reloads. Each popup reuses a panel from the page as its
 * content, so the panel is removed from its grid or cleared from the old window first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using POCO_Entities;
using WCFCommon;
using Telerik.Windows.Controls;
using Telerik.Windows.Documents.FormatProviders.Txt;
using Telerik.Windows.Controls.GridView;
namespace BRIROTOR
{
    public partial class Certificate : Page
    {
        /// <summary>
        /// Closes the selection popup and opens the weight certificate popup for a weight
        /// inspection built from page fields and the global current inspection.
        /// </summary>
        private void RadButton_Click(object sender, RoutedEventArgs e)
        {
            weightCertSelectPopup.Content = null;
            weightCertSelectPopup.Close();

            // The window is created only once per page, so the Activated and Closed handlers are
            // attached only once, however many times this runs.
            if (this.weightCertPopup == null)
            {
                this.weightCertPopup = new Telerik.Windows.Controls.RadWindow();

                this.weightCertPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                this.weightCertPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                this.weightCertPopup.Header = "Weight Certificate";
                this.weightCertPopup.Activated += new System.EventHandler(this.RadWeightCertPopup_Activated);
                this.weightCertPopup.Closed += new System.EventHandler<Telerik.Windows.Controls.WindowClosedEventArgs>(this.RadWeightCertPopup_Closed);
            }

            // A fresh Inspection is built on each call; lookups use FirstOrDefault, so a code or
            // id with no match leaves that property null rather than throwing.
            Inspection currentWeightInspection = new Inspection();
            // The grain code is upper-cased before the lookup, so "hrw" and "HRW" find the same
            // abbreviation.
            currentWeightInspection.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == grainCode.Text.ToUpper()).FirstOrDefault();

            // This default certificate type stays in place when WeightComboBox text matches no
            // case in the switch below.
            currentWeightInspection.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)").FirstOrDefault();
            currentWeightInspection.Consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == App.myGlobals.currentInspection.ConsigneeId).FirstOrDefault();

            currentWeightInspection.CustomerConfigId = Convert.ToInt32(companyList.SelectedValue);
            currentWeightInspection.CustomerConfigLocationId = Convert.ToInt32(locationList.SelectedValue);
            currentWeightInspection.DateOfService = App.myGlobals.currentInspection.DateOfService;
            currentWeightInspection.Identification = this.Identification.Text;
            currentWeightInspection.DateOfSample = this.DateOfSample.SelectedDate;
            currentWeightInspection.InspectionCompanyConfigId = App.myGlobals.currentInspection.InspectionCompanyConfigId;
            currentWeightInspection.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.InspectionTypeId == App.myGlobals.currentInspection.InspectionTypeId).FirstOrDefault();
            currentWeightInspection.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == App.myGlobals.currentInspection.InspectorId).FirstOrDefault();
            currentWeightInspection.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == App.myGlobals.currentInspection.CompanyCarrierSampleMethodId).FirstOrDefault();
            // Movement stays null when no movement is selected, rather than becoming an empty
            // string.
            string myMovement = null;
            if (movementList.SelectedValue != null)
            {
                myMovement = movementList.SelectedValue.ToString();
            }
            currentWeightInspection.Movement = myMovement;
            currentWeightInspection.PanTicketNumber = this.PanTicketNum.Text;
            currentWeightInspection.PermitNumber = this.PermitNumber.Text;
            currentWeightInspection.NetWeight = App.myGlobals.currentInspection.NetWeight;
            currentWeightInspection.ServicePointId = Convert.ToInt32(servicePointList.SelectedValue);
            currentWeightInspection.Quantity = Convert.ToInt32(this.Quantity.Text);
            currentWeightInspection.InspectionFactorDatas = null;

            FeeDefinition feeToBeSelected = null;
            // When a weight inspection already exists globally, its weighmaster and start and end
            // times carry over to the new one; Invoices is cleared on the existing global object,
            // not on the new one.
            if (App.myGlobals.currentWeightInspection != null)
            {
                currentWeightInspection.WeighMaster = App.myGlobals.currentWeightInspection.WeighMaster;
                currentWeightInspection.Quantity = Convert.ToInt32(this.Quantity.Text);
                App.myGlobals.currentWeightInspection.Invoices = null;
                currentWeightInspection.StartDateTime = App.myGlobals.currentWeightInspection.StartDateTime;
                currentWeightInspection.EndDateTime = App.myGlobals.currentWeightInspection.EndDateTime;
            }
            // The case labels match the combo item text chosen by the function-key handler below,
            // e.g. F11 selects index 2, which is expected to read "Weights Y (F11)". The Y and
            // 1-and-2 types also clear the Inspector.
            switch (WeightComboBox.Text)
            {
                case "AMA Weights (F8)":
                    currentWeightInspection.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.SelectedCertificate == "Commodity Weights (AMA Official)").FirstOrDefault();
                    break;
                case "Weights X (F9)":
                    currentWeightInspection.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.SelectedCertificate == "Class X Weights (Official)").FirstOrDefault();
                    break;
                case "Weights Y (F11)":
                    currentWeightInspection.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.SelectedCertificate == "Class Y Weights (Official)").FirstOrDefault();
                    currentWeightInspection.Inspector = null;
                    break;
                case "Weights 1 and 2 (F12)":
                    currentWeightInspection.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)").FirstOrDefault();
                    currentWeightInspection.Inspector = null;
                    break;
                default:
                    break;
            }


            // Navigation and Show run only when the popup is not already open, so a second click
            // while it is showing changes nothing on screen.
            if (!this.weightCertPopup.IsOpen)
            {
                // The panel is detached from the page grid before any window can take it as
                // content.
                commodityCertGrid.Children.Remove(RadWeightSelectionPopup);

                // A new selection window replaces the one closed at the top of this method, so it
                // can be shown again later.
                weightCertSelectPopup = new Telerik.Windows.Controls.RadWindow();
                // The weight certificate page opens in "edit" mode with the inspection built
                // above; feeToBeSelected is always null here.
                WeightCertContentFrame.Navigate(new WeightCertificate(currentWeightInspection, "edit", mainWindow, feeToBeSelected, true, oldFocus, false));
                weightCertPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                weightCertPopup.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                this.RadWeightCertPopup.Visibility = Visibility.Visible;
                // The certificate panel becomes the window's content and is made visible only when
                // it is shown.
                this.weightCertPopup.Content = RadWeightCertPopup;
                this.weightCertPopup.Show();

            }
        }

        /// <summary>
        /// Each function key sets the combo index and then calls RadButton_Click with null
        /// arguments. The index order must match WeightComboBox's item order, or the switch there
        /// picks the wrong certificate type.
        /// </summary>
        private void RadWeightSelectionPopup_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.IsDown)
            {
                if (e.Key == Key.F8)
                {
                    this.WeightComboBox.SelectedIndex = 0;
                    this.RadButton_Click(null, null);
                }
                else if (e.Key == Key.F9)
                {
                    this.WeightComboBox.SelectedIndex = 1;
                    this.RadButton_Click(null, null);
                }
                else if (e.Key == Key.F11)
                {
                    this.WeightComboBox.SelectedIndex = 2;
                    this.RadButton_Click(null, null);
                }
                else if (e.Key == Key.F12)
                {
                    this.WeightComboBox.SelectedIndex = 3;
                    this.RadButton_Click(null, null);
                }
            }
        }


        /// <summary>
        /// When focus leaves, the combo text is reset to the selected consignee's Name, so partly
        /// typed text is replaced by the chosen entry.
        /// </summary>
        private void consigneeList_LostFocus(object sender, RoutedEventArgs e)
        {
            if (this.consigneeList.SelectedItem != null)
            {
                var myConsignee = (POCO_Entities.Consignee)this.consigneeList.SelectedItem;
                this.consigneeList.Text = myConsignee.Name;
            }
        }


        /// <summary>
        /// The company item is assigned as the location list's selected item. Only when that yields
        /// a SelectedValue is it stored as a string in configLocationId; otherwise the old value
        /// remains.
        /// </summary>
        private void companyList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.companyList.SelectedItem != null)
            {
                this.locationList.SelectedItem = this.companyList.SelectedItem;

                if (this.locationList.SelectedValue != null)
                {
                    configLocationId = this.locationList.SelectedValue.ToString();
                }
            }
        }



        /// <summary>
        /// Closing here ends the ShowDialog call in starlinkGotFocus, which then reads the chosen
        /// StarLink and Positive/Negative values.
        /// </summary>
        private void StarlinkButton_Click(object sender, RoutedEventArgs e)
        {
            this.starlinkPopup.Close();
        }


        /// <summary>
        /// The trailing digits of the focused text box's name select the factor slot. For example,
        /// "TextBox7" gives slot 7, which finds Label7 and TextBox7 in FactorsPanel. Any failure is
        /// swallowed by the empty catch, such as a name without digits (Convert.ToInt64 of ""
        /// throws) or a missing label.
        /// </summary>
        private void starlinkGotFocus(object sender, RoutedEventArgs e)
        {
            try
            {
                txtbox = (TextBox)sender;
                string lookfor = @"(\d+)$";
                System.Text.RegularExpressions.Match match = System.Text.RegularExpressions.Regex.Match(txtbox.Name, lookfor);

                var slot = Convert.ToInt64(match.Value);

                TextBlock labelName = (TextBlock)this.FactorsPanel.FindName("Label" + slot);
                // Only slots whose label reads "STLK" open the StarLink popup; other slots just
                // keep focus.
                if (labelName.Text == "STLK")
                {
                    string starlink = "";
                    string posneg = "";

                    // StarlinkRemark holds "name,posneg". For example, "X,Positive" gives starlink
                    // "X" and posneg "Positive". A remark without a comma throws on splittst[1],
                    // and the catch then skips the popup.
                    if (!(string.IsNullOrWhiteSpace(this.StarlinkRemark)))
                    {
                        string[] splittst = StarlinkRemark.Split(',');
                        starlink = splittst[0];
                        posneg = splittst[1];

                    }

                    if (!(string.IsNullOrWhiteSpace(starlink)))
                    {

                        this.StarlinkComboBox.Text = starlink;
                    }
                    else
                    {
                        // With no stored StarLink name, the first combo entry is preselected.
                        this.StarlinkComboBox.SelectedIndex = 0;
                    }

                    if (!(string.IsNullOrWhiteSpace(posneg)))
                    {
                        this.PosNegComboBox.Text = posneg;
                    }


                    this.StarlinkComboBox.IsTabStop = true;
                    this.StarlinkComboBox.Focus();
                    this.StarlinkComboBox.IsHighlighted = true;
                    // A new window is created on each qualifying focus, and the Closed handler is
                    // attached to that new instance.
                    this.starlinkPopup = new Telerik.Windows.Controls.RadWindow();

                    this.starlinkPopup.Height = 144;
                    this.starlinkPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                    this.starlinkPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                    this.starlinkPopup.Header = "StarLink Selection";
                    this.starlinkPopup.Margin = new Thickness(0);
                    this.starlinkPopup.Width = 283;
                    this.StarlinkPopupPanel.Visibility = Visibility.Visible;
                    this.starlinkPopup.Content = StarlinkPopupPanel;
                    this.starlinkPopup.Closed += new EventHandler<Telerik.Windows.Controls.WindowClosedEventArgs>(starlinkPopup_Closed);

                    this.starlinkPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                    this.starlinkPopup.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                    // ShowDialog blocks until the popup closes, so the code below runs with
                    // whatever the user chose.
                    this.starlinkPopup.ShowDialog();

                    // A selected StarLink writes "1" for Positive and "0" for anything else into
                    // the slot's text box. It also saves the pair as the remark that prefills the
                    // combos next time.
                    TextBox txtName = (TextBox)this.FactorsPanel.FindName("TextBox" + slot);
                    if (this.StarlinkComboBox.SelectedValue != null)
                    {
                        if (this.PosNegComboBox.Text == "Positive")
                        {
                            txtName.Text = "1";
                        }
                        else
                        {
                            txtName.Text = "0";
                        }

                        this.StarlinkRemark = StarlinkComboBox.Text + "," + this.PosNegComboBox.Text;
                    }

                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Rebuilds SpecialGradeList from the selected rows, then closes the popup and
        /// recalculates, so CalculateGrade sees the new list.
        /// </summary>
        private void SpecialGradesButton_Click(object sender, EventArgs e)
        {
            this.SpecialGradeList = new List<string>();
            foreach (var i in SpecialGradesGrid.SelectedItems)
            {
                SpecialGrade sg = (SpecialGrade)i;
                this.SpecialGradeList.Add(sg.MyValue);
            }

            this.specialGradesPopup.Close();
            this.CalculateGrade();
        }

        /// <summary>
        /// Clearing Content detaches the shared panel, so a new window can host it; a WPF element
        /// can have only one logical parent.
        /// </summary>
        private void specialGradesPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            this.specialGradesPopup.Content = null;
        }

        /// <summary>
        /// Opens the special grade picker only when the grain code, matched as typed without
        /// upper-casing, finds an abbreviation that has at least one limit.
        /// </summary>
        private void SpecialGrades_Click(object sender, RoutedEventArgs e)
        {


            var accAbb = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == this.grainCode.Text).FirstOrDefault();
            if (accAbb != null)
            {
                var limitList = App.myGlobals.limitList.Where(x => x.ACCAbbreviationId == accAbb.ACCAbbreviationId).ToList();
                if (limitList.Count > 0)
                {
                    // Limits with a blank special grade, or one containing "%%value%%" or "XX",
                    // are left out of the choices.
                    var limitList2 = limitList.Where(x => x.SpecialGrade != null && x.SpecialGrade != "" && !x.SpecialGrade.Contains("%%value%%") && !x.SpecialGrade.Contains("XX")).Distinct().ToList();
                    var sgList = limitList2.Select(limit => new SpecialGrade()
                    {
                        MyValue = limit.SpecialGrade.Trim()
                    }).ToList();

                    // The pass below removes repeats by string value, whatever equality
                    // SpecialGrade uses for Distinct.
                    sgList = sgList.Where(x => x.MyValue != null).Distinct().ToList();

                    var duplicates = new List<string>();
                    var seen = new List<string>();

                    // duplicates collects every repeat occurrence of a value. Removing the first match
                    // once per repeat leaves exactly one entry per value. For example, A, A, B
                    // gives duplicates = [A], and the list becomes A, B.
                    foreach (var item in sgList)
                    {
                        if (!(seen.Contains(item.MyValue)))
                        {
                            seen.Add(item.MyValue);
                        }
                        else
                        {
                            duplicates.Add(item.MyValue);
                        }

                    }

                    foreach (var item in duplicates)
                    {
                        sgList.Remove(sgList.Where(x => x.MyValue == item).FirstOrDefault());
                    }
                    // Removes the panel from the page grid before it becomes the content of the
                    // new window.
                    this.commodityCertGrid.Children.Remove(SpecialGradesStackPanel);

                    // Setting a new source and rebinding reloads the grid;
                    // SpecialGradesGrid_DataLoaded then reselects the grades saved earlier.
                    SpecialGradesGrid.ItemsSource = sgList;
                    SpecialGradesGrid.Rebind();
                    // Height 250 and width 350 fix the popup size; ShowDialog below blocks until
                    // the save button or the close box ends it.
                    this.specialGradesPopup = new Telerik.Windows.Controls.RadWindow();
                    this.specialGradesPopup.Height = 250;
                    this.specialGradesPopup.Width = 350;
                    this.specialGradesPopup.Header = "Pick Special Grades";
                    this.SpecialGradesStackPanel.Visibility = Visibility.Visible;
                    this.specialGradesPopup.Content = SpecialGradesStackPanel;
                    this.specialGradesPopup.Closed += new EventHandler<Telerik.Windows.Controls.WindowClosedEventArgs>(this.specialGradesPopup_Closed);

                    this.specialGradesPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                    this.specialGradesPopup.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                    this.specialGradesPopup.ShowDialog();
                }
            }
        }

        /// <summary>
        /// Each saved value selects every grid row with the same MyValue, so reopening the picker
        /// shows the earlier choices; an empty list selects nothing.
        /// </summary>
        private void SpecialGradesGrid_DataLoaded(object sender, EventArgs e)
        {
            if (this.SpecialGradeList.Count > 0)
            {
                foreach (var i in SpecialGradeList)
                {
                    foreach (SpecialGrade myRow in SpecialGradesGrid.Items)
                    {
                        if (i == myRow.MyValue)
                        {
                            this.SpecialGradesGrid.SelectedItems.Add(myRow);

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Puts focus and the current cell on the first row and first column. On an empty grid,
        /// Items[0] throws and the empty catch leaves the grid as it is.
        /// </summary>
        private void AflatoxinGrid_DataLoaded(object sender, EventArgs e)
        {
            try
            {
                AflatoxinGrid.Focus();
                AflatoxinGrid.SelectedItem = AflatoxinGrid.Items[0];
                AflatoxinGrid.CurrentItem = AflatoxinGrid.Items[0];
                AflatoxinGrid.CurrentCellInfo = new GridViewCellInfo(AflatoxinGrid.Items[0], AflatoxinGrid.Columns[0]);
            }
            catch (Exception)
            {
            }

        }

        private void BoolComposite_Click(object sender, RoutedEventArgs e)
        {
            this.BoolComposite.Focus();
        }

        private void AflatoxinGrid_Loaded(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Both boxes must parse as decimal, so blank text fails, turns the border red and keeps
        /// the popup open. Borders are cleared first, so red from an earlier failed save goes away.
        /// </summary>
        private void StonesSavebtn_Click(object sender, RoutedEventArgs e)
        {
            this.StonesCtTxt.ClearValue(TextBox.BorderBrushProperty);
            this.StonesPctTxt.ClearValue(TextBox.BorderBrushProperty);
            bool valid = true;
            decimal val;

            // Both parses share val only to test the text; the values stored below are parsed
            // again with Convert.ToDecimal.
            bool ct = decimal.TryParse(this.StonesCtTxt.Text, out val);

            bool pct = decimal.TryParse(this.StonesPctTxt.Text, out val);
            if (ct != true)
            {
                valid = false;
                StonesCtTxt.BorderBrush = Brushes.Red;
            }

            if (pct != true)
            {
                valid = false;
                this.StonesPctTxt.BorderBrush = Brushes.Red;
            }
            if (valid == true)
            {
                this.stonesPopup.Content = null;
                this.stonesPopup.Close();

                // Values are kept under the keys "ct" and "%", and a later save overwrites the
                // earlier value instead of adding a second entry.
                if (!(string.IsNullOrWhiteSpace(this.StonesCtTxt.Text)))
                {
                    if (stonesValues.ContainsKey("ct"))
                    {
                        stonesValues["ct"] = Convert.ToDecimal(this.StonesCtTxt.Text);
                    }
                    else
                    {
                        stonesValues.Add("ct", Convert.ToDecimal(this.StonesCtTxt.Text));
                    }
                }

                if (!(string.IsNullOrWhiteSpace(this.StonesPctTxt.Text)))
                {
                    if (stonesValues.ContainsKey("%"))
                    {
                        stonesValues["%"] = Convert.ToDecimal(this.StonesPctTxt.Text);
                    }
                    else
                    {
                        stonesValues.Add("%", Convert.ToDecimal(this.StonesPctTxt.Text));
                    }
                }
            }

        }

        /// <summary>
        /// On each edit the threshold must parse as a long; otherwise the box gets a red border of
        /// thickness 1.
        /// </summary>
        private void FumKitThresholdTxt_TextChanged(object sender, TextChangedEventArgs e)
        {
            this.FumKitThresholdTxt.ClearValue(TextBox.BorderBrushProperty);
            this.FumKitThresholdTxt.ClearValue(TextBox.BorderThicknessProperty);
            long val;
            bool numtest = long.TryParse(this.FumKitThresholdTxt.Text, out val);
            if (numtest == true)
            {

                // The first checked radio button, tested in this order, is passed to
                // FUMRadioBtn_Checked, so the new threshold is applied for that option; if none is
                // checked, null is passed.
                RadioButton radioBtn = null;

                if (this.QualFum1RadioBtn.IsChecked.Value)
                {
                    radioBtn = QualFum1RadioBtn;
                }
                else if (this.QualFum2RadioBtn.IsChecked.Value)
                {
                    radioBtn = QualFum2RadioBtn;
                }
                else if (this.QuanFum1RadioBtn.IsChecked.Value)
                {
                    radioBtn = QuanFum1RadioBtn;
                }
                else if (this.QuanFum2RadioBtn.IsChecked.Value)
                {
                    radioBtn = QuanFum2RadioBtn;
                }
                else if (this.QuanFum3RadioBtn.IsChecked.Value)
                {
                    radioBtn = QuanFum3RadioBtn;
                }
                FUMRadioBtn_Checked(radioBtn, null);
            }
            else
            {
                this.FumKitThresholdTxt.BorderBrush = Brushes.Red;
                this.FumKitThresholdTxt.BorderThickness = new Thickness(1);
            }
        }

        /// <summary>
        /// Upper-cases non-blank text, then always runs CorrectionDueToTextChanged, even when the
        /// box is empty.
        /// </summary>
        private void CorrectionDueToTxt_LostFocus(object sender, RoutedEventArgs e)
        {
            if (!(string.IsNullOrWhiteSpace(this.CorrectionDueToTxt.Text)))
            {
                this.CorrectionDueToTxt.Text = this.CorrectionDueToTxt.Text.ToUpper();
            }

            this.CorrectionDueToTextChanged();
        }
    }
}
