/*
 * Handles two inputs on the certificate page: the typed grain code and the chosen carrier. When
 * the grain-code box loses focus, the code is matched against the global abbreviation list. A
 * match fills the commodity, class and subclass combo boxes, loads the factors for that level and
 * builds a new GradeCalculator in `calculate`. Choosing a carrier sets which quantity and movement
 * controls are shown, writes Units and sometimes Movement onto the shared
 * App.myGlobals.currentInspection, and reloads the sample-method list. `mode` and `certType` steer
 * both handlers. `graincodeText` holds the last code handled so that re-entering the same code
 * does nothing.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.ServiceModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using POCO_Entities;
using Telerik.Windows.Controls;
using Telerik.Windows.Data;
using System.Windows.Forms;
using System.Windows.Automation.Peers;
using GradeCalculation;
using System.Windows.Threading;

namespace BRIROTOR
{
    public partial class Certificate : Page
    {
        /// <summary>
        /// Uppercases the entered code and skips all work when the code has not changed. If the
        /// code changed and matches an abbreviation, it resets the cascade and fills commodity,
        /// class and subclass from that record. It then builds a calculator and refreshes the
        /// unofficial grade list. getHeight and the flag reset run on every path.
        /// </summary>
        private void grainCode_LostFocus(object sender, RoutedEventArgs e)
        {
            string code = grainCode.Text.ToUpper();
            // Cleared at the start and set to true again at the end, so the flag is false only
            // while this handler is running.
            grainCodeBool = false;
            // The == comparison is case-sensitive and only the input is uppercased. FirstOrDefault
            // takes the first record if an abbreviation appears twice, and gives null if none
            // matches.
            var acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == code).FirstOrDefault();
            if (!(mode.ToLower() == "view" && graincodeText != "" && graincodeText == code))
            {
                // In edit mode, equality alone is enough to skip. For example, an empty stored
                // code and an empty box skip everything, including the update at 117.
                if (!(mode.ToLower() == "edit" && graincodeText == code))
                {
                    // A changed code with no matching abbreviation gets no redraw. It still
                    // reaches 117 and is recorded, so entering it again is treated as unchanged.
                    if (graincodeText != code && acc != null)
                    {
                        // Clears the old class and subclass choices first, so a new code that sets
                        // only a commodity does not keep a class from the previous code.
                        SubclassComboBox.SelectedValue = null;
                        ClassComboBox.SelectedValue = null;
                        // Also requires the box to contain non-whitespace text before anything is
                        // redrawn.
                        if (!string.IsNullOrWhiteSpace(grainCode.Text) && acc != null)
                        {
                            // Called with the uppercased code before any combo box changes.
                            CreateOrBetterWindow(code);
                            // The commodity, class and subclass checks are three separate ifs, not
                            // an else-if chain. A record with more than one of them set runs each
                            // matching block in turn. Each later block overwrites the combo boxes
                            // and calls PutFactorsInBoxes again. The else at 105 belongs only to
                            // the subclass check.
                            if (acc.Commodity != null)
                            {
                                this.CommodityComboBox.SelectedValue = acc.CommodityId;
                                // Hides all class and subclass controls, then shows the class pair
                                // only if the commodity has at least one class. Subclass stays
                                // hidden because no class is chosen yet.
                                ClassComboBox.Visibility = Visibility.Hidden;
                                ClassLbl.Visibility = Visibility.Hidden;
                                SubclassComboBox.Visibility = Visibility.Hidden;
                                SubclassLbl.Visibility = Visibility.Hidden;
                                // The query is deferred. Count() enumerates it once, and the combo
                                // box enumerates it again when it becomes the ItemsSource.
                                var list = from x in App.myGlobals.classList
                                           where x.CommodityId == acc.CommodityId
                                           orderby x.Name
                                           select x;
                                if (list.Count() != 0)
                                {
                                    ClassLbl.Visibility = Visibility.Visible;
                                    ClassComboBox.Visibility = Visibility.Visible;
                                    this.ClassComboBox.ItemsSource = list;
                                }
                                // Loads factor boxes at commodity level, keyed by the commodity
                                // id.
                                PutFactorsInBoxes("Commodity", (long)acc.CommodityId);
                                // Writes the uppercased form back into the box, so "abc" typed is
                                // shown as "ABC".
                                grainCode.Text = code;
                            }
                            if (acc.Class != null)
                            {
                                // For a class-level record, the commodity comes from the Class
                                // navigation property rather than from the record itself.
                                this.CommodityComboBox.SelectedValue = (long)acc.Class.CommodityId;
                                // Reads the id back from the combo box, so the class list is
                                // filtered by whatever the combo now reports. Convert.ToInt64
                                // turns a null SelectedValue into 0.
                                long commodityID = Convert.ToInt64(this.CommodityComboBox.SelectedValue);
                                ClassComboBox.ItemsSource = from x in App.myGlobals.classList
                                                       where x.CommodityId == commodityID
                                                       orderby x.Name
                                                       select x;
                                // The class is selected after its list is set, so the value can be
                                // found among the items.
                                ClassComboBox.SelectedValue = acc.ClassId;
                                // Subclass controls are hidden, then shown only when the chosen
                                // class has at least one subclass.
                                SubclassComboBox.Visibility = Visibility.Hidden;
                                SubclassLbl.Visibility = Visibility.Hidden;
                                var list = from x in App.myGlobals.subclassList
                                           where x.ClassId == acc.ClassId
                                           orderby x.Name
                                           select x;
                                if (list.Count() != 0)
                                {
                                    SubclassLbl.Visibility = Visibility.Visible;
                                    SubclassComboBox.Visibility = Visibility.Visible;
                                    this.SubclassComboBox.ItemsSource = list;
                                }
                                // The class pair is shown in every case here, because a class has
                                // been chosen.
                                ClassComboBox.Visibility = Visibility.Visible;
                                ClassLbl.Visibility = Visibility.Visible;
                                // Loads factors at class level. If the record also has a subclass,
                                // the subclass block below calls this again.
                                PutFactorsInBoxes("Class", (long)acc.ClassId);
                                grainCode.Text = code;
                            }
                            if (acc.Subclass != null)
                            {
                                // Fills the whole chain from the subclass's navigation properties:
                                // commodity from Subclass.Class, class list for that commodity,
                                // then the subclass list for that class.
                                this.CommodityComboBox.SelectedValue = (long)acc.Subclass.Class.CommodityId;
                                ClassComboBox.ItemsSource = from x in App.myGlobals.classList
                                                       where x.CommodityId == acc.Subclass.Class.CommodityId
                                                       orderby x.Name
                                                       select x;
                                ClassComboBox.SelectedValue = acc.Subclass.ClassId;
                                SubclassComboBox.ItemsSource = from x in App.myGlobals.subclassList
                                                          where x.ClassId == acc.Subclass.ClassId
                                                          orderby x.Name
                                                          select x;
                                SubclassComboBox.SelectedValue = acc.SubclassId;
                                // Unlike the class block, subclass controls are shown without a
                                // count check, since a subclass is being selected.
                                SubclassComboBox.Visibility = Visibility.Visible;
                                SubclassLbl.Visibility = Visibility.Visible;
                                ClassComboBox.Visibility = Visibility.Visible;
                                ClassLbl.Visibility = Visibility.Visible;
                                // Loads factors at subclass level. When a record has a subclass,
                                // this is the last PutFactorsInBoxes call in the handler.
                                PutFactorsInBoxes("Subclass", (long)acc.SubclassId);
                                grainCode.Text = code;
                            }
                            else
                            {
                                // Runs whenever the record has no subclass, including
                                // commodity-only and class-only records. It clears the selected
                                // item as well as the SelectedValue reset at 34.
                                this.SubclassComboBox.SelectedItem = null;
                            }
                            // Passed to the calculator as the default grade.
                            string default_grade = "None";
                            // Replaces `calculate` each time a changed, known code is entered. It
                            // takes grainCode.Text, which is the uppercased code if any of the
                            // three blocks ran; otherwise the box still holds the text as typed.
                            // The flags come from the force-to-sample checkbox and the shared
                            // `isOrBetter`, factor and designation fields.
                            calculate = new GradeCalculator(grainCode.Text, factorValues,
                                factorValueInput, factorUnits, factorOdorYesNo,
                                App.myGlobals.grain_factor_definitions, (bool)ForceToSampleGradeCheckbox.IsChecked,
                                isOrBetter, gradeTextDesignation, default_grade, SpecialGradeList);
                            // Refreshes the unofficial grade choices for the same code text given
                            // to the calculator.
                            PopulateUnofficialGradeComboBox(grainCode.Text);
                        }
                    }
                    // Reached in every non-skipped case, whether or not an abbreviation matched,
                    // so the next focus loss compares against this code.
                    graincodeText = code;
                }
            }
            // Runs on every path, including the skipped ones.
            getHeight();
            grainCodeBool = true;
        }
        /// <summary>
        /// Any change of unofficial grade reruns the grade calculation.
        /// </summary>
        private void UnofficialGradeComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            CalculateGrade();
        }
        /// <summary>
        /// Sets the quantity label and box, movement controls, stowage-exam visibility, units and
        /// movement on the shared inspection, all from the carrier name and certType. It ends by
        /// rebuilding the auto remarks and reloading sample methods for the carrier id. Non-Export
        /// paths never write Movement, so any value already on the inspection stays.
        /// </summary>
        private void carrierList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Convert.ToInt64 turns a null SelectedValue into 0. That id is then used to filter
            // the sample-method lists.
            long grainCarrierID = Convert.ToInt64(this.carrierList.SelectedValue);
            string formerCarrierText;

            // In view mode, an existing quantity is kept and written back by the branches below.
            // In every other case the box is cleared, so the branches restore an empty string.
            if (mode.ToLower() == "view" && !string.IsNullOrWhiteSpace(CarrierInput.Text))
            {
                formerCarrierText = CarrierInput.Text;
            }
            else
            {
                CarrierInput.Text = "";
                formerCarrierText = CarrierInput.Text;
            }
                
            // Resets to the full export country list on every selection. Only the Hopper export
            // branch narrows it.
            countryList.ItemsSource = App.myGlobals.ExportCountryList;

            // Branches on the displayed carrier name, not the id. Any name not listed falls to
            // default.
            switch (carrierList.Text)
            {
                // The branches test certType in two ways. Contains("Unofficial") matches any type
                // that includes the word, while == "Unofficial" matches only that exact string.
                // Which form a branch uses decides whether extended unofficial types are treated
                // as unofficial there.
                case "Local":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    if (!certType.Contains("Unofficial"))
                    {
                        CarrierLabel.Visibility = Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = Visibility.Visible;
                        CarrierInput.Text = formerCarrierText;
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }
                    // For non-Export types the movement list is shown, then hidden again for
                    // unofficial types. This branch never sets movementDefault.Visibility, so the
                    // label keeps whatever visibility an earlier selection left.
                    if (certType != "Export")
                    {
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                        if (certType.Contains("Unofficial"))
                        {
                            CarrierLabel.Visibility = Visibility.Collapsed;
                            CarrierLabel.Content = "Pounds";
                            CarrierInput.Visibility = Visibility.Collapsed;
                            CarrierInput.Text = formerCarrierText;
                            // Units is still set to Pounds here, even though the quantity controls
                            // are collapsed.
                            App.myGlobals.currentInspection.Units = "Pounds";
                            movementDefault.Visibility = Visibility.Collapsed;
                            movementList.Visibility = Visibility.Collapsed;
                        }
                    }
                    else
                    {
                        // For Export, the movement list is hidden, Movement on the inspection is
                        // forced to "Export", and the label shows it in place of the list.
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                case "Other":
                case "Bags":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    // This shared branch gates on "Submitted", not "Unofficial". For a type
                    // containing "Submitted", Units is not written here and keeps the earlier
                    // carrier's value.
                    if (!certType.Contains("Submitted"))
                    {
                        CarrierLabel.Visibility = Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = Visibility.Visible;
                        CarrierInput.Text = formerCarrierText;
                        movementDefault.Visibility = Visibility.Visible;
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }
                    // For Export, this hides the movement list that 181 just showed.
                    if (certType == "Export")
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    // Exact match only. Tracing certType "Unofficial": 181 shows pounds and sets
                    // Units, then this block hides both controls while Units stays "Pounds".
                    if (certType == "Unofficial")
                    {
                        movementDefault.Visibility = Visibility.Collapsed;
                        movementList.Visibility = Visibility.Collapsed;
                        CarrierLabel.Visibility = Visibility.Collapsed;
                        CarrierLabel.Content = "";
                        CarrierInput.Visibility = Visibility.Collapsed;
                        CarrierInput.Text = formerCarrierText;
                    }
                    break;
                // Same pounds handling as Local, but movement controls are shown only by an
                // earlier selection. Here they are only hidden, for Export or unofficial types.
                case "Bins":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    if (!certType.Contains("Unofficial"))
                    {
                        CarrierLabel.Visibility = Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = Visibility.Visible;
                        CarrierInput.Text = formerCarrierText;
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }
                    if (certType == "Export")
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    if (certType.Contains("Unofficial"))
                    {
                        CarrierLabel.Visibility = Visibility.Collapsed;
                        CarrierLabel.Content = "";
                        CarrierInput.Visibility = Visibility.Collapsed;
                        CarrierInput.Text = formerCarrierText;
                        movementDefault.Visibility = Visibility.Collapsed;
                        movementList.Visibility = Visibility.Collapsed;
                    }
                    break;
                // Both container names share this branch. The quantity controls stay collapsed for
                // every cert type, and only the hidden label text and Units change.
                case "Container":
                case "Container - Math":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    if (!certType.Contains("Unofficial"))
                    {
                        CarrierLabel.Content = "Containerlot";
                        CarrierLabel.Visibility = Visibility.Collapsed;
                        CarrierInput.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Units = "Containerlot";
                    }
                    if (certType != "Export")
                    {
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                        // Repeats the Containerlot settings for unofficial types and also hides
                        // the movement controls.
                        if (certType.Contains("Unofficial"))
                        {
                            CarrierLabel.Content = "Containerlot";
                            CarrierLabel.Visibility = Visibility.Collapsed;
                            CarrierInput.Visibility = Visibility.Collapsed;
                            App.myGlobals.currentInspection.Units = "Containerlot";
                            movementDefault.Visibility = Visibility.Collapsed;
                            movementList.Visibility = Visibility.Collapsed;
                        }
                    }
                    else
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    // certType "Unofficial" is already handled by the Contains check at 249, so
                    // this only repeats those hides.
                    if (certType == "Unofficial")
                    {
                        movementDefault.Visibility = Visibility.Collapsed;
                        movementList.Visibility = Visibility.Collapsed;
                    }
                    break;
                // Same flow as Local, but movement label visibility is also set for non-Export
                // types.
                case "Sacks":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    if (!certType.Contains("Unofficial"))
                    {
                        CarrierLabel.Visibility = Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = Visibility.Visible;
                        CarrierInput.Text = formerCarrierText;
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }
                    if (certType != "Export")
                    {
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";       
                        if (certType.Contains("Unofficial"))
                        {
                            CarrierLabel.Visibility = Visibility.Collapsed;
                            CarrierLabel.Content = "Pounds";
                            CarrierInput.Visibility = Visibility.Collapsed;
                            CarrierInput.Text = formerCarrierText;
                            App.myGlobals.currentInspection.Units = "Pounds";
                            movementDefault.Visibility = Visibility.Collapsed;
                            movementList.Visibility = Visibility.Collapsed;
                        }
                    }
                    else
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                // Barge quantities are entered in bushels, not pounds.
                case "Barge":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    if (!certType.Contains("Unofficial"))
                    {
                        CarrierLabel.Visibility = Visibility.Visible;
                        CarrierLabel.Content = "Bushels";
                        CarrierInput.Visibility = Visibility.Visible;
                        CarrierInput.Text = formerCarrierText;
                        App.myGlobals.currentInspection.Units = "Bushels";
                    }
                    if (certType != "Export")
                    {
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                        if (certType.Contains("Unofficial"))
                        {
                            CarrierLabel.Visibility = Visibility.Collapsed;
                            CarrierLabel.Content = "Bushels";
                            CarrierInput.Visibility = Visibility.Collapsed;
                            CarrierInput.Text = formerCarrierText;
                            App.myGlobals.currentInspection.Units = "Bushels";
                            movementDefault.Visibility = Visibility.Collapsed;
                            movementList.Visibility = Visibility.Collapsed;
                        }
                    }
                    else
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                // No quantity box for trucks: the input is always collapsed and Units is always
                // "Trucklot", whatever the cert type.
                case "Truck":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    CarrierLabel.Visibility = Visibility.Collapsed;
                    CarrierInput.Visibility = Visibility.Collapsed;
                    CarrierInput.Text = formerCarrierText;
                    App.myGlobals.currentInspection.Units = "Trucklot";
                    if (certType != "Export")
                    {
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                        if (certType.Contains("Unofficial"))
                        {
                            CarrierLabel.Visibility = Visibility.Collapsed;
                            CarrierInput.Visibility = Visibility.Collapsed;
                            CarrierInput.Text = formerCarrierText;
                            App.myGlobals.currentInspection.Units = "Trucklot";
                            movementDefault.Visibility = Visibility.Collapsed;
                            movementList.Visibility = Visibility.Collapsed;
                        }
                    }
                    else
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
                // Hopper mirrors Truck with Units "Carlot".
                case "Hopper":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    CarrierLabel.Visibility = Visibility.Collapsed;
                    CarrierInput.Visibility = Visibility.Collapsed;
                    CarrierInput.Text = formerCarrierText;
                    App.myGlobals.currentInspection.Units = "Carlot";
                    if (certType != "Export")
                    {
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                        if (certType.Contains("Unofficial"))
                        {
                            CarrierLabel.Visibility = Visibility.Collapsed;
                            CarrierInput.Visibility = Visibility.Collapsed;
                            CarrierInput.Text = formerCarrierText;
                            App.myGlobals.currentInspection.Units = "Carlot";
                            movementDefault.Visibility = Visibility.Collapsed;
                            movementList.Visibility = Visibility.Collapsed;
                            // Checks the stowage exam only when the inspection has no stored value
                            // yet, so a saved choice is not overwritten.
                            if (App.myGlobals.currentInspection.BoolStowageExam == null)
                            {
                                BoolStowageExam.IsChecked = true;
                            }
                        }
                    }
                    else
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                        // For Export, hopper cars limit the destination list to two countries.
                        // ToList takes a fixed copy of the filtered list.
                        countryList.ItemsSource = App.myGlobals.ExportCountryList
                            .Where(x => x.Country == "Mexico" || x.Country == "Canada").ToList();
                    }
                    break;
                case "Totes":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    // Exact comparison. Only the type "Unofficial" itself skips the pounds setup.
                    if (certType != "Unofficial")
                    {
                        CarrierLabel.Visibility = Visibility.Visible;
                        CarrierLabel.Content = "Pounds";
                        CarrierInput.Visibility = Visibility.Visible;
                        CarrierInput.Text = formerCarrierText;
                        App.myGlobals.currentInspection.Units = "Pounds";
                    }
                    if (certType == "Export")
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    if (certType == "Unofficial")
                    {
                        movementDefault.Visibility = Visibility.Collapsed;
                        movementList.Visibility = Visibility.Collapsed;
                        movementDefault.Content = "Movement";
                    }
                    break;
                case "Submitted":
                    BoolStowageExam.Visibility = Visibility.Visible;
                    // The "Submitted" sample method is written before the list is replaced. The
                    // SelectedItem assignment below then selects by that text.
                    SampleMethodComboBox.Text = "Submitted";
                    // Builds the methods for the current inspection company and this carrier id,
                    // without "Weights". Distinct removes repeated SampleMethod objects, and the
                    // list is sorted by ProbeMethod.
                    SampleMethodComboBox.ItemsSource = (from x in App.myGlobals.companyCarrierSampleMethodList
                                                        where x.InspectionCompanyId == App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId &&
                                                        x.GrainCarrierId == grainCarrierID && x.SampleMethod.ProbeMethod != "Weights"
                                                        select x.SampleMethod).Distinct().OrderBy(x => x.ProbeMethod);
                    // The combo's DataContext is set to the same sequence as its items.
                    SampleMethodComboBox.DataContext = SampleMethodComboBox.ItemsSource;
                    SampleMethodComboBox.SelectedItem = SampleMethodComboBox.Text;
                    // Submitted samples have no quantity box. Units is left as the previous
                    // selection set it.
                    CarrierLabel.Visibility = Visibility.Collapsed;
                    CarrierInput.Visibility = Visibility.Collapsed;
                    CarrierInput.Text = formerCarrierText;
                    if (certType == "Export")
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    // Exact match. An unofficial submitted certificate hides and unchecks
                    // bottom-sampled, and hides the stowage exam. The exam is unchecked only when
                    // the inspection has no stored value.
                    if (certType == "Unofficial")
                    {
                        movementDefault.Visibility = Visibility.Collapsed;
                        movementList.Visibility = Visibility.Collapsed;
                        SampleMethodComboBox.Text = "Submitted";
                        BoolBottomSampled.Visibility = Visibility.Collapsed;
                        BoolBottomSampled.IsChecked = false;
                        BoolStowageExam.Visibility = Visibility.Collapsed;
                        movementDefault.Content = "Movement";
                        if (App.myGlobals.currentInspection.BoolStowageExam == null)
                        {
                            BoolStowageExam.IsChecked = false;
                        }
                    }
                    break;
                // Unrecognised carrier names clear Units to an empty string and hide the quantity
                // controls.
                default:
                    BoolStowageExam.Visibility = Visibility.Visible;
                    CarrierLabel.Visibility = Visibility.Collapsed;
                    CarrierInput.Visibility = Visibility.Collapsed;
                    CarrierInput.Text = formerCarrierText;
                    App.myGlobals.currentInspection.Units = "";
                    if (certType != "Export")
                    {
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                        if (certType.Contains("Unofficial"))
                        {
                            CarrierLabel.Visibility = Visibility.Collapsed;
                            CarrierInput.Visibility = Visibility.Collapsed;
                            CarrierInput.Text = formerCarrierText;
                            App.myGlobals.currentInspection.Units = "";
                            movementDefault.Visibility = Visibility.Collapsed;
                            movementList.Visibility = Visibility.Collapsed; 
                        }
                    }
                    else
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    break;
            }
            // Rebuilt after the branch has changed visibilities and checkboxes.
            AutoRemarks.Text = StowageStatus();
            // Runs for every carrier, including Submitted, and replaces the list that branch set
            // at 427. This list also leaves out "Dipper".
            SampleMethodComboBox.ItemsSource = (from x in App.myGlobals.companyCarrierSampleMethodList
                                                where x.InspectionCompanyId == App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId &&
                                                x.GrainCarrierId == grainCarrierID && x.SampleMethod.ProbeMethod != "Weights" && x.SampleMethod.ProbeMethod != "Dipper"
                                                select x.SampleMethod).Distinct().OrderBy(x => x.ProbeMethod);
        }
    }
}
