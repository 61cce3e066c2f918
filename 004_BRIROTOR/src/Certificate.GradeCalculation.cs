/*
 * Computes a grain grade on a certificate page from up to 18 factor text boxes and turns the
 * result into certificate remarks and results text. A first pass reads each box, keeps only
 * numeric entries or the words Yes, No and None, and fills four page-level dictionaries keyed by
 * factor id, which are then handed to a GradeCalculator. That calculator is built from the
 * unofficial grade, from the F7 path, or from the selected subclass, class or commodity. A second
 * pass reads each factor's display value back from the calculator to write oil, protein and starch
 * lines, mycotoxin texts and the formatted box values. Finally it appends grade remarks,
 * certificate text, sampling notes and correction or reinspection messages, and shows the official
 * grade text.
 */
#pragma warning disable 1591

using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;

namespace BRIROTOR {
    
    
    /// <summary>
    /// Certificate
    /// </summary>
    public partial class Certificate : System.Windows.Controls.Page {
        
        /// <summary>
        /// Rebuilds all grade output from the current form state. AutoRemarks and Results are
        /// cleared first, so each call writes the full text again instead of adding to an earlier
        /// run. The four dictionaries are replaced with new instances, so every run starts with no
        /// factor ids recorded. Several page fields read here, such as AsisOilValue and AsisLabel,
        /// are cleared near the end, so their effect lasts for one call.
        /// </summary>
        private void CalculateGrade() {
            AutoRemarks.Text = "";
            Results.Text = "";
            // The four dictionaries share one key, the factor id that factor_textbox_Dictionary
            // maps to the box number. factorValues holds the parsed number, factorValueInput the
            // exact typed text, factorUnits the text of the matching unit label, and
            // factorOdorYesNo the current odor selection.
            factorValues = new System.Collections.Generic.Dictionary<long, double>();
            factorValueInput = new System.Collections.Generic.Dictionary<long, string>();
            factorUnits = new System.Collections.Generic.Dictionary<long, string>();
            factorOdorYesNo = new System.Collections.Generic.Dictionary<long, string>();

            // Boxes and unit labels are found by the names TextBox1 to TextBox18 and UnitLbl1 to
            // UnitLbl18. The casts and the Text reads below expect all 18 names to exist in
            // FactorsPanel. Box number i is also the key into factor_textbox_Dictionary, so that
            // map needs an entry for every number from 1 to 18.
            for (var i = 1; i <= 18; i++)
            {
                TextBox boxName = (TextBox)FactorsPanel.FindName("TextBox" + i);
                TextBlock unitLbl = (TextBlock)FactorsPanel.FindName("UnitLbl" + i);
                // The pattern accepts an optional minus sign followed by digits with an optional
                // point and decimals, or by a point and digits. For example "12", "12.", "12.5",
                // ".5" and "-3" match, while "+1", "1e3", "1,5" and text with spaces do not. Text
                // that does not match falls through to the Yes/No/None test or to the validator.
                Regex regex = new Regex(@"^-?(\d+\.?\d*|\.\d+)$");

                // Empty or whitespace-only boxes are skipped entirely. Their factor ids are then
                // absent from every dictionary, and the second pass skips them as well.
                if (!string.IsNullOrWhiteSpace(boxName.Text))
                {
                    if (regex.IsMatch(boxName.Text))
                    {
                        // Only values at or below 9999.0 are recorded. A larger number is left out
                        // of all four dictionaries without any message, and the loop moves on to
                        // the next box. Negative values pass this check, because the pattern
                        // allows a leading minus.
                        var limitFactorValue = Convert.ToDouble(boxName.Text);
                        if (limitFactorValue <= 9999.0)
                        {
                            // Wheat is detected from the commodity combo's display text compared
                            // without regard to case. Only wheat applies the extra dependency rule
                            // for factor id 132. Every other commodity records each in-range value
                            // directly.
                            if (CommodityComboBox.Text != null &&
                                CommodityComboBox.Text.ToLower() == "wheat")
                            {
                                // For wheat, factor id 132 is recorded only when ids 151, 201 and
                                // 472 are already in factorValues. Because boxes are read in order
                                // from 1 to 18, those three must sit in lower-numbered boxes than
                                // the 132 box. Example: with 151 in box 5, 201 in box 6, 472 in
                                // box 9 and 132 in box 12, all four are recorded. If 472 were in
                                // box 14 instead, the value in box 12 would be dropped for this
                                // run.
                                if (factor_textbox_Dictionary[i] == 132)
                                {
                                    if (factorValues.ContainsKey(151) &&
                                        factorValues.ContainsKey(201) &&
                                        factorValues.ContainsKey(472))
                                    {
                                        // The wheat 132 branch records the value, the typed text
                                        // and the unit, but it does not add an odor selection to
                                        // factorOdorYesNo, unlike the other branches.
                                        factorValues.Add(factor_textbox_Dictionary[i],
                                            Convert.ToDouble(boxName.Text));
                                        factorValueInput.Add(factor_textbox_Dictionary[i], boxName.Text);
                                        factorUnits.Add(factor_textbox_Dictionary[i], unitLbl.Text);
                                    }
                                }
                                else
                                {
                                    var factorDecimalValue = Convert.ToDecimal(boxName.Text);
                                    // Dictionary.Add needs each factor id to occur only once
                                    // across the 18 boxes. If two boxes mapped to the same id, the
                                    // second Add would throw an ArgumentException and end the
                                    // method.
                                    factorValues.Add(factor_textbox_Dictionary[i], Convert.ToDouble(boxName.Text));
                                    factorValueInput.Add(factor_textbox_Dictionary[i], boxName.Text);
                                    factorUnits.Add(factor_textbox_Dictionary[i], unitLbl.Text);
                                    // Whenever an odor selection label is set, that selection is
                                    // stored against every recorded factor, not only the odor
                                    // factor. So factorOdorYesNo ends up with the same keys as
                                    // factorValues for these branches.
                                    if (odorComboBoxYesNoLblSelectedPublic != "")
                                    {
                                        factorOdorYesNo.Add(factor_textbox_Dictionary[i],
                                            odorComboBoxYesNoLblSelectedPublic);
                                    }
                                }
                            }
                            else
                            {
                                // Non-wheat commodities record every in-range numeric value. The
                                // steps match the wheat branch for factors other than 132, and the
                                // odor selection is added in the same way.
                                factorValues.Add(factor_textbox_Dictionary[i], Convert.ToDouble(boxName.Text));
                                factorValueInput.Add(factor_textbox_Dictionary[i], boxName.Text);
                                var factorDecimalValue = Convert.ToDecimal(boxName.Text);
                                factorUnits.Add(factor_textbox_Dictionary[i], unitLbl.Text);

                                if (odorComboBoxYesNoLblSelectedPublic != "")
                                {
                                    factorOdorYesNo.Add(factor_textbox_Dictionary[i],
                                        odorComboBoxYesNoLblSelectedPublic);
                                }
                            }
                        }
                    }
                    else if (boxName.Text == "Yes" || boxName.Text == "No" || boxName.Text == "None")
                    {
                        if (odorComboBoxYesNoLblSelectedPublic.ToLower() == "yes")
                        {
                            boxName.Text = odorTextValue;
                            factorValues.Add(factor_textbox_Dictionary[i], Convert.ToDouble(boxName.Text));
                            factorValueInput.Add(factor_textbox_Dictionary[i], boxName.Text);
                            factorUnits.Add(factor_textbox_Dictionary[i], unitLbl.Text);
                            if (odorComboBoxYesNoLblSelectedPublic != "")
                            {
                                factorOdorYesNo.Add(factor_textbox_Dictionary[i],
                                    odorComboBoxYesNoLblSelectedPublic);
                            }
                        }
                    }
                    else
                    {
                        // Any other text is handed to Validator. If Validator reports the box
                        // invalid, the method returns at once, leaving AutoRemarks and Results
                        // empty and building no calculator, so GrainGrade keeps its earlier text.
                        // If the box is valid, it is simply skipped and the loop goes on to the
                        // next box.
                        Validator errorMessageValidator = new Validator();
                        errorMessageValidator.Validate(boxName);
                        if (!errorMessageValidator.IsValid)
                        {
                            return;
                        }
                        continue;
                    }
                }
            }

            // calculate is reset so that the branches below choose the calculator for this run.
            // Every combination of certType and f7Pressed assigns it. An Unofficial certificate
            // without F7 keeps the first calculator. With F7 pressed, the F7 calculator replaces
            // any earlier one. In every other case a subclass, class or commodity calculator is
            // built.
            calculate = null;

            if (certType == "Unofficial")
            {
                // The unofficial grade list is repopulated for the current grain code before the
                // combo text is read. The selection below is therefore matched against the list
                // for that code.
                PopulateUnofficialGradeComboBox(grainCode.Text);

                var gradedesignation = "None";
                // An empty combo text selects "None", and the designation stays "None". Otherwise
                // the typed text is assigned as the selected value. If SelectedValue is still null
                // after that assignment, the designation also stays "None".
                if (string.IsNullOrWhiteSpace(UnofficialGradeComboBox.Text))
                {
                    UnofficialGradeComboBox.SelectedValue = "None";
                }
                else
                {
                    UnofficialGradeComboBox.SelectedValue = UnofficialGradeComboBox.Text;

                    if (UnofficialGradeComboBox.SelectedValue != null)
                    {
                        gradedesignation = UnofficialGradeComboBox.SelectedValue.ToString();
                    }
                }

                // The unofficial calculator is keyed by the grain code text plus the chosen
                // designation, instead of a subclass, class or commodity object. It receives
                // neither IDKStage nor stonesValues.
                calculate = new GradeCalculation.GradeCalculator(grainCode.Text,
                    factorValues, factorValueInput, factorUnits, factorOdorYesNo,
                    App.myGlobals.grain_factor_definitions, ForceToSampleGradeCheckbox.IsChecked.Value, isOrBetter,
                    gradeTextDesignation, gradedesignation, SpecialGradeList);
            }

            if (f7Pressed)
            {
                var gradeDesignation = "None";
                // f7loopbool lets only the first F7 run repopulate the unofficial grade list and
                // set its selection. It is cleared at once, so later F7 runs skip that step. When
                // nothing is selected, the combo is set to "None"; otherwise its current text is
                // re-selected.
                if (f7loopbool)
                {
                    f7loopbool = false;
                    PopulateUnofficialGradeComboBox(grainCode.Text);
                    if (UnofficialGradeComboBox.SelectedValue == null)
                    {
                        UnofficialGradeComboBox.SelectedValue = gradeDesignation;
                    }
                    else
                    {
                        UnofficialGradeComboBox.SelectedValue = UnofficialGradeComboBox.Text;
                    }
                }

                // The F7 calculator always receives the local value "None" as its grade
                // designation, whatever the combo shows after the step above.
                calculate = new GradeCalculation.GradeCalculator(grainCode.Text,
                    factorValues, factorValueInput, factorUnits, factorOdorYesNo,
                    App.myGlobals.grain_factor_definitions, ForceToSampleGradeCheckbox.IsChecked.Value, isOrBetter,
                    gradeTextDesignation, gradeDesignation, SpecialGradeList);
            }
            else if (!f7Pressed && certType != "Unofficial")
            {
                // Outside F7 mode, the inactive F7 indicator is shown. The grading target is then
                // chosen in priority order: a visible subclass selection first, then a visible
                // class selection, and finally the commodity selection.
                F7Active.Visibility = Visibility.Hidden;
                F7Deactive.Visibility = Visibility.Visible;
                if (SubclassComboBox.SelectedValue != null &&
                    SubclassComboBox.Visibility == Visibility.Visible)
                {
                    // The selected value is converted to an id and looked up in the global
                    // subclass list. FirstOrDefault gives null when no subclass has that id, and
                    // that null is passed on to the calculator as it is.
                    var identifier = Convert.ToInt64(SubclassComboBox.SelectedValue);

                    var mysubClass = App.myGlobals.subclassList
                        .Where(x => x.SubclassId == identifier)
                        .FirstOrDefault();

                    // The subclass, class and commodity constructors also take IDKStage and
                    // stonesValues. They receive the same factor dictionaries and flags as the
                    // unofficial and F7 constructors.
                    calculate = new GradeCalculation.GradeCalculator(mysubClass,
                        factorValues, factorValueInput, factorUnits, factorOdorYesNo,
                        App.myGlobals.grain_factor_definitions, (bool)ForceToSampleGradeCheckbox.IsChecked,
                        isOrBetter,
                        gradeTextDesignation, IDKStage, SpecialGradeList, stonesValues);
                }
                else if (ClassComboBox.SelectedValue != null &&
                         ClassComboBox.Visibility == Visibility.Visible)
                {
                    var identifier = Convert.ToInt64(ClassComboBox.SelectedValue);

                    // Same lookup as the subclass case, but against the global class list by
                    // ClassId. It is used only when the subclass combo has no visible selection.
                    var mysClass = App.myGlobals.classList.Where(x => x.ClassId == identifier).FirstOrDefault();
                    calculate = new GradeCalculation.GradeCalculator(mysClass,
                        factorValues, factorValueInput, factorUnits, factorOdorYesNo,
                        App.myGlobals.grain_factor_definitions, ForceToSampleGradeCheckbox.IsChecked.Value,
                        isOrBetter,
                        gradeTextDesignation, IDKStage, SpecialGradeList, stonesValues);
                }
                else
                {
                    // This is the fallback when neither the subclass nor the class combo has a
                    // visible selection. The commodity combo's SelectedValue is used without any
                    // null or visibility check.
                    var identifier = Convert.ToInt64(CommodityComboBox.SelectedValue);

                    var mycommodity = App.myGlobals.commodityList.Where(x => x.CommodityId == identifier)
                        .FirstOrDefault();
                    calculate = new GradeCalculation.GradeCalculator(mycommodity,
                        factorValues, factorValueInput, factorUnits, factorOdorYesNo,
                        App.myGlobals.grain_factor_definitions, ForceToSampleGradeCheckbox.IsChecked.Value,
                        isOrBetter,
                        gradeTextDesignation, IDKStage, SpecialGradeList, stonesValues);
                }
            }

            // The second pass visits every box that is still non-empty, including boxes the first
            // pass did not record, such as values over 9999 or text the validator passed. For each
            // one, the calculator's DisplayValue for the box's factor id drives remarks and
            // results, and then replaces the box text.
            for (var ix = 1; ix <= 18; ix++)
            {
                var boxName = (TextBox)FactorsPanel.FindName("TextBox" + ix);
                var factorLabel = (TextBlock)FactorsPanel.FindName("Label" + ix);

                if (!string.IsNullOrWhiteSpace(boxName.Text))
                {
                    var fieldName = "";
                    // fieldName is the calculator's formatted value for this factor.
                    // FirstOrDefault returns null when FactorDataList has no entry for the id, so
                    // every use of fieldName below, including the box text written at the end of
                    // the loop, may receive null.
                    fieldName = (from x in calculate.FactorDataList
                        where x.FactorId == factor_textbox_Dictionary[ix]
                        select x.DisplayValue).FirstOrDefault();
                    
                    if (factorLabel.Text == "ODOR")
                    {
                        // A display value of "0" or "None" for the ODOR label adds "ODOR - OK"
                        // once. No odor remark is added at this point for other values; odor
                        // remarks from the grade data come later.
                        if (fieldName == "0" || fieldName == "None")
                        {
                            if (!AutoRemarks.Text.Contains("ODOR"))
                            {
                                AutoRemarks.Text += "ODOR - OK" + "\r\n";
                            }
                        }
                    }

                    // Unofficial certificates take this branch, which handles Starlink, safflower
                    // and unofficial oil wording and writes protein and starch lines without
                    // moisture conversion. Official certificates take the else branch, which also
                    // converts protein and starch.
                    if (certType == "Unofficial")
                    {
                        if (factorLabel.Text == "STLK")
                        {
                            if (!AutoRemarks.Text.Contains("Starlink"))
                            {
                                // StarlinkRemark is read as comma-separated parts: the first
                                // selects the sub-sample count and the second is inserted at the
                                // front of the sentence. Example: "Double,X" adds "X Starlink
                                // results based on 1600 kernels (2 Sub Samples)." When the first
                                // part is one of the three keywords, a second part is needed for
                                // the index. No line break follows the sentence.
                                var myList = StarlinkRemark.Split(',');
                                switch (myList[0])
                                {
                                    case "Single":
                                        AutoRemarks.Text += myList[1] + " Starlink results based on 800 kernels (1 Sub Samples).";
                                        break;
                                    case "Double":
                                        AutoRemarks.Text += myList[1] + " Starlink results based on 1600 kernels (2 Sub Samples).";
                                        break;
                                    case "Triple":
                                        AutoRemarks.Text += myList[1] + " Starlink results based on 2400 kernels (3 Sub Samples).";
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }
                        // For oil, the safflower case is tested against the commodity combo's
                        // display text, while all other oil cases use the calculator's commodity
                        // abbreviation.
                        if (factorLabel.Text == "OIL")
                        {
                            if (CommodityComboBox.Text == "Safflower Seed")
                            {
                                // The safflower sentence goes to AutoRemarks, not Results, and is
                                // appended without a duplicate check. AsisOilCertText keeps the
                                // same sentence.
                                var commVal = "Applicant states safflower seed is high-oleic-type. Oil Content " +
                                              fieldName + "%, 8 percent moisture basis";
                                AsisOilCertText = commVal;
                                AutoRemarks.Text += commVal + "\r\n";
                            }
                            else
                            {
                            
                                // For SF, a stored AsisOilValue replaces the calculator's display
                                // value in the sentence. The check for "Oil" in Results keeps a
                                // second oil line from being appended in the same run.
                                if (factorLabel.Text == "OIL" && calculate.commodity.Abbreviation == "SF")
                                {
                                    if (AsisOilValue == "")
                                    {
                                        AsisOilCertText = "Oil content " + fieldName + " %, 10.0% moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains("Oil"))
                                        {
                                            Results.Text += AsisOilCertText + "\r\n";
                                        }
                                    }
                                    else
                                    {
                                        AsisOilCertText = "Oil content " + AsisOilValue + " %, 10.0% moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains("Oil"))
                                        {
                                            Results.Text += AsisOilCertText + "\r\n";
                                        }
                                    }
                                }

                                // All commodities other than SF show the as-is and specified
                                // checkbox group and choose the oil sentence from that checkbox
                                // state. C and SB have their own wording. The closing else of the
                                // SB test gives the 10.0% moisture basis text whenever the
                                // commodity is not SB.
                                if (factorLabel.Text == "OIL" && calculate.commodity.Abbreviation != "SF")
                                {
                                    var checkString = "Oil";
                                    asIsCheckBoxGroup.Visibility = Visibility.Visible;
                                    // With no stored AsisOilValue, three checkbox states are
                                    // handled, and each needs both checkboxes to be non-null.
                                    // Neither box checked gives the dry matter text. Only as-is
                                    // checked gives the as-is text. Only specified checked, with
                                    // SpecifiedTextBox filled, gives a recalculated value. When
                                    // both are checked, this block writes no oil line.
                                    if (calculate.commodity.Abbreviation == "C" && AsisOilValue == "")
                                    {
                                        if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                        {
                                            if (specifiedCheckBox.IsChecked == false &&
                                                specifiedCheckBox.IsChecked != null)
                                            {
                                                AsisOilCertText = "Oil " + fieldName + " %, dry matter basis";
                                                if (Results.Text != null && !Results.Text.Contains(checkString))
                                                {
                                                    Results.Text += AsisOilCertText + "\r\n";
                                                }
                                            }
                                        }

                                        if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                        {
                                            if (specifiedCheckBox.IsChecked == false &&
                                                specifiedCheckBox.IsChecked != null)
                                            {
                                                AsisOilCertText = "Oil " + fieldName + " % as is dry matter basis";
                                                if (Results.Text != null && !Results.Text.Contains(checkString))
                                                {
                                                    Results.Text += AsisOilCertText + "\r\n";
                                                }
                                            }
                                        }

                                        if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                        {
                                            if (specifiedCheckBox.IsChecked == true &
                                                specifiedCheckBox.IsChecked != null)
                                            {
                                                if (SpecifiedTextBox.Text != "")
                                                {
                                                    // The specified moisture becomes a dry matter share
                                                    // that scales the reported value. Example: fieldName
                                                    // "4.00" with SpecifiedTextBox "15" gives dryMatter
                                                    // 85 and answer 4.00 × 85 / 100 = 3.40, shown as
                                                    // "Oil 3.40 % moisture basis". Both strings must
                                                    // convert to decimal.
                                                    var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                                    var baseNumber = Convert.ToDecimal(fieldName);

                                                    decimal answer = baseNumber * dryMatter / 100;
                                                    // BoolSpecified marks the inspection as using a
                                                    // specified moisture. AsisOilCalc keeps the moisture
                                                    // that was entered, and the restore branch below
                                                    // writes it back into SpecifiedTextBox.
                                                    App.myGlobals.currentInspection.BoolSpecified = true;
                                                    AsisOilCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                                    // The format "0.00" with the invariant culture
                                                    // always gives a point as the decimal separator and
                                                    // exactly two decimals, so 3.4 becomes "3.40" and
                                                    // 3.456 becomes "3.46".
                                                    var moistureValue =
                                                        answer.ToString("0.00", CultureInfo.InvariantCulture);

                                                    AsisOilCertText = "Oil " + moistureValue + " % moisture basis";
                                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                                    {
                                                        Results.Text += AsisOilCertText + "\r\n";
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    else if (calculate.commodity.Abbreviation == "C" && AsisOilValue != "")
                                    {
                                        // When AsisOilValue was set before this run, the checkbox
                                        // state is restored from the stored sentence instead of
                                        // being recomputed. A sentence containing "as is" checks
                                        // the as-is box. Any other sentence puts AsisOilCalc back
                                        // into SpecifiedTextBox and unchecks as-is. In both cases
                                        // the stored AsisOilCertText is appended unchanged.
                                        if (AsisOilCertText.Contains("as is"))
                                        {
                                            asIsCheckBox.IsChecked = true;
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisOilCertText + "\r\n";
                                            }
                                        }
                                        else
                                        {
                                            SpecifiedTextBox.Text = AsisOilCalc.ToString();
                                            asIsCheckBox.IsChecked = false;
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisOilCertText + "\r\n";
                                            }
                                        }
                                    }

                                    // SB uses the 13.0% moisture basis wording and divides by 87
                                    // in the specified case. Example: fieldName 20 with
                                    // SpecifiedTextBox 13 gives 20 × 87 / 87 = 20.00, and with 10
                                    // it gives 20 × 90 / 87 ≈ 20.69.
                                    if (calculate.commodity.Abbreviation == "SB" && AsisOilValue == "")
                                    {
                                        if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                        {
                                            if (specifiedCheckBox.IsChecked == false &&
                                                specifiedCheckBox.IsChecked != null)
                                            {
                                                AsisOilCertText = "Oil " + fieldName + " %, 13.0% moisture basis";
                                                if (Results.Text != null && !Results.Text.Contains(checkString))
                                                {
                                                    Results.Text += AsisOilCertText + "\r\n";
                                                }
                                            }
                                        }

                                        if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                        {
                                            if (specifiedCheckBox.IsChecked == false &&
                                                specifiedCheckBox.IsChecked != null)
                                            {
                                                AsisOilCertText = "Oil " + fieldName + " % as is moisture basis";
                                                if (Results.Text != null && !Results.Text.Contains(checkString))
                                                {
                                                    Results.Text += AsisOilCertText + "\r\n";
                                                }
                                            }
                                        }

                                        if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                        {
                                            if (specifiedCheckBox.IsChecked == true &
                                                specifiedCheckBox.IsChecked != null)
                                            {
                                                if (SpecifiedTextBox.Text != "")
                                                {
                                                    var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                                    var baseNumber = Convert.ToDecimal(fieldName);

                                                    decimal answer = baseNumber * dryMatter / 87m;
                                                    App.myGlobals.currentInspection.BoolSpecified = true;
                                                    AsisOilCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                                    var moistureValue =
                                                        answer.ToString("0.00", CultureInfo.InvariantCulture);

                                                    AsisOilCertText = "Oil " + moistureValue + " % moisture basis";
                                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                                    {
                                                        Results.Text += AsisOilCertText + "\r\n";
                                                    }
                                                }
                                            }
                                        }
                                    }
                                    else if (calculate.commodity.Abbreviation == "SB" && AsisOilValue != "")
                                    {
                                        // The SB restore works like the C restore above: the
                                        // stored sentence decides the as-is checkbox, and
                                        // AsisOilCalc refills SpecifiedTextBox.
                                        if (AsisOilCertText.Contains("as is"))
                                        {
                                            asIsCheckBox.IsChecked = true;
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisOilCertText + "\r\n";
                                            }
                                        }
                                        else
                                        {
                                            SpecifiedTextBox.Text = AsisOilCalc.ToString();
                                            asIsCheckBox.IsChecked = false;
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisOilCertText + "\r\n";
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // This branch is reached for any commodity other than SB,
                                        // and it overwrites AsisOilCertText with the 10.0%
                                        // moisture basis sentence. The sentence is added to
                                        // Results only if no line containing "Oil" is there yet.
                                        AsisOilCertText = "Oil " + fieldName + " %, 10.0% moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisOilCertText + "\r\n";
                                        }
                                    }
                                }
                            }
                        }

                        if (factorLabel.Text == "PROT")
                        {
                            // On unofficial certificates, protein hides the checkbox group again
                            // and appends "Protein" followed by the display value, with no unit
                            // wording and no duplicate check. It adds one line per PROT box.
                            asIsCheckBoxGroup.Visibility = Visibility.Hidden;
                            if (AsisProteinValue == "")
                            {
                                AsisProteinCertText = "Protein " + fieldName;
                                Results.Text += AsisProteinCertText + "\r\n";
                            }
                            else
                            {
                                AsisProteinCertText = "Protein " + fieldName;
                                Results.Text += AsisProteinCertText + "\r\n";
                            }
                        }

                        if (factorLabel.Text == "STRH")
                        {
                            // Starch on unofficial certificates follows the protein pattern: the
                            // checkbox group is hidden and "Starch" plus the display value is
                            // appended for each STRH box.
                            asIsCheckBoxGroup.Visibility = Visibility.Hidden;
                            if (AsisStarchValue == "")
                            {
                                AsisStarchCertText = "Starch " + fieldName;
                                Results.Text += AsisStarchCertText + "\r\n";
                            }
                            else
                            {
                                AsisStarchCertText = "Starch " + fieldName;
                                Results.Text += AsisStarchCertText + "\r\n";
                            }
                        }
                    }
                    else
                    {
                        // On official certificates, the oil wording follows the same rules as the
                        // unofficial branch. The difference is that commodities other than SF, C
                        // and SB still see the checkbox group but get no oil line here.
                        if (factorLabel.Text == "OIL" && calculate.commodity.Abbreviation == "SF")
                        {
                            if (AsisOilValue == "")
                            {
                                AsisOilCertText = "Oil content " + fieldName + " %, 10.0% moisture basis";
                                if (Results.Text != null && !Results.Text.Contains("Oil"))
                                {
                                    Results.Text += AsisOilCertText + "\r\n";
                                }
                            }
                            else
                            {
                                AsisOilCertText = "Oil content " + AsisOilValue + " %, 10.0% moisture basis";
                                if (Results.Text != null && !Results.Text.Contains("Oil"))
                                {
                                    Results.Text += AsisOilCertText + "\r\n";
                                }
                            }
                        }

                        if (factorLabel.Text == "OIL" && calculate.commodity.Abbreviation != "SF")
                        {
                            var checkString = "Oil";
                            asIsCheckBoxGroup.Visibility = Visibility.Visible;
                            // Same three checkbox states as the unofficial C oil block. A
                            // specified moisture is converted with the divisor 100, and
                            // AsisOilCalc is kept for the restore branch.
                            if (calculate.commodity.Abbreviation == "C" && AsisOilValue == "")
                            {
                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisOilCertText = "Oil " + fieldName + " %, dry matter basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisOilCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisOilCertText = "Oil " + fieldName + " % as is dry matter basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisOilCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == true & specifiedCheckBox.IsChecked != null)
                                    {
                                        if (SpecifiedTextBox.Text != "")
                                        {
                                            var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var baseNumber = Convert.ToDecimal(fieldName);

                                            decimal answer = baseNumber * dryMatter / 100m;
                                            App.myGlobals.currentInspection.BoolSpecified = true;
                                            AsisOilCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var moistureValue = answer.ToString("0.00", CultureInfo.InvariantCulture);

                                            AsisOilCertText = "Oil " + moistureValue + " % moisture basis";
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisOilCertText + "\r\n";
                                            }
                                        }
                                    }
                                }
                            }
                            else if (calculate.commodity.Abbreviation == "C" && AsisOilValue != "")
                            {
                                // Restores the C checkbox state from the stored oil sentence when
                                // AsisOilValue was set before this run, then appends that sentence
                                // unchanged.
                                if (AsisOilCertText.Contains("as is"))
                                {
                                    asIsCheckBox.IsChecked = true;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisOilCertText + "\r\n";
                                    }
                                }
                                else
                                {
                                    SpecifiedTextBox.Text = AsisOilCalc.ToString();
                                    asIsCheckBox.IsChecked = false;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisOilCertText + "\r\n";
                                    }
                                }
                            }


                            // Official SB oil: the 13.0% moisture basis wording applies, and the
                            // specified case divides by 87, exactly as in the unofficial SB block.
                            if (calculate.commodity.Abbreviation == "SB" && AsisOilValue == "")
                            {
                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisOilCertText = "Oil " + fieldName + " %, 13.0% moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisOilCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisOilCertText = "Oil " + fieldName + " % as is moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisOilCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == true & specifiedCheckBox.IsChecked != null)
                                    {
                                        if (SpecifiedTextBox.Text != "")
                                        {
                                            var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var baseNumber = Convert.ToDecimal(fieldName);

                                            decimal answer = baseNumber * dryMatter / 87m;
                                            App.myGlobals.currentInspection.BoolSpecified = true;
                                            AsisOilCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var moistureValue = answer.ToString("0.00", CultureInfo.InvariantCulture);

                                            AsisOilCertText = "Oil " + moistureValue + " % moisture basis";
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisOilCertText + "\r\n";
                                            }
                                        }
                                    }
                                }
                            }
                            else if (calculate.commodity.Abbreviation == "SB" && AsisOilValue != "")
                            {
                                // Restores the SB checkbox state from the stored oil sentence and
                                // reuses that sentence, the same way as the C restore.
                                if (AsisOilCertText.Contains("as is"))
                                {
                                    asIsCheckBox.IsChecked = true;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisOilCertText + "\r\n";
                                    }
                                }
                                else
                                {
                                    SpecifiedTextBox.Text = AsisOilCalc.ToString();
                                    asIsCheckBox.IsChecked = false;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisOilCertText + "\r\n";
                                    }
                                }
                            }
                        }

                        // Official protein has wording for C, W, SB and BARLEY. Any other
                        // commodity shows the checkbox group but adds no protein line. Each of
                        // these commodities has its own pair of branches for an empty or a stored
                        // AsisProteinValue, and the duplicate check is on "Protein".
                        if (factorLabel.Text == "PROT")
                        {
                            var checkString = "Protein";
                            asIsCheckBoxGroup.Visibility = Visibility.Visible;
                            // C protein uses dry matter wording and a divisor of 100. Example:
                            // fieldName 9 with SpecifiedTextBox 14 gives 9 × 86 / 100 = 7.74,
                            // shown as "Protein 7.74 % moisture basis".
                            if (calculate.commodity.Abbreviation == "C" && AsisProteinValue == "")
                            {
                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisProteinCertText = "Protein " + fieldName + " %, dry matter basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisProteinCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisProteinCertText = "Protein " + fieldName + " % as is dry matter basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisProteinCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == true & specifiedCheckBox.IsChecked != null)
                                    {
                                        if (SpecifiedTextBox.Text != "")
                                        {
                                            var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var baseNumber = Convert.ToDecimal(fieldName);

                                            decimal answer = baseNumber * dryMatter / 100m;
                                            App.myGlobals.currentInspection.BoolSpecified = true;
                                            // AsisProteinCalc keeps the entered moisture for
                                            // protein, separately from the oil and starch values,
                                            // so each restore branch refills SpecifiedTextBox from
                                            // its own factor.
                                            AsisProteinCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var moistureValue = answer.ToString("0.00", CultureInfo.InvariantCulture);

                                            AsisProteinCertText = "Protein " + moistureValue + " % moisture basis";
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisProteinCertText + "\r\n";
                                            }
                                        }
                                    }
                                }
                            }
                            else if (calculate.commodity.Abbreviation == "C" && AsisProteinValue != "")
                            {
                                if (AsisProteinCertText.Contains("as is"))
                                {
                                    asIsCheckBox.IsChecked = true;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisProteinCertText + "\r\n";
                                    }
                                }
                                else
                                {
                                    SpecifiedTextBox.Text = AsisProteinCalc.ToString();
                                    asIsCheckBox.IsChecked = false;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisProteinCertText + "\r\n";
                                    }
                                }
                            }

                            // W protein uses the 12.0% moisture basis wording and divides by 88.
                            // Example: fieldName 14 with SpecifiedTextBox 12 gives 14 × 88 / 88 =
                            // 14.00, and with 10 it gives 14 × 90 / 88 ≈ 14.32.
                            if (calculate.commodity.Abbreviation == "W" && AsisProteinValue == "")
                            {
                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisProteinCertText = "Protein " + fieldName + " %, 12.0% moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisProteinCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisProteinCertText = "Protein " + fieldName + " % as is moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisProteinCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == true & specifiedCheckBox.IsChecked != null)
                                    {
                                        if (SpecifiedTextBox.Text != "")
                                        {
                                            var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var baseNumber = Convert.ToDecimal(fieldName);

                                            decimal answer = baseNumber * dryMatter / 88m;
                                            App.myGlobals.currentInspection.BoolSpecified = true;
                                            AsisProteinCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var moistureValue = answer.ToString("0.00", CultureInfo.InvariantCulture);

                                            AsisProteinCertText = "Protein " + moistureValue + " % moisture basis";
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisProteinCertText + "\r\n";
                                            }
                                        }
                                    }
                                }
                            }
                            else if (calculate.commodity.Abbreviation == "W" && AsisProteinValue != "")
                            {
                                // Restores the W checkbox state from the stored protein sentence
                                // when AsisProteinValue was set before this run, then appends that
                                // sentence unchanged.
                                if (AsisProteinCertText.Contains("as is"))
                                {
                                    asIsCheckBox.IsChecked = true;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisProteinCertText + "\r\n";
                                    }
                                }
                                else
                                {
                                    SpecifiedTextBox.Text = AsisProteinCalc.ToString();
                                    asIsCheckBox.IsChecked = false;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisProteinCertText + "\r\n";
                                    }
                                }
                            }

                            // SB protein mirrors SB oil, with the 13.0% moisture basis wording and
                            // a divisor of 87 for a specified moisture.
                            if (calculate.commodity.Abbreviation == "SB" && AsisProteinValue == "")
                            {
                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisProteinCertText = "Protein " + fieldName + " %, 13.0% moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisProteinCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisProteinCertText = "Protein " + fieldName + " % as is moisture basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisProteinCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == true & specifiedCheckBox.IsChecked != null)
                                    {
                                        if (SpecifiedTextBox.Text != "")
                                        {
                                            var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var baseNumber = Convert.ToDecimal(fieldName);

                                            decimal answer = baseNumber * dryMatter / 87m;
                                            App.myGlobals.currentInspection.BoolSpecified = true;
                                            AsisProteinCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var moistureValue = answer.ToString("0.00", CultureInfo.InvariantCulture);

                                            AsisProteinCertText = "Protein " + moistureValue + " % moisture basis";
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisProteinCertText + "\r\n";
                                            }
                                        }
                                    }
                                }
                            }
                            else if (calculate.commodity.Abbreviation == "SB" && AsisProteinValue != "")
                            {
                                if (AsisProteinCertText.Contains("as is"))
                                {
                                    asIsCheckBox.IsChecked = true;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisProteinCertText + "\r\n";
                                    }
                                }
                                else
                                {
                                    SpecifiedTextBox.Text = AsisProteinCalc.ToString();
                                    asIsCheckBox.IsChecked = false;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisProteinCertText + "\r\n";
                                    }
                                }
                            }

                            // BARLEY protein uses the dry matter wording and the divisor 100, the
                            // same as C. It matches only when the calculator's abbreviation is
                            // exactly "BARLEY".
                            if (calculate.commodity.Abbreviation == "BARLEY" && AsisProteinValue == "")
                            {
                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisProteinCertText = "Protein " + fieldName + " %, dry matter basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisProteinCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisProteinCertText = "Protein " + fieldName + " % as is dry matter basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisProteinCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == true & specifiedCheckBox.IsChecked != null)
                                    {
                                        if (SpecifiedTextBox.Text != "")
                                        {
                                            var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var baseNumber = Convert.ToDecimal(fieldName);

                                            decimal answer = baseNumber * dryMatter / 100m;
                                            App.myGlobals.currentInspection.BoolSpecified = true;
                                            AsisProteinCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var moistureValue = answer.ToString("0.00", CultureInfo.InvariantCulture);

                                            AsisProteinCertText = "Protein " + moistureValue + " % moisture basis";
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisProteinCertText + "\r\n";
                                            }
                                        }
                                    }
                                }
                            }
                            else if (calculate.commodity.Abbreviation == "BARLEY" && AsisProteinValue != "")
                            {
                                if (AsisProteinCertText.Contains("as is"))
                                {
                                    asIsCheckBox.IsChecked = true;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisProteinCertText + "\r\n";
                                    }
                                }
                                else
                                {
                                    SpecifiedTextBox.Text = AsisProteinCalc.ToString();
                                    asIsCheckBox.IsChecked = false;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisProteinCertText + "\r\n";
                                    }
                                }
                            }
                        }

                        // Official starch has wording only for C. Other commodities show the
                        // checkbox group but get no starch line. The conversion and the restore
                        // follow the C protein pattern, with AsisStarchCalc holding the moisture.
                        if (factorLabel.Text == "STRH")
                        {
                            var checkString = "Starch";
                            asIsCheckBoxGroup.Visibility = Visibility.Visible;
                            if (calculate.commodity.Abbreviation == "C" && AsisStarchValue == "")
                            {
                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisStarchCertText = "Starch " + fieldName + " %, dry matter basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisStarchCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == true && asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == false && specifiedCheckBox.IsChecked != null)
                                    {
                                        AsisStarchCertText = "Starch " + fieldName + " % as is dry matter basis";
                                        if (Results.Text != null && !Results.Text.Contains(checkString))
                                        {
                                            Results.Text += AsisStarchCertText + "\r\n";
                                        }
                                    }
                                }

                                if (asIsCheckBox.IsChecked == false & asIsCheckBox.IsChecked != null)
                                {
                                    if (specifiedCheckBox.IsChecked == true & specifiedCheckBox.IsChecked != null)
                                    {
                                        if (SpecifiedTextBox.Text != "")
                                        {
                                            var dryMatter = 100m - Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var baseNumber = Convert.ToDecimal(fieldName);

                                            decimal answer = baseNumber * dryMatter / 100m;
                                            App.myGlobals.currentInspection.BoolSpecified = true;
                                            AsisStarchCalc = Convert.ToDecimal(SpecifiedTextBox.Text);
                                            var moistureValue = answer.ToString("0.00", CultureInfo.InvariantCulture);

                                            AsisStarchCertText = "Starch " + moistureValue + " % moisture basis";
                                            if (Results.Text != null && !Results.Text.Contains(checkString))
                                            {
                                                Results.Text += AsisStarchCertText + "\r\n";
                                            }
                                        }
                                    }
                                }
                            }
                            else if (calculate.commodity.Abbreviation == "C" && AsisStarchValue != "")
                            {
                                if (AsisStarchCertText.Contains("as is"))
                                {
                                    asIsCheckBox.IsChecked = true;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisStarchCertText + "\r\n";
                                    }
                                }
                                else
                                {
                                    SpecifiedTextBox.Text = AsisStarchCalc.ToString();
                                    asIsCheckBox.IsChecked = false;
                                    if (Results.Text != null && !Results.Text.Contains(checkString))
                                    {
                                        Results.Text += AsisStarchCertText + "\r\n";
                                    }
                                }
                            }
                        }
                    }

                    if (factorLabel.Text == "DON")
                    {
                        // txtBoxDON and IDWValueDON carry placeholders that are filled with the
                        // display value. Replace writes back into these fields, so once a marker
                        // has been replaced, later runs find nothing to substitute. With "ZZ", the
                        // DON text reads "DON not detected.", but IDWValueDON still has any "XX"
                        // replaced.
                        if (txtBoxDON.Contains("XX"))
                        {
                            txtBoxDON = txtBoxDON.Replace("XX", fieldName);
                            IDWValueDON = IDWValueDON.Replace("XX", fieldName);
                        }
                        else if (txtBoxDON.Contains("ZZ"))
                        {
                            txtBoxDON = txtBoxDON.Replace("ZZ", "DON not detected.");
                            IDWValueDON = IDWValueDON.Replace("XX", fieldName);
                        }
                    }

                    if (factorLabel.Text == "AFLA")
                    {
                        // Any non-empty part of the latest aflatoxin remark takes precedence. The
                        // loaded remark is cleared so it cannot be used later, and the three parts
                        // joined with a trailing space are appended once. Only when all three
                        // parts are empty is the loaded remark used.
                        if (lastAflatoxinRemark != "" || lastAflatoxinRemarkmgkg != "" || lastAflatoxinRemarkppm != "")
                        {
                            loadedAflatoxinRemark = "";
                            if (!AutoRemarks.Text.Contains(lastAflatoxinRemark + lastAflatoxinRemarkmgkg + lastAflatoxinRemarkppm + " "))
                            {
                                AutoRemarks.Text += lastAflatoxinRemark + lastAflatoxinRemarkmgkg + lastAflatoxinRemarkppm + " ";
                            }
                        }
                        else if (loadedAflatoxinRemark != "")
                        {
                            if (!AutoRemarks.Text.Contains(loadedAflatoxinRemark + " "))
                            {
                                AutoRemarks.Text += loadedAflatoxinRemark + " ";
                            }
                        }
                    }

                    if (factorLabel.Text == "FUM")
                    {
                        // ActualFUMRemarkTxtBlock text is appended without a presence check or
                        // line break. It appears once per run because AutoRemarks was cleared at
                        // the start. The box text set here is assigned again at the end of this
                        // iteration.
                        AutoRemarks.Text += ActualFUMRemarkTxtBlock.Text;
                        boxName.Text = FumonisinDisplayValue;
                    }

                    if (factorLabel.Text == "ZEAR")
                    {
                        // When all four prepared Zearalenone texts are non-empty, the text for
                        // each checked radio button is appended. Otherwise the single
                        // txtBoxZearCertText is used. Nothing is added if AutoRemarks already
                        // contains "Zearalenone".
                        if (txtBoxZEAR1 != "" && txtBoxZEAR2 != "" && txtBoxZEAR3 != "" && txtBoxZEAR4 != "")
                        {
                            if (!AutoRemarks.Text.Contains("Zearalenone"))
                            {
                                if (ZEAR1RadioBtn.IsChecked == true)
                                {
                                    AutoRemarks.Text += txtBoxZEAR1 + " ";
                                }

                                if (ZEAR2RadioBtn.IsChecked == true)
                                {
                                    AutoRemarks.Text += txtBoxZEAR2 + " ";
                                }

                                if (ZEAR3RadioBtn.IsChecked == true)
                                {
                                    AutoRemarks.Text += txtBoxZEAR3 + " ";
                                }

                                if (ZEAR4RadioBtn.IsChecked == true)
                                {
                                    AutoRemarks.Text += txtBoxZEAR4 + " ";
                                }
                            }
                        }
                        else
                        {
                            if (!AutoRemarks.Text.Contains("Zearalenone"))
                            {
                                AutoRemarks.Text += txtBoxZearCertText + " ";
                            }
                        }
                    }

                    // Writes the calculator's display value back into the box. The odor box keeps
                    // "Yes" or "No" as given. Otherwise it shows the odor selection, with "0"
                    // shown as "None". These words are what the first pass's Yes/No/None branch
                    // reads on the next call.
                    if (factor_textbox_Dictionary[ix] == (long)FactorValueId.Odor)
                    {
                        if (fieldName == "Yes" || fieldName == "No")
                        {
                            boxName.Text = fieldName;
                        }
                        else
                        {
                            boxName.Text = odorComboBoxYesNoLblSelectedPublic;
                            if (fieldName == "0")
                            {
                                boxName.Text = "None";
                            }
                        }
                    }
                    else
                    {
                        boxName.Text = fieldName;
                    }
                }
            }

            // AsisLabel is shown on the as-is label and then cleared, so it is applied only once.
            if (AsisLabel != "")
            {
                asIsLabel.Content = AsisLabel;
                AsisLabel = "";
            }
            
            // Clearing these three values means the restore branches above run only on the first
            // calculation after the values were set. From then on, the checkbox state decides the
            // wording.
            AsisOilValue = "";
            AsisProteinValue = "";
            AsisStarchValue = "";

            var gradeData = calculate.gradeData;
            // gradeData is null when the calculator supplies no grade data. In that case the
            // special grades, grade remarks, certificate text, sampling notes and messages are
            // skipped, and GrainGrade keeps its previous text.
            if (gradeData != null)
            {
                foreach (var item in gradeData.SpecialGrade)
                {
                    // Each special grade is appended to the current grade text. The GrainGrade.Text assignment at the end of this method
                    // replaces that text whenever gradeData exists, which is the same condition
                    // that allows this loop to run.
                    GrainGrade.Text = GrainGrade.Text + " " + item.Key;
                }
            }

            // Correction and reinspection runs are recognised by mode or by "rx" or "cx" in the
            // ticket number, in any case. They replay the Surrendered handler that matches the
            // checkbox's current state, passing null as sender and arguments.
            if (mode.ToLower() == "correct" || mode.ToLower() == "reinspect" || PanTicketNum.Text.ToLower().Contains("rx") || PanTicketNum.Text.ToLower().Contains("cx"))
            {
                if (SurrenderedCheckBox.IsChecked.Value == true)
                {
                    SurrenderedCheckBox_Checked(null, null);
                }
                else
                {
                    SurrenderedCheckBox_Unchecked(null, null);
                }
            }

            //process auto and results
            if (!AutoRemarks.Text.Contains("Stowage"))
            {
                // The stowage status is added only if no stowage text is present yet. The black
                // light status is added on every run while its label is visible; AutoRemarks was
                // cleared at the start, so it appears once per run.
                AutoRemarks.Text += StowageStatus() + "\r\n";
            }

            if (SyradexBlackLightLabel.Visibility == Visibility.Visible)
            {
                AutoRemarks.Text += BlackLightStatus() + "\r\n";
            }

            if (gradeData != null)
            {
                foreach (var autoRemarks in gradeData.Remarks)
                {
                    if (!string.IsNullOrWhiteSpace(autoRemarks.Key))
                    {
                        // With the odor selection "No", the Sour, Musty and Commercially
                        // Objectionable Foreign Odor remarks are left out. The insect-damage
                        // sample grade remark is left out when the sample is not graded. Every
                        // other non-blank remark is appended with a line break.
                        if (autoRemarks.Key == "Sour" && odorComboBoxYesNoLblSelectedPublic == "No")
                        {
                        }
                        else if (autoRemarks.Key == "Musty" && odorComboBoxYesNoLblSelectedPublic == "No")
                        {
                        }
                        else if (autoRemarks.Key == "Commercially Objectionable Foreign Odor" &&
                                 odorComboBoxYesNoLblSelectedPublic == "No")
                        {
                        }
                        else if (autoRemarks.Key == "Sample Grade due to insect-damaged kernels" &&
                                 gradeData.isGraded == false)
                        {
                        }
                        else
                        {
                            AutoRemarks.Text += autoRemarks.Key + "\r\n";
                        }

                        // This test is separate from the one above, so an odor remark sets the
                        // odor combo's text even when it was left out of AutoRemarks.
                        if (autoRemarks.Key == "Sour" || autoRemarks.Key == "Musty" ||
                            autoRemarks.Key == "Commercially Objectionable Foreign Odor")
                        {
                            OdorComboBox.Text = autoRemarks.Key;
                        }
                    }
                }

                // Certificate text entries are either keywords or plain sentences. "DON", "IDK",
                // "FUM" and "ZEAR" expand to the texts prepared on the page, and any other entry
                // is appended as written.
                foreach (var results in gradeData.CertificateText)
                {
                    if (!string.IsNullOrWhiteSpace(results))
                    {
                        if (results == "DON")
                        {
                            if (!Results.Text.Contains("DON"))
                            {
                                Results.Text += txtBoxDON + "\r\n";
                            }
                        }

                        // An empty txtBoxStage2 selects the first-stage IDK text; any stage-2 text
                        // switches to txtBoxIDK2. Each is appended only if Results does not
                        // already contain it.
                        if (results == "IDK")
                        {
                            if (txtBoxStage2 == "")
                            {
                                if (!Results.Text.Contains(txtBoxIDK1))
                                {
                                    Results.Text += txtBoxIDK1 + "\r\n";
                                }
                            }
                            else
                            {
                                if (!Results.Text.Contains(txtBoxIDK2))
                                {
                                    Results.Text += txtBoxIDK2 + "\r\n";
                                }
                            }
                        }

                        if (results == "FUM")
                        {
                            // The unit comes from factorUnits[216], so factor 216 must have been
                            // recorded in the first pass; the indexer throws when the key is
                            // missing. The line has no duplicate check.
                            Results.Text += "Fumonisin " + FumonisinIDWValue + " " + factorUnits[216] + "\r\n";
                        }

                        if (results == "ZEAR")
                        {
                            if (!Results.Text.Contains("Zearalenone"))
                            {
                                if (txtBoxZEAR1 != "" && txtBoxZEAR2 != "" && txtBoxZEAR3 != "" && txtBoxZEAR4 != "")
                                {
                                    // With all four Zearalenone texts set, the number is the
                                    // parsed double from factorValues[614] in default formatting,
                                    // so 1.50 prints as "1.5". Otherwise txtBoxZearValue is used.
                                    // Both forms need factor 614 in factorUnits.
                                    Results.Text += "Zearalenone " + factorValues[614] + " " + factorUnits[614] +
                                                    "\r\n";
                                }
                                else
                                {
                                    Results.Text += "Zearalenone " + txtBoxZearValue + " " + factorUnits[614] + "\r\n";
                                }
                            }
                        }

                        // Other entries are appended once. The Contains test also skips an entry
                        // that already appears inside any earlier line, so an entry equal to "Oil"
                        // would be dropped after an oil sentence.
                        if (!string.IsNullOrWhiteSpace(results) && Results.Text != null && !Results.Text.Contains(results) &&
                            results != "DON" && results != "IDK" && results != "FUM" && results != "ZEAR")
                        {
                            Results.Text += results + "\r\n";
                        }
                    }
                }

                var labelString = "";
                var sampled = 0;
                if (BoolTop.IsChecked == true && BoolTop.IsChecked != null && BoolTop.Visibility == Visibility.Visible)
                {
                    // SampleDepth must parse as an integer. "20" adds " Top 20 feet sampled.",
                    // while "20.5" or an empty field adds nothing. The note is also skipped if
                    // AutoRemarks already contains it.
                    if (int.TryParse(SampleDepth.Text, out sampled) &&
                        !AutoRemarks.Text.Contains(" Top " + sampled + " feet sampled."))
                    {
                        labelString += " Top " + sampled + " feet sampled.";
                    }
                }

                if (BoolBottomSampled.IsChecked == true && BoolBottomSampled.IsChecked != null &&
                    BoolBottomSampled.Visibility == Visibility.Visible)
                {
                    if (!AutoRemarks.Text.Contains(" Bottom not sampled."))
                    {
                        labelString += " Bottom not sampled.";
                    }
                }

                // A line break is always added, so AutoRemarks gets a blank line even when neither
                // sampling note applies.
                labelString += "\r\n";
                AutoRemarks.Text += labelString;

                // Searches the inspection's special-grade remarks for ones containing "sampled".
                // index ends on the last match, and only that entry is removed, so at most one
                // earlier sampling remark is dropped per run.
                var index = -1;
                for (var i = 0; i < App.myGlobals.currentInspection.InspectionRemarksSpecialGrades.Count(); i++)
                {
                    if (App.myGlobals.currentInspection.InspectionRemarksSpecialGrades[i].Remarks != null &&
                        App.myGlobals.currentInspection.InspectionRemarksSpecialGrades[i].Remarks.Contains("sampled"))
                    {
                        index = i;
                    }
                }

                if (index >= 0)
                {
                    App.myGlobals.currentInspection.InspectionRemarksSpecialGrades.RemoveAt(index);
                }

                // A new special-grade entry holding labelString is added on every run that has
                // grade data, even when labelString is only the line break. It is linked back to
                // the current inspection.
                var newSpecialGrades = new POCO_Entities.InspectionRemarksSpecialGrades();
                newSpecialGrades.Inspection = App.myGlobals.currentInspection;
                App.myGlobals.currentInspection.InspectionRemarksSpecialGrades.Add(newSpecialGrades);
                newSpecialGrades.Remarks = labelString;
                // The correction test comes first, so a run in "correct" mode or with "cx" in the
                // ticket gets the correction message even if the reinspection conditions also
                // hold.
                if (mode.ToLower() == "correct" || PanTicketNum.Text.ToLower().Contains("cx"))
                {
                    AutoRemarks.Text += correctionMessage;
                }
                else if (mode.ToLower() == "reinspect" || PanTicketNum.Text.ToLower().Contains("rx"))
                {
                    AutoRemarks.Text += reinspectionMessage;
                }

                // The official grade text is written last, so it replaces the special-grade text
                // appended earlier in this method.
                GrainGrade.Text = gradeData.OfficalGradeText;
            }
        }
    }
}
