/*
 * Lays out the certificate page's factor-entry slots as the commodity, class and subclass
 * selections change. Each selection handler reads the matching list from App.myGlobals, shows or
 * hides the next combo box, and calls PutFactorsInBoxes to reset the 18 numbered
 * TextBox/Label/UnitLbl slots and fill them from active analytical factors. It then copies that
 * level's abbreviation into grainCode and refreshes the unofficial grade list and the or-better
 * window. PutFactorsInBoxes also rebuilds factor_textbox_Dictionary and the required, optional and
 * extra factor lists. Clicking a unit label opens a modal grid when several unit choices match,
 * and the row left in caf after the dialog closes sets that label's units.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using POCO_Entities;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using System.ServiceModel;
using WCFCommon;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : Page
    {
        /// <summary>
        /// Factor ids whose trimmed Type is "Required" for the current selection. PutFactorsInBoxes
        /// sets this to a new empty list before its certType check, so it stays empty when certType
        /// is "Unofficial".
        /// </summary>
        public List<long> reqFactors;
        /// <summary>
        /// Rebuilt together with xtraFactors only on the non-"Unofficial" path of
        /// PutFactorsInBoxes, so on the other path both keep whatever the previous layout left in
        /// them.
        /// </summary>
        List<long> optFactors;
        List<long> xtraFactors;
        /// <summary>
        /// Row chosen in the units grid while the units dialog is open. units_MouseDown sets it to
        /// null before showing the dialog, reads it after ShowDialog returns, and clears it again.
        /// </summary>
        public CommodityAnalyticalFactor caf;
        /// <summary>
        /// The selection handlers compare this case-insensitively with "unofficial", but
        /// PutFactorsInBoxes compares it exactly with "Unofficial".
        /// </summary>
        public string certType;
        /// <summary>
        /// Replaced with a new empty dictionary at the start of every PutFactorsInBoxes call.
        /// </summary>
        public Dictionary<string, decimal> stonesValues;
        /// <summary>
        /// A new RadWindow is created here each time the units dialog opens.
        /// </summary>
        RadWindow unitsPopup;

        /// <summary>
        /// Lays out the commodity-level factors and resets the class and subclass pickers. The
        /// subclass controls are hidden in both branches, because a new commodity leaves no class
        /// selected.
        /// </summary>
        private void CommodityComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Convert.ToInt64 of a null SelectedValue gives 0, so a cleared selection looks up id
            // 0.
            long commodityID = Convert.ToInt64(CommodityComboBox.SelectedValue);

            // This is a deferred query: Count() below runs it once, and ItemsSource receives the
            // sorted query itself.
            var classes = App.myGlobals.classList.Where(x => x.CommodityId == commodityID).OrderBy(x => x.Name);

            // The two branches differ only in whether the class label and combo are shown; both
            // lay out the commodity's factors.
            if (classes.Count() != 0)
            {
                ClassLbl.Visibility = System.Windows.Visibility.Visible;
                ClassComboBox.Visibility = System.Windows.Visibility.Visible;
                ClassComboBox.ItemsSource = classes;

                SubclassComboBox.Visibility = System.Windows.Visibility.Hidden;
                SubclassLbl.Visibility = System.Windows.Visibility.Hidden;

                PutFactorsInBoxes("Commodity", commodityID);
            }
            else
            {
                ClassLbl.Visibility = System.Windows.Visibility.Hidden;
                ClassComboBox.Visibility = System.Windows.Visibility.Hidden;
                // Assigning the empty query still replaces the previous commodity's classes, so
                // stale classes cannot stay selectable while hidden.
                ClassComboBox.ItemsSource = classes;

                SubclassComboBox.Visibility = System.Windows.Visibility.Hidden;
                SubclassLbl.Visibility = System.Windows.Visibility.Hidden;

                PutFactorsInBoxes("Commodity", commodityID);
            }

            // grainCode must be set before the two calls below, since both are given its text.
            grainCode.Text = App.myGlobals.commodityList.Where(x => x.CommodityId == commodityID).Select(x => x.Abbreviation).FirstOrDefault();
            // graincodeText keeps a copy of the abbreviation, which is passed to
            // PopulateUnofficialGradeComboBox.
            graincodeText = grainCode.Text;

            // populate unofficialGradeComboBox if unofficial
            if (certType.ToLower() == "unofficial")
            { PopulateUnofficialGradeComboBox(graincodeText); }

            // create __ OR BETTER window
            CreateOrBetterWindow(grainCode.Text);
        }

        /// <summary>
        /// Relays the factor slots at class level. PutFactorsInBoxes clears every slot first, so
        /// the commodity-level layout is fully replaced rather than merged.
        /// </summary>
        private void ClassComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // As with the commodity picker, a null selection converts to id 0.
            long classID = Convert.ToInt64(ClassComboBox.SelectedValue);

            var subclasses = App.myGlobals.subclassList.Where(x => x.ClassId == classID).OrderBy(x => x.Name);

            if (subclasses.Count() != 0)
            {
                SubclassLbl.Visibility = Visibility.Visible;
                SubclassComboBox.Visibility = Visibility.Visible;
                SubclassComboBox.ItemsSource = subclasses;
                PutFactorsInBoxes("Class", classID);
            }
            else
            {
                SubclassComboBox.Visibility = System.Windows.Visibility.Hidden;
                SubclassLbl.Visibility = System.Windows.Visibility.Hidden;
                // The empty query clears any subclasses left from the previous class.
                SubclassComboBox.ItemsSource = subclasses;
                PutFactorsInBoxes("Class", classID);
            }

            // grainCode now holds the class abbreviation instead of the commodity one, which
            // changes the unit lookup in units_MouseDown.
            grainCode.Text = App.myGlobals.classList.Where(x => x.ClassId == classID).Select(x => x.Abbreviation).FirstOrDefault();
            graincodeText = grainCode.Text;

            // populate unofficialGradeComboBox if unofficial
            if (certType.ToLower() == "unofficial")
            { PopulateUnofficialGradeComboBox(graincodeText); }

            // create __ OR BETTER window
            CreateOrBetterWindow(grainCode.Text);
        }

        /// <summary>
        /// Relays the slots at subclass level, but only while grainCodeBool is true; otherwise the
        /// selection changes nothing here.
        /// </summary>
        private void SubclassComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (grainCodeBool)
            {
                // A null SelectedValue, for example after ItemsSource is replaced, converts to 0.
                long subclassID = Convert.ToInt64(SubclassComboBox.SelectedValue);

                PutFactorsInBoxes("Subclass", subclassID);

                // grainCode takes the subclass abbreviation, the most specific code, which
                // units_MouseDown later matches against ACC abbreviations.
                grainCode.Text = App.myGlobals.subclassList.Where(x => x.SubclassId == subclassID).Select(x => x.Abbreviation).FirstOrDefault();
                graincodeText = grainCode.Text;

                // populate unofficialGradeComboBox if unofficial
                if (certType.ToLower() == "unofficial")
                {
                    PopulateUnofficialGradeComboBox(graincodeText);
                    // Setting Text to "None" after filling the list overrides whatever selection
                    // PopulateUnofficialGradeComboBox just made.
                    UnofficialGradeComboBox.Text = "None";
                }

                // create __ OR BETTER window
                CreateOrBetterWindow(grainCode.Text);
            }
        }

        /// <summary>
        /// Fills the unofficial grade list with the grades of the ACC abbreviation equal to code,
        /// then chooses what the combo shows from the current inspection's stored grade and any
        /// existing selection.
        /// </summary>
        private void PopulateUnofficialGradeComboBox(string code)
        {
            
            // The match is exact and case-sensitive, and only the first matching abbreviation is
            // used.
            ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == code).FirstOrDefault();
            if (acc != null)
            {
                // Grades are listed in gradeList order; no sorting is applied.
                List<Grade> theseGrades = App.myGlobals.gradeList.Where(x => x.ACCAbbreviationId == acc.ACCAbbreviationId).ToList();

                UnofficialGradeComboBox.ItemsSource = theseGrades;
                
                // With no stored grade on the inspection, the combo's selection is left as it is.
                if (App.myGlobals.currentInspection.GrainGrade != null)
                {
                    if (UnofficialGradeComboBox.SelectedValue == null)
                    {
                        // Nothing is selected yet, so the inspection's saved grade is restored.
                        UnofficialGradeComboBox.SelectedValue = App.myGlobals.currentInspection.GrainGrade;
                    }
                    else
                    {
                        // If the user already chose the saved grade, assigning it again leaves the
                        // combo unchanged.
                        if (UnofficialGradeComboBox.SelectedValue.ToString() == App.myGlobals.currentInspection.GrainGrade)
                        {
                            UnofficialGradeComboBox.SelectedValue = App.myGlobals.currentInspection.GrainGrade;
                        }
                        else
                        {
                            // A different existing selection wins over the saved grade; its value
                            // is written into the combo's Text.
                            UnofficialGradeComboBox.Text = UnofficialGradeComboBox.SelectedValue.ToString();
                        }
                    }
                }
            }
            else
            {
                // No abbreviation matched, so ItemsSource keeps the previous list and only the
                // selection is set to "None".
                UnofficialGradeComboBox.SelectedValue = "None";
            }
        }

        /// <summary>
        /// Clears all 18 slots, then for the chosen level fills one slot per active factor, keyed
        /// by DisplayOrder. It records slot to factor id in factor_textbox_Dictionary and colours
        /// borders by factor category. The commodity, class and subclass branches are otherwise
        /// identical apart from their filter and the as-is rule.
        /// </summary>
        private void PutFactorsInBoxes(string type, long id)
        {
            // make all text boxes blank & unit labels blank
            stonesValues = new Dictionary<string, decimal>();
            // factor_textbox_Dictionary maps a slot number (DisplayOrder) to the factor id shown
            // in it, and is rebuilt from scratch below.
            factor_textbox_Dictionary.Clear();

            GrainGrade.Text = "";
            // The as-is checkbox group stays hidden unless an oil, protein or starch factor is
            // laid out below.
            asIsCheckBoxGroup.Visibility = Visibility.Collapsed;
            asIsLabel.Content = "";

            // Slots are numbered 1 to 18. Each of TextBox, Label and UnitLbl with that number must
            // exist in FactorsPanel's name scope, or the cast leaves null and the next line
            // throws.
            for (int t = 1; t <= 18; t++)
            { 
                TextBox tb = (TextBox) FactorsPanel.FindName("TextBox" + t);
                tb.Text = "";
                tb.IsEnabled = true;
                // Every slot gets Page_KeyDown here; each slot that receives a factor below
                // detaches one copy again.
                tb.KeyDown += new KeyEventHandler(Page_KeyDown);
                tb.BorderThickness = new System.Windows.Thickness(1);
                // Thickness 1 and this brush mark an empty slot; filled slots get thickness 2
                // below.
                tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FFBCCDE5");

                TextBlock label = (TextBlock)FactorsPanel.FindName("Label" + t);
                label.Text = "";
                label.ToolTip = "";

                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + t);
                unit.Text = "";
                unit.Foreground= System.Windows.Media.Brushes.Black;
                unit.FontSize = 12;
                // Removing the click handler here, and re-adding it only for filled slots, keeps
                // each filled slot at one units_MouseDown copy across repeated layouts.
                unit.MouseDown -= new MouseButtonEventHandler(units_MouseDown);
            }

            // This is reset before the certType check, so an "Unofficial" layout ends with all
            // slots blank and no required factors.
            reqFactors = new List<long>();
            // if not unofficial
            if (certType != "Unofficial")
            {
                // check if type is Commodity, Class or Subclass
                if (type == "Commodity")
                {
                    // get list of required factors for this commodity
                    List<CommodityAnalyticalFactor> cafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.CommodityId == id && x.IsActive).ToList();
                    
                    // create lists of required, optional & xtra factors
                    reqFactors = new List<long>();
                    // The commodity branch reads active factors whose ACC abbreviation belongs to
                    // this commodity id, and starts the optional and extra lists empty.
                    optFactors = new List<long>();
                    xtraFactors = new List<long>();
                    // Type is trimmed before comparing. A blank or unrecognised Type puts the
                    // factor in no list, but it still gets a slot in the next loop.
                    foreach (CommodityAnalyticalFactor c in cafs)
                    {
                        if (!String.IsNullOrWhiteSpace(c.Type))
                        {
                            if (c.Type.Trim() == "Required")
                            { reqFactors.Add(c.FactorId); }
                            else if (c.Type.Trim() == "Optional")
                            { optFactors.Add(c.FactorId); }
                            else if (c.Type.Trim() == "Extra")
                            { xtraFactors.Add(c.FactorId); }
                        }
                    }
                    
                    // make Dictionary of all factors for this Commodity and their coresponding textbox
                    foreach (CommodityAnalyticalFactor c in cafs)
                    {
                        // A factor with no DisplayOrder has no slot and is never shown.
                        if (c.DisplayOrder != null)
                        {
                            // The first factor to claim a DisplayOrder owns that slot. A later
                            // factor with the same DisplayOrder takes the else branch and only
                            // flags the slot.
                            if (!factor_textbox_Dictionary.ContainsKey(c.DisplayOrder.Value))
                            {
                                // Concatenating the nullable DisplayOrder gives its digits, so
                                // DisplayOrder 5 finds "TextBox5".
                                TextBox tb = (TextBox)FactorsPanel.FindName("TextBox" + c.DisplayOrder);
                                TextBlock label = (TextBlock)FactorsPanel.FindName("Label" + c.DisplayOrder);
                                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + c.DisplayOrder);

                                // make textbox enabled
                                tb.IsEnabled = true;
                                // Removes the copy of Page_KeyDown added in the reset loop, so
                                // filled slots do not keep it.
                                tb.KeyDown -= new KeyEventHandler(Page_KeyDown);

                                // actually, allow fo editing of units
                                unit.MouseDown += new MouseButtonEventHandler(units_MouseDown);

                                // make Dictionary of all factors for this Commodity and their coresponding textbox
                                factor_textbox_Dictionary.Add(c.DisplayOrder.Value, c.FactorId);

                                // highlight required & optional boxes
                                if (reqFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FFFFEA00"); }
                                else if (optFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF99CC66"); }
                                else if (xtraFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF3399CC"); }
                                // Thickness 2 is set even when the factor is in no category list,
                                // so every filled slot differs from an empty one.
                                tb.BorderThickness = new System.Windows.Thickness(2);

                                // display factor abbreviation label
                                label.Text = c.Factor.Abbreviation;

                                // hover text
                                label.ToolTip = c.Factor.Name;

                                // display factor unit abbreviation
                                unit.Text = c.UnitsAbbreviation;

                                // At commodity level the as-is group appears for oil, protein and
                                // starch unless the ACC abbreviation is "SF". The class and
                                // subclass branches have no such exception.
                                if (((c.Factor.Abbreviation == "OIL") && (c.ACCAbbreviation.Abbreviation != "SF")) ||
                                    ((c.Factor.Abbreviation == "PROT") && (c.ACCAbbreviation.Abbreviation != "SF")) ||
                                    ((c.Factor.Abbreviation == "STRH") && (c.ACCAbbreviation.Abbreviation != "SF")))
                                {
                                    // create checkbox
                                    string name = c.Factor.Name;
                                    // Names are joined with "/": laying out factors named A and
                                    // then B gives "A/B".
                                    if (asIsLabel.Content != "")
                                    { asIsLabel.Content += "/" + name; }
                                    else
                                    { asIsLabel.Content += name; }
                                    asIsCheckBoxGroup.Visibility = Visibility.Visible;
                                }
                            }
                            else
                            {
                                // The slot keeps the first factor's text box, label and dictionary
                                // entry. Its unit label turns into a red " !" and holds the
                                // clashing factor's name in Tag. Clicking it still reaches
                                // units_MouseDown, which the first factor attached.
                                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + c.DisplayOrder);
                                unit.Text = " !";
                                unit.Tag = c.Factor.Name;
                                unit.Foreground = System.Windows.Media.Brushes.Red;
                                unit.FontSize = 18;
                            }
                        }
                    }
                }

                //...rinse and repeat per type. ðŸ§¼ðŸš¿
                if (type == "Class")
                {
                    // Same layout as the commodity branch, filtered by ClassId instead. type holds
                    // only one of the three strings, so just one branch runs per call.
                    List<CommodityAnalyticalFactor> cafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.ClassId == id && x.IsActive).ToList();

                    // create lists of required, optional & xtra factors
                    reqFactors = new List<long>();
                    optFactors = new List<long>();
                    xtraFactors = new List<long>();
                    // Same bucketing as the commodity branch: trimmed Type, with blank or unknown
                    // values in no list.
                    foreach (CommodityAnalyticalFactor c in cafs)
                    {
                        if (!String.IsNullOrWhiteSpace(c.Type))
                        {
                            if (c.Type.Trim() == "Required")
                            { reqFactors.Add(c.FactorId); }
                            else if (c.Type.Trim() == "Optional")
                            { optFactors.Add(c.FactorId); }
                            else if (c.Type.Trim() == "Extra")
                            { xtraFactors.Add(c.FactorId); }
                        }
                    }

                    foreach (CommodityAnalyticalFactor c in cafs)
                    {
                        if (c.DisplayOrder != null)
                        {
                            // As in the commodity branch, the first factor with a given
                            // DisplayOrder claims the slot.
                            if (!factor_textbox_Dictionary.ContainsKey(c.DisplayOrder.Value))
                            {
                                TextBox tb = (TextBox)FactorsPanel.FindName("TextBox" + c.DisplayOrder);
                                TextBlock label = (TextBlock)FactorsPanel.FindName("Label" + c.DisplayOrder);
                                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + c.DisplayOrder);

                                // make textbox enabled
                                tb.IsEnabled = true;
                                tb.KeyDown -= new KeyEventHandler(Page_KeyDown);

                                // actually, allow fo editing of units
                                unit.MouseDown += new MouseButtonEventHandler(units_MouseDown);

                                // make Dictionary of all factors for this Commodity and their coresponding textbox
                                factor_textbox_Dictionary.Add(c.DisplayOrder.Value, c.FactorId);

                                // highlight required & optional boxes
                                if (reqFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FFFFEA00"); }
                                else if (optFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF99CC66"); }
                                else if (xtraFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF3399CC"); }
                                tb.BorderThickness = new System.Windows.Thickness(2);

                                // display factor abbreviation label
                                label.Text = c.Factor.Abbreviation;

                                // hover text
                                label.ToolTip = c.Factor.Name;

                                // display factor unit abbreviation
                                unit.Text = c.UnitsAbbreviation;

                                // Unlike the commodity branch, the "SF" abbreviation is not
                                // excluded here.
                                if (c.Factor.Abbreviation == "OIL" || c.Factor.Abbreviation == "PROT" || c.Factor.Abbreviation == "STRH")
                                {
                                    // create checkbox
                                    string name = c.Factor.Name;
                                    if (asIsLabel.Content != "")
                                    { asIsLabel.Content += "/" + name; }
                                    else
                                    { asIsLabel.Content += name; }
                                    asIsCheckBoxGroup.Visibility = Visibility.Visible;
                                }
                            }
                            else
                            {
                                // Duplicate DisplayOrder: the slot is flagged exactly as in the
                                // commodity branch.
                                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + c.DisplayOrder);
                                unit.Text = " !";
                                unit.Tag = c.Factor.Name;
                                unit.Foreground = System.Windows.Media.Brushes.Red;
                                unit.FontSize = 18;
                            }
                        }
                    }
                }
                
                if (type == "Subclass")
                {
                    // Same layout again, filtered by SubclassId.
                    List<CommodityAnalyticalFactor> cafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.SubclassId == id && x.IsActive).ToList();

                    // create lists of required, optional & xtra factors
                    reqFactors = new List<long>();
                    optFactors = new List<long>();
                    xtraFactors = new List<long>();
                    foreach (CommodityAnalyticalFactor c in cafs)
                    {
                        if (!String.IsNullOrWhiteSpace(c.Type))
                        {
                            if (c.Type.Trim() == "Required")
                            { reqFactors.Add(c.FactorId); }
                            else if (c.Type.Trim() == "Optional")
                            { optFactors.Add(c.FactorId); }
                            else if (c.Type.Trim() == "Extra")
                            { xtraFactors.Add(c.FactorId); }
                        }
                    }

                    foreach (CommodityAnalyticalFactor c in cafs)
                    {
                        if (c.DisplayOrder != null)
                        {
                            // First factor per DisplayOrder wins, as in the other two branches.
                            if (!factor_textbox_Dictionary.ContainsKey(c.DisplayOrder.Value))
                            {
                                TextBox tb = (TextBox)FactorsPanel.FindName("TextBox" + c.DisplayOrder);
                                TextBlock label = (TextBlock)FactorsPanel.FindName("Label" + c.DisplayOrder);
                                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + c.DisplayOrder);

                                // make textbox enabled
                                tb.IsEnabled = true;
                                tb.KeyDown -= new KeyEventHandler(Page_KeyDown);

                                // actually, allow fo editing of units
                                unit.MouseDown += new MouseButtonEventHandler(units_MouseDown);

                                // make Dictionary of all factors for this Commodity and their coresponding textbox
                                factor_textbox_Dictionary.Add(c.DisplayOrder.Value, c.FactorId);

                                // highlight required & optional boxes
                                if (reqFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FFFFEA00"); }
                                else if (optFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF99CC66"); }
                                else if (xtraFactors.Contains(c.FactorId))
                                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF3399CC"); }
                                tb.BorderThickness = new System.Windows.Thickness(2);

                                // display factor abbreviation label
                                label.Text = c.Factor.Abbreviation;

                                // hover text
                                label.ToolTip = c.Factor.Name;

                                // display factor unit abbreviation
                                unit.Text = c.UnitsAbbreviation;

                                // No "SF" exception at subclass level either.
                                if (c.Factor.Abbreviation == "OIL" || c.Factor.Abbreviation == "PROT" || c.Factor.Abbreviation == "STRH" )
                                {
                                    // create checkbox
                                    string name = c.Factor.Name;
                                    if (asIsLabel.Content != "")
                                    { asIsLabel.Content += "/" + name; }      
                                    else
                                    { asIsLabel.Content += name; }
                                    asIsCheckBoxGroup.Visibility = Visibility.Visible;
                                }
                            }
                            else
                            {
                                // Duplicate DisplayOrder is flagged as in the other branches.
                                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + c.DisplayOrder);
                                unit.Text = " !";
                                unit.Tag = c.Factor.Name;
                                unit.Foreground =System.Windows.Media.Brushes.Red;
                                unit.FontSize = 18;
                            }
                        }
                    }
                }

                // wheat options
                if (!String.IsNullOrWhiteSpace(CommodityComboBox.Text))
                {
                    // The check is on the combo's displayed text, case-insensitive, and runs only
                    // on the non-"Unofficial" path, after whichever level was laid out.
                    if (CommodityComboBox.Text.ToLower() == "wheat")
                    {
                        TextBox tb7 = (TextBox)FactorsPanel.FindName("TextBox7");
                        // For wheat, slot 7 stays disabled even when a factor was laid out into it
                        // above.
                        tb7.IsEnabled = false;

                        TextBox tb4 = (TextBox)FactorsPanel.FindName("TextBox4");
                        TextBox tb5 = (TextBox)FactorsPanel.FindName("TextBox5");
                        TextBox tb6 = (TextBox)FactorsPanel.FindName("TextBox6");
                        // Each handler is detached before it is attached, so laying wheat out
                        // again keeps one copy, which the detach for other commodities removes.
                        tb4.LostFocus -= new RoutedEventHandler(DEF_Total);
                        tb5.LostFocus -= new RoutedEventHandler(DEF_Total);
                        tb6.LostFocus -= new RoutedEventHandler(DEF_Total);
                        tb4.LostFocus += new RoutedEventHandler(DEF_Total);
                        tb5.LostFocus += new RoutedEventHandler(DEF_Total);
                        tb6.LostFocus += new RoutedEventHandler(DEF_Total);

                        // Nothing follows in the method, so this return only skips the else
                        // branch.
                        return;
                    }
                    else
                    {
                        // For any other commodity the wheat total handlers are removed; removing a
                        // handler that is not attached has no effect.
                        try
                        {
                            TextBox tb4 = (TextBox)FactorsPanel.FindName("TextBox4");
                            TextBox tb5 = (TextBox)FactorsPanel.FindName("TextBox5");
                            TextBox tb6 = (TextBox)FactorsPanel.FindName("TextBox6");
                            tb4.LostFocus -= new RoutedEventHandler(DEF_Total);
                            tb5.LostFocus -= new RoutedEventHandler(DEF_Total);
                            tb6.LostFocus -= new RoutedEventHandler(DEF_Total);
                        }
                        catch (Exception ex)
                        {
                            // Any exception, such as a missing slot text box, is caught and
                            // discarded, so the layout above still stands.
                            ex.ToString();
                        }
                    }
                }
            }

        }

        // UNITS POPUP
        private void units_MouseDown(object sender, MouseButtonEventArgs e)
        {
            // Opens a unit picker for the clicked slot when the current grain code and that slot's
            // factor abbreviation match more than one analytical factor row. It then writes the
            // chosen units into the slot's unit label.
            TextBlock unitTextBox = (TextBlock)sender;
            // Takes the trailing digits of the label name, so "UnitLbl12" gives slot 12. Every
            // unit label name must end in its slot number, or Convert.ToInt64 of the empty match
            // throws.
            string pattern = @"(\d+)$";
            System.Text.RegularExpressions.Match result = System.Text.RegularExpressions.Regex.Match(unitTextBox.Name, pattern);
            long slot = Convert.ToInt64(result.Value);

            TextBlock factorTextBlck = (TextBlock)FactorsPanel.FindName("Label" + slot);
            TextBlock unitTextBlck = (TextBlock)FactorsPanel.FindName("UnitLbl" + slot);

            // The factor is identified by the abbreviation shown in the slot's label, not by
            // factor_textbox_Dictionary.
            string factor = factorTextBlck.Text;

            // for whatever reason the ACC abbr is usually given as the name of the grain

                List<CommodityAnalyticalFactor> cafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviation.Abbreviation == grainCode.Text && x.Factor.Abbreviation == factor).ToList();

                // With zero or one matching row nothing happens; the picker opens only when there
                // is a choice to make.
                if (cafs.Count > 1)
                {
                    // create new grid keyboard commands
                    UnitsGrid.KeyboardCommandProvider = new CustomKeyboardProvider(UnitsGrid);
                    // Key presses in the grid go through CustomKeyboardProvider and
                    // radGridView_KeyDown while the dialog is open.
                    UnitsGrid.KeyDown += new KeyEventHandler(radGridView_KeyDown);

                    // take desired factor out of Box
                    caf = null;

                    // Every matching row is listed, one per unit option for this grain code and
                    // factor.
                    UnitsGrid.ItemsSource = cafs;

                    // A fixed 150 by 350 window is built for each click.
                    unitsPopup = new RadWindow();
                    unitsPopup.Height = 150;
                    unitsPopup.Width = 350;
                    unitsPopup.Header = "Pick Units";
                    RadUnitsPopup.Visibility = Visibility.Visible;
                    // The same RadUnitsPopup element is placed in each new window as its content.
                    unitsPopup.Content = RadUnitsPopup;
                    unitsPopup.Closed += new EventHandler<WindowClosedEventArgs>(unitsPopup_Closed);
                    unitsPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                    unitsPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                    // ShowDialog blocks until the window closes, so caf is read only after the
                    // user has finished in the grid.
                    unitsPopup.ShowDialog();

                    // caf stays null if the dialog closed without a row being stored. In that case
                    // the unit label is left unchanged.
                    if (caf != null)
                    {
                        // put units abbr in box (so it can be retrieved when saved)...
                        unitTextBlck.Text = caf.UnitsAbbreviation;
                        // Restores the normal black, size-12 style in case the slot had been
                        // flagged with the red " !" marker.
                        unitTextBlck.Foreground = System.Windows.Media.Brushes.Black;
                        unitTextBlck.FontSize = 12;
                    }
                    // Cleared so that a later click does not reuse this choice.
                    caf = null;
                }
        }
    }
}
