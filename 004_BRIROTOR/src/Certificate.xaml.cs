/*
 * Code-behind for a WPF certificate page that keeps much of its form state in public string and
 * flag fields and reacts to Shift+F10 shortcuts. On a Shift+F10 press, the key handler finds which
 * control has focus: the Remarks box leads to a remark shortcut, and one of the numbered factor
 * text boxes leads to a factor shortcut. For a factor box, LookUpCAF binds that box to a factor
 * through the commodity analytical factor list and fills its matching label and unit text blocks.
 * It records the binding in factor_textbox_Dictionary. PopulateGrainComboBoxes limits the
 * commodity choices by certificate type.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Text.RegularExpressions;
using System.Windows.Threading;
using Telerik.Windows.Controls;
using Telerik.Windows.Documents.Model;
using System.Linq;
using System.ServiceModel;
using Telerik.Windows;
using POCO_Entities;
using System.Windows.Documents;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Controls.Navigation;
using PDFCreation;
using Telerik.Windows.Documents.Model.Styles;
using O2S.Components.PDFRender4NET;
using Telerik.Windows.Data;
using BitFactory.Logging;
using GradeCalculation;



namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : Page
    {

        private bool boolfee = true;

        /// <summary>
        /// Maps the trailing number of a factor text box (7 for TextBox7) to the FactorId assigned
        /// to it, so each box position holds at most one factor.
        /// </summary>
        public Dictionary<long, long> factor_textbox_Dictionary = new Dictionary<long, long>();
        public bool grainCodeBool;
        public string graincodeText = "";
        private List<long> reinspectedItems = new List<long>();
        
        public List<UnofficialFees> selectedUnofficialFeesList = new List<UnofficialFees>();

        public string changeAfla;
        public string gradeTextDesignation;
        public string lastAflatoxinRemark;
        public string lastAflatoxinRemarkppm;
        public string lastAflatoxinRemarkmgkg;
        public string loadedAflatoxinRemark;
        public string testMethodType;

        public string Rad_RX_CX_PopupWasOpen;

        public string previousOrBetter = "";
        public string getId = "";
        public string correctionMessage;
        public string reinspectionMessage;
        public string lastVomitoxinRemark;

        public string IDWValueDON;

        public string IDWValueAFLA;

        public string txtBoxDON;

        public string txtBoxIDK1;
        public string txtBoxIDK2;
        public string txtBoxStage1;
        public string txtBoxStage2;
        public string txtBoxWeight;
        public string txtBoxIDKTotal;

        public string configLocationId;

        public string FumonisinIDWValue;
        public string FumonisinDisplayValue;
        


        //IDW
        public string txtBoxZEAR1;


        public string txtBoxZEAR2;

        public string txtBoxZEAR3;

        public string txtBoxZEAR4;

        public string IDWValueZEAR1;

        public string IDWValueZEAR2;

        public string IDWValueZEAR3;

        public string IDWValueZEAR4;
        
        public string ZearIDWValue;

        public string txtBoxZearCertText;
        public string txtBoxZearValue;
        
        public string txtFUMChecked;
        public string txtZEARChecked;
        
        
        

        public string AsisOilCertText;
        public string AsisOilValue;
        public string AsisProteinCertText;
        public string AsisProteinValue;
        public string AsisStarchCertText;
        public string AsisStarchValue;

        public string AsisLabel;

        public string odorTextValue;

        public string grainTempLostFocus;

        public bool f7loopbool;

        public string odorRemarks;
        public string odorYesNo;

        private string previousServicePointSearch;
        private string previousInspectorSearch;
        private string previousCustomerSearch;
        private string previousLocationSearch;
        private string previousSearchText;
        private string previousSearchText2;
        private string previousSampleMethod;

        private bool isIDKComplete;


        private void PopulateGrainComboBoxes()
        {
            // Both unofficial certificate types see the whole commodity list; every other type is
            // limited to ProductId 2.
            if(certType=="Unofficial" || certType== "Unofficial Stowage Exam")
                CommodityComboBox.ItemsSource = App.myGlobals.commodityList.OrderBy(x => x.Name);
            else
            {
                CommodityComboBox.ItemsSource = App.myGlobals.commodityList.Where(x => x.ProductId == 2).OrderBy(x => x.Name);
            }
            // This check runs after the branch above, so for any type containing "AMA" it replaces
            // that choice with every commodity except ProductId 6.
            if (certType.Contains("AMA"))
            {
                CommodityComboBox.ItemsSource = App.myGlobals.commodityList.Where(x => x.ProductId != 6).OrderBy(x => x.Name);
            }
        }

      

        

        /// <summary>
        /// Resolves a factor shortcut for the given text box and, if allowed, binds it to that
        /// box's label and unit slots; otherwise warns the user.
        /// </summary>
        public void LookUpCAF(TextBox txt, Shortcuts shortcut)
        {
            // A match needs the shortcut's factor, the abbreviation currently in grainCode and an
            // active entry; the first hit wins.
            CommodityAnalyticalFactor caf = App.myGlobals.cafList.Where(x => x.FactorId == shortcut.FactorId && x.ACCAbbreviation.Abbreviation == grainCode.Text && x.IsActive).FirstOrDefault();
            if (caf != null)
            {
                // The trailing digits of the control name pick the sibling controls, e.g.
                // "TextBox12" gives 12, so Label12 and UnitLbl12 are updated.
                string pattern = "(\\d+)$";
                Match match = System.Text.RegularExpressions.Regex.Match(txt.Name, pattern);
                long number = Convert.ToInt64(match.Value);

                TextBlock myLabel = (TextBlock)FactorsPanel.FindName("Label" + number);

                // An existing label is never overwritten, so a second shortcut on an already
                // labelled box changes nothing here.
                if (String.IsNullOrEmpty(myLabel.Text))
                {
                    // Overwrites a stale entry left for this box number rather than adding a
                    // duplicate key, which Add would reject.
                    if (factor_textbox_Dictionary.ContainsKey(number))
                        factor_textbox_Dictionary[number] = caf.FactorId;
                    else
                      factor_textbox_Dictionary.Add(number, caf.FactorId);

                    myLabel.Text = caf.Factor.Abbreviation;
                    TextBlock myUnitsLbl = (TextBlock)FactorsPanel.FindName("UnitLbl" + number);
                    myUnitsLbl.Text = caf.UnitsAbbreviation;
                }
            }
            // If the Grain Code isn't found in the CAF table
            else if (this.certType.ToLower() == "unofficial")
            {
                // Used only when no active CAF row exists for this grain and the type is exactly
                // "unofficial" in any casing; "Unofficial Stowage Exam" does not reach this
                // branch.
                Factor f = App.myGlobals.factorList.Where(x => x.FactorId == shortcut.FactorId).FirstOrDefault();
                string pattern = "(\\d+)$";
                Match match = System.Text.RegularExpressions.Regex.Match(txt.Name, pattern);
                long number = Convert.ToInt64(match.Value);


                // Unlike the CAF branch, an already mapped box number is left untouched, including
                // its label.
                if (!factor_textbox_Dictionary.ContainsKey(number))
                {
                    factor_textbox_Dictionary.Add(number, f.FactorId);
                    TextBlock myLabel = (TextBlock)FactorsPanel.FindName("Label" + number);
                    myLabel.Text = f.Abbreviation;
                    myLabel.ToolTip = f.Name;
                    TextBlock myUnitsLbl = (TextBlock)FactorsPanel.FindName("UnitLbl" + number);
                    // Factors without a CAF row carry no unit abbreviation, so the unit label is
                    // cleared.
                    myUnitsLbl.Text = "";
                }
            }
            else
            {
                // Reached when the grain has no active CAF row for this factor on an official
                // type, so the factor is refused.
                RadWindow.Alert(new DialogParameters
                {
                    Content = "That factor is not allowed on this grain",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
        }


        
       
       
       

        /// <summary>
        /// Overrides preview key handling so Shift+F10 runs the configured shortcuts before the
        /// focused control receives the key.
        /// </summary>
        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            // WPF reports F10 as a system key, so SystemKey rather than Key is tested.
            if (e.SystemKey == Key.F10)
            {

                // Only Shift+F10 runs a shortcut; a plain F10 skips this block but is still marked
                // handled below.
                if (e.SystemKey == Key.F10 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
                {
                    if (Remarks.IsFocused)
                    {
                        Shortcuts shortcut = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 10 && x.Type == "Remark").FirstOrDefault();
                        if (shortcut != null)
                        {
                            if (shortcut.Action != null)
                                CreateRemark(shortcut);
                        }
                    }

                    else
                    {
                        // Scans the 18 numbered factor boxes to find the focused one; the names
                        // must run from TextBox1 to TextBox18 in FactorsPanel.
                        for (int i = 1; i <= 18; i++)
                        {
                            TextBox txt = (TextBox)FactorsPanel.FindName("TextBox" + i);
                            if (txt.IsFocused)
                            {
                                // Factor shortcuts are looked up separately from remark shortcuts
                                // by Type, and the first entry for key 10 is used.
                                Shortcuts shortcut = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 10 && x.Type == "Factor").FirstOrDefault();
                                if (shortcut != null)
                                {
                                    if (shortcut.Action != null)
                                    {
                                        // LookUpCAF runs first so the box's factor mapping and
                                        // label are in place before the odor popup step.
                                        LookUpCAF(txt, shortcut);
                                        CreateOdorPopup(txt, shortcut);
                                    }
                                }

                            }
                        }
                    }
                }
                    // Every F10 press, with or without Shift, is consumed here, so it never
                    // reaches the default menu-activation handling.
                    e.Handled = true;
            }
        }
    }
}
