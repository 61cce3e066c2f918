/*
 * Fills the Certificate page when it loads. It first hooks keyboard handling on three grids and
 * page navigation, then copies the current inspection from App.myGlobals into the form. Outside
 * "edit" mode it sets the sample, movement and commodity controls, clears the 18 factor slots and
 * refills them. It fills them either by each factor's DisplayOrder or, for an imported Cx or Rx
 * ticket, by matching factor abbreviations to labels. Along the way it stores per-factor values
 * such as IDK stages, fumonisin text and as-is figures in page fields, keeps slot-to-factor ids in
 * factor_textbox_Dictionary and keeps reinspected slot numbers in reinspectedItems. The pan
 * ticket's Cx or Rx marker, the mode and certType then choose which correction, reinspection, view
 * and unofficial controls are shown, and correct or reinspect mode ends by focusing the first
 * factor box.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Timers;
using System.Windows.Media.Animation;
using System.Text.RegularExpressions;
using POCO_Entities;
using System.Threading;
namespace BRIROTOR
{
    public partial class Certificate : Page
    {
        /// <summary>
        /// Runs as the page's Loaded handler. mode must not be null, because it is lowercased
        /// before any other check. currentInspection must be set, because its members are read
        /// throughout without null checks.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // Each grid gets a provider built around that same grid before its KeyDown handler is
            // attached. The aflatoxin, unofficial fees and selected fees grids all follow this
            // two-step pattern.
            AflatoxinGrid.KeyboardCommandProvider = new CustomKeyboardProvider(AflatoxinGrid);
            AflatoxinGrid.KeyDown += new System.Windows.Input.KeyEventHandler(AflatoxinGrid_KeyDown);

            // These two selections come before the mode check, so they are applied in every mode,
            // edit included.
            companyList.SelectedValue = App.myGlobals.currentInspection.CustomerConfigId;
            locationList.SelectedValue = App.myGlobals.currentInspection.CustomerConfigLocationId;
            // Allows the UnofficialFeesGrid to see keypresses
            UnofficialFeesGrid.KeyboardCommandProvider = new CustomKeyboardProvider(UnofficialFeesGrid);
            UnofficialFeesGrid.KeyDown += new System.Windows.Input.KeyEventHandler(UnofficialFeesGrid_KeyDown);

            // Allows to control F and F5
            this.NavigationService.Navigating += new NavigatingCancelEventHandler(OnNavigating);

            SelectedUnofficialFeesGrid.KeyboardCommandProvider = new CustomKeyboardProvider(SelectedUnofficialFeesGrid);
            SelectedUnofficialFeesGrid.KeyDown += new System.Windows.Input.KeyEventHandler(SelectedUnofficialFeesGrid_KeyDown);

            // isLoaded turns true before any of the controls below are filled, so it is already
            // true while their values change.
            isLoaded = true;
            //initialize sample
            if (mode.ToLower() != "edit")
            {
                // Everything up to the else branch runs for every mode except "edit", compared
                // without regard to case. Sample depth controls appear only for these six exact,
                // case-sensitive method texts. For any other text their visibility is left alone,
                // and the depth text is overwritten only when the inspection has a depth.
                if (SampleMethodComboBox.Text == "Probe" || SampleMethodComboBox.Text == "Mech. Probe" || SampleMethodComboBox.Text == "On-Site Probe" || SampleMethodComboBox.Text == "Mechanical Probe" || SampleMethodComboBox.Text == "Double probe" || SampleMethodComboBox.Text == "Local Probe")
                {
                    SampleDepth.Visibility = Visibility.Visible;
                    SampleDepthLabel.Visibility = Visibility.Visible;
                    if (App.myGlobals.currentInspection.SampleDepth != null)
                        SampleDepth.Text = App.myGlobals.currentInspection.SampleDepth.ToString();
                }
                // countryList gets the export country only when it is already visible, so a hidden
                // list keeps its earlier selection.
                if (countryList.Visibility == Visibility.Visible)
                    countryList.SelectedValue = App.myGlobals.currentInspection.ExportCountryId;

                // A null Movement hides the movement list and blanks its default label. "Local"
                // and "Export" also hide the list but show a fixed sentence. Any other value
                // leaves both controls unchanged.
                if (App.myGlobals.currentInspection.Movement == null)
                {
                    movementList.Visibility = Visibility.Collapsed;
                    movementDefault.Content = "";
                }
                else
                {
                    switch (App.myGlobals.currentInspection.Movement)
                    {
                        case "Local":
                            movementList.Visibility = Visibility.Collapsed;
                            movementDefault.Content = "Movement is Local";
                            break;

                        case "Export":
                            movementList.Visibility = Visibility.Collapsed;
                            movementDefault.Content = "Movement is Export";
                            break;

                        default:
                            break;
                    }
                }

                PanTicketNum.Text = App.myGlobals.currentInspection.PanTicketNumber;
                // This test is case-sensitive and finds "Rx" or "Cx" anywhere in the ticket, while
                // the later tests lowercase the text and check only its start or end. So "rx1234"
                // skips the surrendered box here but is still treated as a reinspection below, and
                // "12Cx34" sets the box here but matches neither panel below. A null
                // BoolSurrendered leaves the checkbox as it was.
                if(PanTicketNum.Text.Contains("Rx") || PanTicketNum.Text.Contains("Cx"))
                {
                    if (App.myGlobals.currentInspection.BoolSurrendered != null)
                        SurrenderedCheckBox.IsChecked = App.myGlobals.currentInspection.BoolSurrendered;
                }
                // The inspection's ACCAbbreviationId must exist in accAbbreviationList.
                // FirstOrDefault returns null when nothing matches, and acc is dereferenced on the
                // next line.
                ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == App.myGlobals.currentInspection.ACCAbbreviationId).FirstOrDefault();
                
                CreateOrBetterWindow(acc.Abbreviation);
                // The first non-null of CommodityId, ClassId and SubclassId decides how deep the
                // selection goes. A commodity-level code hides the class and subclass controls. A
                // class-level code fills the class list with that commodity's classes and selects
                // the class. A subclass-level code fills both lists and walks up Subclass.Class to
                // find the commodity. The class branch leaves the subclass controls' visibility as
                // it was.
                if (acc.CommodityId != null)
                {
                    CommodityComboBox.SelectedValue = acc.CommodityId;
                    ClassComboBox.Visibility = Visibility.Hidden;
                    ClassLbl.Visibility = Visibility.Hidden;
                    SubclassComboBox.Visibility = Visibility.Hidden;
                    SubclassLbl.Visibility = Visibility.Hidden;
                }
                else if (acc.ClassId != null)
                {
                    CommodityComboBox.SelectedValue = acc.Class.CommodityId;
                    // The class list is rebuilt from classList on each load, filtered to the
                    // code's commodity and sorted by name, before the class is selected in it.
                    ClassComboBox.ItemsSource = App.myGlobals.classList.Where(x => x.CommodityId == acc.Class.CommodityId).OrderBy(x => x.Name);
                    ClassComboBox.Visibility = Visibility.Visible;
                    ClassLbl.Visibility = Visibility.Visible;
                    ClassComboBox.SelectedValue = acc.ClassId.Value;
                }
                else if (acc.SubclassId != null)
                {
                    CommodityComboBox.SelectedValue = acc.Subclass.Class.CommodityId;
                    ClassComboBox.ItemsSource = App.myGlobals.classList.Where(x => x.CommodityId == acc.Subclass.Class.CommodityId).OrderBy(x => x.Name);
                    ClassComboBox.Visibility = Visibility.Visible;
                    ClassLbl.Visibility = Visibility.Visible;
                    ClassComboBox.SelectedValue = acc.Subclass.ClassId;
                    SubclassComboBox.ItemsSource = App.myGlobals.subclassList.Where(x => x.ClassId == acc.Subclass.ClassId).OrderBy(x => x.Name);
                    SubclassComboBox.Visibility = Visibility.Visible;
                    SubclassLbl.Visibility = Visibility.Visible;
                    SubclassComboBox.SelectedValue = acc.SubclassId.Value;
                }

                // Resets all 18 slots. The controls must exist as TextBoxN, LabelN and UnitLblN,
                // because the casts and property sets have no null check. Every box gets
                // Page_KeyDown here, and only boxes that the DisplayOrder fill writes into lose it
                // again. Every unit label loses units_MouseDown here, and only those filled slots
                // get it back.
                for (int i = 1; i <= 18; i++) //Clear out textboxes, labels and units before filling
                {
                    TextBox temptextBox = (TextBox)FactorsPanel.FindName("TextBox" + i);
                    temptextBox.Text = "";
                    temptextBox.IsEnabled = true;
                    temptextBox.KeyDown += new System.Windows.Input.KeyEventHandler(this.Page_KeyDown);
                    temptextBox.BorderThickness = new Thickness(1);
                    // The 1-pixel border and this brush are the default look. The DisplayType
                    // check below replaces them with a 2-pixel colored border for Required,
                    // Optional and Extra factors.
                    temptextBox.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FFBCCDE5");
                    TextBlock templabel = (TextBlock)FactorsPanel.FindName("Label" + i);
                    templabel.Text = "";

                    TextBlock tempunit = (TextBlock)FactorsPanel.FindName("UnitLbl" + i);
                    tempunit.Text = "";
                    tempunit.Foreground = System.Windows.Media.Brushes.Black;
                    tempunit.FontSize = 12;
                    tempunit.MouseDown -= new System.Windows.Input.MouseButtonEventHandler(this.units_MouseDown);
                }
                // noFactors chooses between the two fill paths below. False fills slots by
                // DisplayOrder, and true matches factors to labels by abbreviation.
                bool noFactors = false;
                // The marker test lowercases the ticket and accepts "cx" or "rx" at either end, as
                // in "CX1234" or "1234rx". Any other ticket skips the service lookup and keeps
                // noFactors false.
                if (PanTicketNum.Text.ToLower().StartsWith("cx") || PanTicketNum.Text.ToLower().StartsWith("rx") || PanTicketNum.Text.ToLower().EndsWith("rx") || PanTicketNum.Text.ToLower().EndsWith("cx"))
                {
                    if (mostRecentGlobal == null)
                    {
                        // The pan ticket minus its first two characters is sent to the service, so
                        // a "Cx" or "Rx" prefix is stripped before lookup. A ticket matched only
                        // by the suffix has its last two characters removed instead. The
                        // result is cached in mostRecentGlobal, so the service is only called when
                        // nothing is cached yet.
                        mostRecentGlobal = App.WCFClient.CheckInspectionPanTixs(App.myGlobals.currentCompanyConfig.InspectionCompanyId, (PanTicketNum.Text.ToLower().StartsWith("cx") || PanTicketNum.Text.ToLower().StartsWith("rx")) ? PanTicketNum.Text.Remove(0,2) : PanTicketNum.Text.Remove(PanTicketNum.Text.Length - 2), null, App.myGlobals.session.ActiveSessionId);
                    }
                    // noFactors turns true only when the looked-up record exists and its
                    // IsImported is true. A null result, or an IsImported of false or null, keeps
                    // the DisplayOrder path.
                    if(mostRecentGlobal != null)
                        if (mostRecentGlobal.IsImported == true && mostRecentGlobal.IsImported != null)
                        {
                            noFactors = true;
                        }
                }
                if(noFactors == false)
                {
                // Factors are handled in the order the collection yields them, and that order
                // decides which factor wins a shared slot.
                foreach (InspectionFactorData data in App.myGlobals.currentInspection.InspectionFactorDatas) //Fills in factors
                {
                    // Slots are named TextBox1 to TextBox18, so DisplayOrder 0 has no control. It
                    // is moved to slot 1, where it shares the slot with any factor whose
                    // DisplayOrder is really 1. The factor whose value fills the box keeps the
                    // dictionary entry.
                    if (data.DisplayOrder == 0)//Can't find factors that are 0, they are missing.
                        data.DisplayOrder = 1;
                    // The dictionary maps slot number to FactorId. A second factor on the same
                    // slot replaces the first only while the slot's box is still empty.
                    if(factor_textbox_Dictionary.ContainsKey(data.DisplayOrder))
                    {
                        if (String.IsNullOrEmpty(((TextBox)FactorsPanel.FindName("TextBox" + data.DisplayOrder)).Text))
                            factor_textbox_Dictionary[data.DisplayOrder] = data.FactorId;
                    }
                    else
                    {
                        factor_textbox_Dictionary.Add(data.DisplayOrder, data.FactorId);
                    }
                    // DisplayOrder must name an existing slot, 1 to 18 after the remap of 0,
                    // because this box is used below without a null check.
                    TextBox TEXTBOX = (TextBox)FactorsPanel.FindName("TextBox" + data.DisplayOrder);
                    // The StarLink focus handler is attached even when the box is already filled,
                    // so it is hooked once for each StarLink record that reaches this line.
                    if(data.FactorId == (long)FactorValueId.StarLink)
                    {
                        TEXTBOX.GotFocus += new System.Windows.RoutedEventHandler(this.starlinkGotFocus);

                    }
                    // Only an empty box is filled. The earlier loop cleared all 18 boxes, so in
                    // practice the first factor that lands on a slot wins the text, label and
                    // unit. A later duplicate only updates the GotFocus hook.
                    if (String.IsNullOrEmpty(TEXTBOX.Text)) //Do this to not overwrite accepted factors.
                    {
                        // Removes the Page_KeyDown subscription that the clearing loop added, now
                        // that the box holds a factor value.
                        TEXTBOX.KeyDown -= new System.Windows.Input.KeyEventHandler(this.Page_KeyDown);
                        TextBlock LABEL = (TextBlock)FactorsPanel.FindName("Label" + data.DisplayOrder);
                        TextBlock UNIT = (TextBlock)FactorsPanel.FindName("UnitLbl" + data.DisplayOrder);
                        UNIT.MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.units_MouseDown);
                        LABEL.MouseDown += new System.Windows.Input.MouseButtonEventHandler(this.FactorLbl_MouseDown);
                        // A factor not attached to its record is looked up by id in factorList. If
                        // that also fails, the label gets two spaces and the text box is still
                        // filled.
                        if(data.Factor == null)
                        {
                            data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                        }
                        if (data.Factor == null)
                            LABEL.Text = "  ";
                        else
                            LABEL.Text = data.Factor.Abbreviation;

                        TEXTBOX.Text = data.DisplayValue;


                        // Factor id 159 keeps its certificate text and IDW value in page fields
                        // rather than in a control.
                        if (data.FactorId == 159)
                        {
                            txtBoxDON = data.CertificateText;
                            IDWValueDON = data.IDWValue;
                        }

                        // For the IDK factor, the stage counts and gram weight are turned into
                        // strings. When stage 1 has text, each is cut at the first '.' to its
                        // whole part, so "3.00" and "250.0" become "3" and "250". An empty stage 2
                        // builds "3 insect-damaged kernels per 250 grams." with IDKStage 1;
                        // otherwise the two-line, two-stage sentence is built with IDKStage 2.
                        if (data.FactorId == (long)FactorValueId.IDK)
                        {
                            txtBoxStage1 = data.Stage1Value.ToString();
                            txtBoxStage2 = data.Stage2Value.ToString();
                            txtBoxWeight = data.Grams.ToString();
                            txtBoxIDKTotal = data.DisplayValue.ToString();

                            if (txtBoxStage1 != "")
                            {
                                string[] stage1temp = txtBoxStage1.Split('.');
                                string[] stage2temp = txtBoxStage2.Split('.');
                                string[] weighttemp = txtBoxWeight.Split('.');
                                Stage1txtBox.Text = stage1temp[0];
                                Stage2txtBox.Text = stage2temp[0];
                                WeighttxtBox.Text = weighttemp[0];

                                txtBoxStage1 = Stage1txtBox.Text;
                                txtBoxStage2 = Stage2txtBox.Text;
                                txtBoxWeight = WeighttxtBox.Text;
                            }
                            if (txtBoxStage2 == "" || txtBoxStage2 == null)
                            {
                                txtBoxIDK1 = txtBoxStage1 + " insect-damaged kernels per " + txtBoxWeight + " grams.";
                                IDKStage = 1;
                            }
                            else
                            {
                                txtBoxIDK2 = txtBoxStage1 + " insect-damaged kernels per " + txtBoxWeight + " grams (Stage 1) and " + Environment.NewLine + txtBoxStage2 + " insect-damaged kernels per " + txtBoxWeight + " grams (Stage 2).";
                                IDKStage = 2;
                            }
                        }


                        // Factor id 216 keeps its text and values in page fields and remembers
                        // this slot's box in fumonisinTxtBox. Four exact certificate sentences
                        // each check their own radio button. Any other text is judged by the
                        // display value: "2.4" checks QuanFum2RadioBtn and "3" checks
                        // QuanFum1RadioBtn, so the default case needs a non-null DisplayValue.
                        if (data.FactorId == 216)
                        {
                            ActualFUMRemarkTxtBlock.Text = data.CertificateText;
                            FumonisinIDWValue = data.IDWValue;
                            FumonisinDisplayValue = data.DisplayValue;
                            fumonisinTxtBox = TEXTBOX;
                            switch (data.CertificateText)
                            {
                                case "Fumonisin equal to or less than 1 ppm.":
                                    QualFum1RadioBtn.IsChecked = true;
                                    break;

                                case "Fumonisin exceeds 1 ppm.":
                                    QualFum2RadioBtn.IsChecked = true;
                                    break;

                                case "Fumonisin equal to or less than 0.5 ppm.":
                                    QuanFum1RadioBtn.IsChecked = true;
                                    break;

                                case "Fumonisin not detected.":
                                    QuanFum3RadioBtn.IsChecked = true;
                                    break;

                                default:
                                    if (data.DisplayValue.Contains("."))
                                    {
                                        QuanFum2RadioBtn.IsChecked = true;
                                    }
                                    else
                                    {
                                        QuanFum1RadioBtn.IsChecked = true;
                                    }
                                    break;
                            }
                        }

                        // Factor id 614 keeps its certificate text, display value and IDW value in
                        // page fields.
                        if (data.FactorId == 614)
                        {
                            txtBoxZearCertText = data.CertificateText;
                            txtBoxZearValue = data.DisplayValue;
                            ZearIDWValue = data.IDWValue;
                        }

                        // Ids 350, 390 and 522 each keep their certificate text, display value and
                        // MoistureSpecified as a decimal. Convert.ToDecimal turns a null into 0.
                        if (data.FactorId == 350)
                        {
                            AsisOilCertText = data.CertificateText;
                            AsisOilValue = data.DisplayValue;
                            AsisOilCalc = Convert.ToDecimal(data.MoistureSpecified);
                        }

                        if (data.FactorId == 390)
                        {
                            AsisProteinCertText = data.CertificateText;
                            AsisProteinValue = data.DisplayValue;
                            AsisProteinCalc = Convert.ToDecimal(data.MoistureSpecified);
                        }

                        if (data.FactorId == 522)
                        {
                            AsisStarchCertText = data.CertificateText;
                            AsisStarchValue = data.DisplayValue;
                            AsisStarchCalc = Convert.ToDecimal(data.MoistureSpecified);
                        }

                        if (data.FactorId == (long)FactorValueId.Odor)
                        {
                            odorTextValue = data.DisplayValue;
                        }

                        // Both aflatoxin remark fields start out holding the same loaded text.
                        if (data.FactorId == (long)FactorValueId.Aflatoxin)
                        {
                            loadedAflatoxinRemark = data.AflaFormatText;
                            lastAflatoxinRemark = data.AflaFormatText;
                        }

                        // A reinspected factor's label turns red, and its slot number, taken from
                        // the trailing digits of the label name, is added to reinspectedItems;
                        // "Label12" adds 12. Every label name ends in digits, so the match always
                        // has a value to convert.
                        if (data.IsReinspected == true)
                        {
                            LABEL.Foreground = System.Windows.Media.Brushes.Red;
                            var pattern = @"(\d+)$";
                            var match = Regex.Match(LABEL.Name, pattern);

                            Int64 tempLabelInt = Convert.ToInt64(match.Value);
                            reinspectedItems.Add(tempLabelInt);
                        }

                        // The unit label takes the factor's unit text, with the same color and
                        // size the clearing loop set.
                        UNIT.Text = data.Units;
                        UNIT.Foreground = System.Windows.Media.Brushes.Black;
                        UNIT.FontSize = 12;
                        
                        // A blank or unrecognized DisplayType keeps the default 1-pixel border
                        // from the clearing loop.
                        if (!String.IsNullOrWhiteSpace(data.DisplayType))
                        {
                            if (data.DisplayType == "Required")
                            {
                                TEXTBOX.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FFFFEA00");
                                TEXTBOX.BorderThickness = new Thickness(2);
                            }
                            else if (data.DisplayType == "Optional")
                            {
                                TEXTBOX.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF99CC66");
                                TEXTBOX.BorderThickness = new Thickness(2);
                            }
                            else if (data.DisplayType == "Extra")
                            {
                                TEXTBOX.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF3399CC");
                                TEXTBOX.BorderThickness = new Thickness(2);
                            }
                        }
                    }
                }
                }
                // Runs for every certType except the two unofficial ones, after the DisplayOrder
                // fill or in place of it. In the imported path it runs before the abbreviation
                // matching below.
                if (certType != "Unofficial" && certType != "Unofficial Stowage Exam")
                {
                    PutRemainingFactorsInBoxes(App.myGlobals.currentInspection);
                }

                // This block is reached only when mostRecentGlobal was found and imported, so it
                // is non-null here. currentInspection.ACCAbbreviation must be loaded, because its
                // Abbreviation is read directly.
                if (noFactors == true)
                {
                    //Dates remain the same
                    PreviousDatePicker.SelectedDate = mostRecentGlobal.DateOfService;

                    //Grain code pulled from last one entered
                    //Logic here to fill relevant info on the "Previous" tab.
                    grainCode.Text = App.myGlobals.currentInspection.ACCAbbreviation.Abbreviation;
                    // The lost-focus handler is called directly with null arguments, so its grain
                    // code logic runs against the text just set.
                    grainCode_LostFocus(null,null);
                    //Logic here to fill in the factors themselves.
                    //We can pull from import record
                    foreach (InspectionFactorData data in App.myGlobals.currentInspection.InspectionFactorDatas) //Fills in factors
                    {
                        // Any factor whose abbreviation is not already on a label is given the
                        // first empty label. With more than 18 unmatched factors, the extras are
                        // dropped. A null Factor is looked up from factorList first, and is
                        // skipped if it is still not found.
                        if (data.Factor == null)
                        {
                            data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                        }
                        // tempBool records whether any label already shows this factor's
                        // abbreviation, so records sharing an abbreviation take only one label.
                        bool tempBool = false;
                        for(int i = 1; i <= 18; i++)
                        {
                            TextBox TEMPTEXTBOX = (TextBox)FactorsPanel.FindName("TextBox" + i);
                            TextBlock TEMPLABEL = (TextBlock)FactorsPanel.FindName("Label" + i);
                            if(data.Factor != null && TEMPLABEL.Text == data.Factor.Abbreviation)
                            {
                                tempBool = true;
                            }
                        }
                        // An unplaced factor takes the first label that is blank or whitespace.
                        // Its box, unit and dictionary entry are set in the next pass.
                        if(tempBool == false && data.Factor != null)
                        {
                            for (int i = 1; i <= 18; i++)
                            {
                                TextBlock TEMPLABEL = (TextBlock)FactorsPanel.FindName("Label" + i);
                                if (string.IsNullOrWhiteSpace(TEMPLABEL.Text))
                                {
                                    TEMPLABEL.Text = data.Factor.Abbreviation;
                                    break;
                                }
                            }
                        }
                    }
                    foreach (InspectionFactorData data in App.myGlobals.currentInspection.InspectionFactorDatas) //Fills in factors
                    {
                        // The special-factor assignments below run only for the slot whose label
                        // matches the factor's abbreviation.
                        for (int i = 1; i <= 18; i++)
                        {
                            TextBox TEMPTEXTBOX = (TextBox)FactorsPanel.FindName("TextBox" + i);
                            TextBlock TEMPLABEL = (TextBlock)FactorsPanel.FindName("Label" + i);
                            // The unit label, text box and label are all chosen by the
                            // abbreviation match over i, so they point at the same slot.
                            TextBlock TEMPUNIT = (TextBlock)FactorsPanel.FindName("UnitLbl" + i);

                            if (data.Factor != null && TEMPLABEL.Text == data.Factor.Abbreviation)
                            {
                                if (TEMPLABEL.Text == data.Factor.Abbreviation)
                                {
                                    // Records that share an abbreviation all write into this slot,
                                    // so the last one in the collection leaves its DisplayValue.
                                    // The dictionary gains slot i only when the factor id is not
                                    // yet a value, and Add needs i to be a new key. This path sets
                                    // no border colors, leaves Page_KeyDown on the box and
                                    // attaches no unit or label mouse handlers.
                                    TEMPTEXTBOX.Text = data.DisplayValue;
                                    if(factor_textbox_Dictionary.ContainsValue(data.FactorId)==false)
                                    {
                                        factor_textbox_Dictionary.Add(i, data.FactorId);
                                    }
                                }

                                if (data.FactorId == 159)
                                {
                                    txtBoxDON = data.CertificateText;
                                    IDWValueDON = data.IDWValue;
                                }

                                if (data.FactorId == (long)FactorValueId.IDK)
                                {
                                    txtBoxStage1 = data.Stage1Value.ToString();
                                    txtBoxStage2 = data.Stage2Value.ToString();
                                    txtBoxWeight = data.Grams.ToString();
                                    txtBoxIDKTotal = data.DisplayValue.ToString();

                                    if (txtBoxStage1 != "")
                                    {
                                        string[] stage1temp = txtBoxStage1.Split('.');
                                        string[] stage2temp = txtBoxStage2.Split('.');
                                        string[] weighttemp = txtBoxWeight.Split('.');
                                        Stage1txtBox.Text = stage1temp[0];
                                        Stage2txtBox.Text = stage2temp[0];
                                        WeighttxtBox.Text = weighttemp[0];

                                        txtBoxStage1 = Stage1txtBox.Text;
                                        txtBoxStage2 = Stage2txtBox.Text;
                                        txtBoxWeight = WeighttxtBox.Text;
                                    }
                                    if (txtBoxStage2 == "" || txtBoxStage2 == null)
                                    {
                                        txtBoxIDK1 = txtBoxStage1 + " insect-damaged kernels per " + txtBoxWeight + " grams.";
                                        IDKStage = 1;
                                    }
                                    else
                                    {
                                        txtBoxIDK2 = txtBoxStage1 + " insect-damaged kernels per " + txtBoxWeight + " grams (Stage 1) and " + Environment.NewLine + txtBoxStage2 + " insect-damaged kernels per " + txtBoxWeight + " grams (Stage 2).";
                                        IDKStage = 2;
                                    }
                                }


                                if (data.FactorId == 216)
                                {
                                    ActualFUMRemarkTxtBlock.Text = data.CertificateText;
                                    FumonisinIDWValue = data.IDWValue;
                                    FumonisinDisplayValue = data.DisplayValue;
                                    // In this path fumonisinTxtBox points at the slot whose label
                                    // matched the factor's abbreviation.
                                    fumonisinTxtBox = TEMPTEXTBOX;
                                    switch (data.CertificateText)
                                    {
                                        case "Fumonisin equal to or less than 1 ppm.":
                                            QualFum1RadioBtn.IsChecked = true;
                                            break;

                                        case "Fumonisin exceeds 1 ppm.":
                                            QualFum2RadioBtn.IsChecked = true;
                                            break;

                                        case "Fumonisin equal to or less than 0.5 ppm.":
                                            QuanFum1RadioBtn.IsChecked = true;
                                            break;

                                        case "Fumonisin not detected.":
                                            QuanFum3RadioBtn.IsChecked = true;
                                            break;

                                        default:
                                            if (data.DisplayValue.Contains("."))
                                            {
                                                QuanFum2RadioBtn.IsChecked = true;
                                            }
                                            else
                                            {
                                                QuanFum1RadioBtn.IsChecked = true;
                                            }
                                            break;
                                    }
                                }

                                if (data.FactorId == 614)
                                {
                                    txtBoxZearCertText = data.CertificateText;
                                    txtBoxZearValue = data.DisplayValue;
                                    ZearIDWValue = data.IDWValue;
                                }

                                if (data.FactorId == 350)
                                {
                                    AsisOilCertText = data.CertificateText;
                                    AsisOilValue = data.DisplayValue;
                                    AsisOilCalc = Convert.ToDecimal(data.MoistureSpecified);
                                }

                                if (data.FactorId == 390)
                                {
                                    AsisProteinCertText = data.CertificateText;
                                    AsisProteinValue = data.DisplayValue;
                                    AsisProteinCalc = Convert.ToDecimal(data.MoistureSpecified);
                                }

                                if (data.FactorId == 522)
                                {
                                    AsisStarchCertText = data.CertificateText;
                                    AsisStarchValue = data.DisplayValue;
                                    AsisStarchCalc = Convert.ToDecimal(data.MoistureSpecified);
                                }

                                if (data.FactorId == (long)FactorValueId.Odor)
                                {
                                    odorTextValue = data.DisplayValue;
                                }

                                if (data.FactorId == (long)FactorValueId.Aflatoxin)
                                {
                                    loadedAflatoxinRemark = data.AflaFormatText;
                                    lastAflatoxinRemark = data.AflaFormatText;
                                }

                                if (data.IsReinspected == true)
                                {
                                    TEMPLABEL.Foreground = System.Windows.Media.Brushes.Red;
                                    var pattern = @"(\d+)$";
                                    var match = Regex.Match(TEMPLABEL.Name, pattern);

                                    Int64 tempLabelInt = Convert.ToInt64(match.Value);
                                    reinspectedItems.Add(tempLabelInt);
                                }

                                TEMPUNIT.Text = data.Units;
                                TEMPUNIT.Foreground = System.Windows.Media.Brushes.Black;
                                TEMPUNIT.FontSize = 12;
                            }
                        }
                    }
                    
                }
                // Scans every special-grade remark. When several carry the odor factor id, the
                // last one's OdorYesNo is kept.
                foreach(var item in App.myGlobals.currentInspection.InspectionRemarksSpecialGrades)
                {
                    // The null check after the equality test adds nothing, because a null FactorId
                    // already fails the comparison with the odor id.
                    if(item.FactorId == (long)FactorValueId.Odor && item.FactorId != null)
                    {
                        odorComboBoxYesNoLblSelectedPublic = item.OdorYesNo;
                    }
                }
                // These fields are copied for every mode except edit, after either fill path.
                // grainCode is overwritten with acc.Abbreviation even where the imported path set
                // it earlier, and graincodeText keeps the same abbreviation.
                specifiedCheckBox.IsChecked = App.myGlobals.currentInspection.BoolSpecified;
                grainCode.Text = acc.Abbreviation;
                PermitNumber.Text = App.myGlobals.currentInspection.PermitNumber;
                // Bushels reaches CarrierInput through ToString.
                CarrierInput.Text = App.myGlobals.currentInspection.Bushels.ToString();
                BoolBottomSampled.IsChecked = App.myGlobals.currentInspection.BoolBottomNotSampled;
                graincodeText = acc.Abbreviation;
            }
            else
            {
                // This branch is edit mode and copies no inspection values. The pan ticket box
                // gets focus unless f5Pressed is set.
                if(f5Pressed == false)
                {
                    PanTicketNum.Focus();
                }
                if (certType == "Unofficial Stowage Exam")
                {
                    // For an unofficial stowage exam, the MISC abbreviation must exist in
                    // accAbbreviationList, because abbre is dereferenced. After the stowage box is
                    // checked, its click handler is run directly.
                    ACCAbbreviation abbre = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == "MISC").FirstOrDefault(); //This is fine, we need the id
                    CommodityComboBox.SelectedValue = abbre.CommodityId;
                    BoolStowageExam.IsChecked = true;
                    BoolStowageExam_Click(null, null);
                    grainCode.Text = "MISC";
                }
            }
            // Runs in every mode. A ticket such as "Cx1234" shows the correction panel and hides
            // the reinspection panel. A ticket that matches both markers, such as "cx12rx", runs
            // this block and then the reinspection block, which overwrites the header and
            // collapses CorrectedPanel.
            if (PanTicketNum.Text.ToLower().StartsWith("cx") || PanTicketNum.Text.ToLower().EndsWith("cx")) //Certificate is a Correction
            {
                CorrectionReinspectionPanel_Header.Content = "Corrected Certificate Information";
                CorrectionReinspectionPanel.Visibility = Visibility.Visible;
                ReinspectionPanel.Visibility = Visibility.Collapsed;
                CorrectedPanel.Visibility = Visibility.Visible;
                // When the proofing bar is selected, Save and Clear keep whatever visibility they
                // already had.
                if(mainWindow.proofingBar.IsSelected != true)
                {
                    SaveBtn.Visibility = Visibility.Visible;
                    ClearBtn.Visibility = Visibility.Visible;
                }
                // The user-fee box is hidden for corrections and reinspections alike.
                BoolUserFee.Visibility = Visibility.Collapsed;
                CorrectionChargeCheckBox.IsChecked = App.myGlobals.currentInspection.BoolCxCharge;
                AllOtherResultsCheckBox.Visibility = Visibility.Collapsed;

                //Default the Delivery Checkbox for Cx
                BoolDelivery.IsChecked = false;

                // The old certificate number and correction reason are copied together, and only
                // when the previous-number box is empty. The date is checked separately, so a date
                // already set from an imported record is kept.
                if (string.IsNullOrWhiteSpace(PreviousNumberTxt.Text))
                {
                    PreviousNumberTxt.Text = App.myGlobals.currentInspection.OldCertificateNumber;
                    CorrectionDueToTxt.Text = App.myGlobals.currentInspection.CorrectionDueTo;
                }
                if (PreviousDatePicker.SelectedDate == null)
                {
                    PreviousDatePicker.SelectedDate = App.myGlobals.currentInspection.DateOfOldCert;
                }
                // Any exception from the stage handler or grading is caught and dropped, so a
                // grading failure does not stop the rest of the load.
                try
                {
                    Stage1RadioBtn_Checked(null, null);
                    CalculateGrade();
                }
                catch (Exception ex)
                {
                    ex.ToString();
                }
            }
            if (PanTicketNum.Text.ToLower().StartsWith("rx") || PanTicketNum.Text.ToLower().EndsWith("rx")) //Certificate is a Reinspection
            {
                // A reinspection shows ReinspectionPanel and hides both correction panels.
                CorrectionReinspectionPanel_Header.Content = "Reinspection";
                CorrectionReinspectionPanel.Visibility = Visibility.Visible;
                ReinspectionPanel.Visibility = Visibility.Visible;
                //Set initial Corrected value to reflect the evaluation being a 'Reprobe'
                //BoolBasis is a bit not a bool and cannot be null
                //Thus its checked/false states represent "ReProbe" slected or "Retest" selected
                //So we use inverse logic if BoolBasis is false then Reprobe was selected.
                if (!App.myGlobals.currentInspection.BoolBasis)
                {
                    // When BoolBasis is true nothing is checked here, so the radio buttons keep
                    // their current state.
                    ReProbeRadioBtn.IsChecked = true;
                }

                CorrectionPanel.Visibility = Visibility.Collapsed;
                CorrectedPanel.Visibility = Visibility.Collapsed;
                if (mainWindow.proofingBar.IsSelected != true)
                {
                    SaveBtn.Visibility = Visibility.Visible;
                    ClearBtn.Visibility = Visibility.Visible;
                }
                BoolUserFee.Visibility = Visibility.Collapsed;
                // Here the two blocks differ: a correction hides AllOtherResultsCheckBox and sets
                // CorrectionChargeCheckBox, while a reinspection sets AllOtherResultsCheckBox from
                // BoolRxAllOther.
                AllOtherResultsCheckBox.IsChecked = App.myGlobals.currentInspection.BoolRxAllOther;

                //Default the Delivery Checkbox for Rx
                BoolDelivery.IsChecked = false;

                // The copy rule matches the correction block: number and reason are copied
                // together when the number box is empty, and the date only when no date is set.
                if (string.IsNullOrWhiteSpace(PreviousNumberTxt.Text))
                {
                    PreviousNumberTxt.Text = App.myGlobals.currentInspection.OldCertificateNumber;
                    CorrectionDueToTxt.Text = App.myGlobals.currentInspection.CorrectionDueTo;
                }
                if (PreviousDatePicker.SelectedDate == null)
                {
                    PreviousDatePicker.SelectedDate = App.myGlobals.currentInspection.DateOfOldCert;
                }

                // As in the correction block, exceptions from the stage handler and grading are
                // discarded.
                try
                {
                    Stage1RadioBtn_Checked(null, null);
                    CalculateGrade();
                }
                catch (Exception ex)
                {
                    ex.ToString();
                }
            }
            // View mode looks up the code by the grainCode text, which the non-edit branch set
            // from acc.Abbreviation. A code not found in the list skips the special grades.
            if(mode.ToLower() == "view")
            {
                //We want to fill all special grades assigned to this instance of COMMODITY, so iterate the ACC.Limit records and  fetch the special grades

                POCO_Entities.ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == grainCode.Text).FirstOrDefault(); //This is fine, maintain id
                if (acc != null)
                {
                    List<Limit> limitList = App.myGlobals.limitList.Where(x => x.ACCAbbreviationId == acc.ACCAbbreviationId).ToList();
                    // Limits with blank special grades or with the %%value%% or XX placeholders
                    // are dropped, and the rest are wrapped as SpecialGrade items for the grid.
                    // Once any limit exists for the code, the stack panel is removed even if the
                    // filter leaves nothing and the grid gets an empty list.
                    if (limitList.Count() > 0)
                    {
                        //Get Distinct
                        limitList = limitList.Where(x => x.SpecialGrade != null && x.SpecialGrade != "" && !x.SpecialGrade.Contains("%%value%%") && !x.SpecialGrade.Contains("XX")).Distinct().ToList();
                        //Convert to List of new object type
                        List<SpecialGrade> specialGrades = limitList.Select(limit => new SpecialGrade()
                        {
                            MyValue = limit.SpecialGrade,
                        }).ToList();
                        specialGrades = specialGrades.Where(x => x.MyValue != null).Distinct().ToList();
                        //Hide the specific special grade radio btns
                        commodityCertGrid.Children.Remove(SpecialGradesStackPanel);

                        SpecialGradesGrid.ItemsSource = specialGrades;
                        SpecialGradesGrid.Rebind();
                    }
                }
                // BoolBlackLight is tri-state. Null leaves the three controls as they were. True
                // or false makes all three visible and checks the positive or negative box.
                if(App.myGlobals.currentInspection.BoolBlackLight != null)
                {
                    SyradexBlackLightLabel.Visibility = Visibility.Visible;
                    SyradexBlackLightPositiveCheckbox.Visibility = Visibility.Visible;
                    SyradexBlackLightNegativeCheckbox.Visibility = Visibility.Visible;
                    if (App.myGlobals.currentInspection.BoolBlackLight == true)
                    {
                        SyradexBlackLightPositiveCheckbox.IsChecked = true;
                    }
                    else
                    {
                        SyradexBlackLightNegativeCheckbox.IsChecked = true;
                    }
                }
                
                // Stones are shown only when exactly two records exist for the stones factor. One must
                // have unit "ct" and one "%", or the Value reads below throw. The Add calls also
                // throw if stonesValues already has these keys from an earlier load.
                if (App.myGlobals.currentInspection.InspectionFactorDatas.Where(x => x.FactorId == (long)FactorValueId.Stones).ToList().Count == 2)
                {
                    POCO_Entities.InspectionFactorData stonesCt = App.myGlobals.currentInspection.InspectionFactorDatas.Where(x => x.FactorId == (long)FactorValueId.Stones && x.Units == "ct").FirstOrDefault();
                    POCO_Entities.InspectionFactorData stonesPct = App.myGlobals.currentInspection.InspectionFactorDatas.Where(x => x.FactorId == (long)FactorValueId.Stones && x.Units == "%").FirstOrDefault();
                    stonesValues.Add("ct", Convert.ToDecimal(stonesCt.Value));
                    stonesValues.Add("%", Convert.ToDecimal(stonesPct.Value));
                    // The ct and % display values go to their own boxes, while stonesValues keeps
                    // the raw values as decimals keyed by unit.
                    StonesCtTxt.Text = stonesCt.DisplayValue;
                    StonesPctTxt.Text = stonesPct.DisplayValue;
                }
                // Unlike the Cx and Rx blocks, these calls have no try/catch, so an exception here
                // leaves Page_Loaded. A Cx or Rx ticket in view mode runs grading twice.
                Stage1RadioBtn_Checked(null, null);
                CalculateGrade();
            }
            // This mode test is case-sensitive, while the focus test at the end lowercases mode,
            // so "Correct" skips this block but still gets the focus step. CommodityComboBox.Text
            // must be non-blank, and "wheat" matches in any case.
            if (mode == "correct" || mode == "reinspect") 
            {
                if (!String.IsNullOrWhiteSpace(CommodityComboBox.Text))
                {
                    if (CommodityComboBox.Text.ToLower() == "wheat")
                    {
                        // For wheat, slot 7 is disabled and DEF_Total is removed and then added on
                        // slots 4 to 6. Repeated loads therefore keep one subscription from here
                        // instead of stacking them. Other commodities only remove it, and the
                        // try/catch drops any failure.
                        TextBox textbox7 = (TextBox)FactorsPanel.FindName("TextBox" + 7);
                        textbox7.IsEnabled = false;
                        TextBox textbox4 = (TextBox)FactorsPanel.FindName("TextBox" + 4);
                        TextBox textbox5 = (TextBox)FactorsPanel.FindName("TextBox" + 5);
                        TextBox textbox6 = (TextBox)FactorsPanel.FindName("TextBox" + 6);
                        textbox4.LostFocus -= new RoutedEventHandler(DEF_Total);
                        textbox5.LostFocus -= new RoutedEventHandler(DEF_Total);
                        textbox6.LostFocus -= new RoutedEventHandler(DEF_Total);
                        textbox4.LostFocus += new RoutedEventHandler(DEF_Total);
                        textbox5.LostFocus += new RoutedEventHandler(DEF_Total);
                        textbox6.LostFocus += new RoutedEventHandler(DEF_Total);
                    }
                    else
                    {
                        try
                        {
                            TextBox textbox4 = (TextBox)FactorsPanel.FindName("TextBox" + 4);
                            TextBox textbox5 = (TextBox)FactorsPanel.FindName("TextBox" + 5);
                            TextBox textbox6 = (TextBox)FactorsPanel.FindName("TextBox" + 6);
                            textbox4.LostFocus -= new RoutedEventHandler(DEF_Total);
                            textbox5.LostFocus -= new RoutedEventHandler(DEF_Total);
                            textbox6.LostFocus -= new RoutedEventHandler(DEF_Total);
                        }
                        catch (Exception ex)
                        {
                            ex.ToString();
                        }
                    }
                }
                 
            }
            if (certType == "Unofficial")
            {
                // The grade is matched by the inspection's ACC id and its GrainGrade value. With
                // no match, the combo box keeps its current selection.
                List<Grade> _gradeList = App.myGlobals.gradeList.Where(x => x.ACCAbbreviationId == App.myGlobals.currentInspection.ACCAbbreviationId).ToList();
                Grade grade = _gradeList.Where(x => x.GradeValue == App.myGlobals.currentInspection.GrainGrade).FirstOrDefault();
                if (grade != null)
                {
                    UnofficialGradeComboBox.SelectedItem = grade;
                }
            }
            if (mode.ToLower() == "correct" || mode.ToLower() == "reinspect")
            {
                // TextBox1 is made focusable and focused at once. The queued work item then waits
                // 700 ms on a pool thread, which does not block the UI. It sends a second Focus
                // call through the box's Dispatcher, because WPF controls may only be touched from
                // the thread that owns them.
                TextBox1.Focusable = true;
                TextBox1.Focus();
                ThreadPool.QueueUserWorkItem(a =>
                {
                    Thread.Sleep(700);
                    TextBox1.Dispatcher.Invoke(new Action(() =>
                    {
                        TextBox1.Focus();
                    }));
                });
            }
        }
    }
}
