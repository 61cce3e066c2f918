/*
 * Handles Enter in the aflatoxin grid. It takes the AflatoxinRemarks row that has focus, falling
 * back to the grid's first row, and fills the placeholders in that row's IDWFormat and
 * FormatString. The filled text is written into the AutoRemarks text box. Placeholder values come
 * from three sources: the aflatoxin factor's DisplayValue after CalculateGrade, the text in
 * txtbox, and the choices made in the isomer and unit popups. The fields lastAflatoxinRemark,
 * lastAflatoxinRemarkppm and lastAflatoxinRemarkmgkg remember what was last written, so a later
 * press replaces that text instead of adding another copy. testMethodType carries the method name
 * from a method row to a later Type row, so the method row must be entered first.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Input;
using System.Windows.Media.Animation;
using GradeCalculation;
using POCO_Entities;
using System.Windows.Automation;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using System.Windows.Interop;
using System.Windows.Threading;
using System.Timers;
using O2S.Components.PDFView4NET;
using System.Windows.Controls.Primitives;


namespace BRIROTOR
{
    public partial class Certificate : System.Windows.Controls.Page
    {
        /// <summary>
        /// Only Return does anything. ar, IDWValueAFLA, testMethodType and the three
        /// lastAflatoxinRemark fields are page fields, so their values carry over from one press to
        /// the next.
        /// </summary>
        private void AflatoxinGrid_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                var uiElement = e.OriginalSource as UIElement;
                // If OriginalSource is not a UIElement, the `as` cast gives null and the key press
                // is ignored.
                if (uiElement != default(UIElement))
                {
                    var row = uiElement.ParentOfType<GridViewRow>();
                    // When the key came from outside any row, the first GridViewCell in the grid's
                    // visual tree picks the row, so Enter still acts on a row.
                    if (row == default(GridViewRow))
                    {
                        GridViewCell cell = AflatoxinGrid.ChildrenOfType<GridViewCell>().FirstOrDefault();
                        if (cell != default(GridViewCell)) row = cell.ParentOfType<GridViewRow>();
                    }
                    // A row with no bound item is skipped entirely, including the aflaPopup close
                    // at the end.
                    if (row != default(GridViewRow) && row.Item != null)
                    {
                        ar = row.Item as AflatoxinRemarks;
                        string remark = ar.FormatString.ToString();
                        // Every append path below builds on this snapshot, taken before this press
                        // changes AutoRemarks.
                        string autoremarks = AutoRemarks.Text.ToString();

                        // If IDWFormat is null or empty, IDWValueAFLA keeps whatever value an
                        // earlier press gave it.
                        if (ar.IDWFormat != null && ar.IDWFormat != "")
                        {
                            IDWValueAFLA = ar.IDWFormat.ToString();
                        }
                        // The ZZ branch wins when IDWFormat holds both ZZ and XX, so XX stays
                        // literal in that case. Without an aflatoxin factor entry, IDWValueAFLA keeps the
                        // raw IDWFormat set above.
                        if (!string.IsNullOrWhiteSpace(ar.IDWFormat))
                        {
                            if (ar.IDWFormat.Contains("ZZ") == true)
                            {
                                CalculateGrade();
                                // The aflatoxin factor is read only after CalculateGrade has refreshed
                                // calculate.FactorDataList, so its DisplayValue matches the
                                // current grade inputs.
                                var aflatoxinData =
                                        calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                                if (aflatoxinData != null)
                                {
                                    // string.Replace swaps every ZZ. For example, "Aflatoxin ZZ
                                    // ppb" with DisplayValue "12" becomes "Aflatoxin 12 ppb".
                                    IDWValueAFLA = ar.IDWFormat.Replace("ZZ", aflatoxinData.DisplayValue);
                                }
                            }
                            else if (ar.IDWFormat.Contains("XX") == true)
                            {
                                CalculateGrade();
                                var aflatoxinData =
                                        calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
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


                        // Any of these six markers sends the row into the placeholder branches. A
                        // row whose TestMethod matches none of the three inner cases writes
                        // nothing here and depends on the TestMethod checks further down.
                        if (ar.FormatString.Contains("XX") == true || ar.FormatString.Contains("ZZ") == true || ar.FormatString.Contains("YY") == true || ar.FormatString.Contains("WW") == true || ar.FormatString.Contains("TT") == true || ar.FormatString.Contains("UU") == true)
                        {
                            // TestMethod is compared with a case-sensitive ==, so the text must
                            // match exactly.
                            if (ar.TestMethod == "Quantitative" && ar.FormatString.Contains("XX") == true)
                            {
                                CalculateGrade();
                                var aflatoxinData =
                                        calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                                // Without an aflatoxin factor entry, XX stays in the remark, as in the
                                // IDWFormat branch.
                                remark = ar.FormatString.Replace("XX", aflatoxinData != null ? aflatoxinData.DisplayValue : "XX");
                                // This is the replace-or-append step. If AutoRemarks still holds
                                // the previous aflatoxin remark, that remark is swapped in place,
                                // so pressing Enter again does not stack copies. The whitespace
                                // check matters because Contains("") is true for every string, so
                                // an empty tracker must not count as a match.
                                if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                                {
                                    AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + remark);
                                }
                                else
                                {
                                    AutoRemarks.Text = autoremarks.ToString() + " " + remark.ToString();
                                }
                                // Both values are stored with the same leading space that was
                                // inserted, so the next press can find the exact text it wrote.
                                testMethodType = " " + ar.TestMethod;
                                lastAflatoxinRemark = " " + remark;

                            }
                            // The condition amounts to HPLC with both YY and ZZ present; XX is
                            // optional. A plain HPLC row with only XX takes the else-if below.
                            if (ar.TestMethod == "HPLC" && ar.FormatString.Contains("YY") == true && ar.FormatString.Contains("ZZ") == true && ar.FormatString.Contains("XX") == true || ar.TestMethod == "HPLC" && ar.FormatString.Contains("YY") == true && ar.FormatString.Contains("ZZ") == true)
                            {

                                // A new RadWindow is built on each press, with the Closed handler
                                // attached to that instance. The same RadIsomerPopup panel is
                                // reused as its content and made visible.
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
                                isomerPopup.ShowDialog();
                                if (RadComboBoxIsomer.SelectedValue != null)
                                {
                                    isomerPopup.Close();
                                }
                                // XX takes the txtbox text and YY takes the isomer shown in the
                                // combo box. ZZ becomes "1" for B1 or B2 and "2" for G1 or G2. For
                                // example, G2 with "4" in txtbox fills YY="G2", ZZ="2", XX="4".
                                // Any other selection leaves ZZ unchanged.
                                remark = remark.Replace("XX", txtbox.Text.ToString());
                                remark = remark.Replace("YY", RadComboBoxIsomer.SelectionBoxItem.ToString());
                                if (RadComboBoxIsomer.SelectionBoxItem.ToString() == "B1" || RadComboBoxIsomer.SelectionBoxItem.ToString() == "B2")
                                {
                                    remark = remark.Replace("ZZ", "1");
                                }
                                if (RadComboBoxIsomer.SelectionBoxItem.ToString() == "G1" || RadComboBoxIsomer.SelectionBoxItem.ToString() == "G2")
                                {
                                    remark = remark.Replace("ZZ", "2");
                                }
                                // The remark gets one leading space here and another when it is
                                // stored or inserted. The tracker therefore starts with two spaces
                                // and matches the text placed in AutoRemarks.
                                remark = " " + remark;
                                if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                                {
                                    AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + remark);
                                }
                                else
                                {
                                    AutoRemarks.Text = autoremarks.ToString() + " " + remark.ToString();
                                }
                                testMethodType = " " + ar.TestMethod;
                                lastAflatoxinRemark = " " + remark;
                            }
                            else if (ar.TestMethod == "HPLC" && ar.FormatString.Contains("XX") == true)
                            {
                                // This follows the Quantitative path: grades are recalculated,
                                // then XX takes the aflatoxin DisplayValue, or stays XX if there
                                // is no factor entry.
                                CalculateGrade();
                                var aflatoxinData =
                                        calculate.FactorDataList.Where(x => x.FactorId == (long)FactorValueId.Aflatoxin).FirstOrDefault();
                                remark = ar.FormatString.Replace("XX", aflatoxinData != null ? aflatoxinData.DisplayValue : "XX");
                                if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                                {
                                    AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + remark);
                                }
                                else
                                {
                                    AutoRemarks.Text = autoremarks.ToString() + " " + remark.ToString();
                                }
                                testMethodType = " " + ar.TestMethod;
                                lastAflatoxinRemark = " " + remark;
                            }
                        }
                        else
                        {
                            // A row with no markers writes its FormatString as is. It uses the
                            // same lastAflatoxinRemark tracker, so it replaces a remark written
                            // earlier by a placeholder row.
                            if (AutoRemarks.Text.Contains(lastAflatoxinRemark) && !string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemark, " " + ar.FormatString);
                            }
                            else
                            {
                                AutoRemarks.Text = autoremarks.ToString() + " " + ar.FormatString.ToString();
                            }
                            testMethodType = " " + ar.TestMethod;
                            lastAflatoxinRemark = " " + ar.FormatString;

                        }
                        // Example: txtbox "2500" gives 2500 / 1000 = 2.5, which is put in for WW.
                        // Empty or non-numeric text is treated as 0.
                        if (ar.TestMethod == "ppm")
                        {
                            // A ppm row has its own tracker, lastAflatoxinRemarkppm, so its text
                            // can sit beside the method remark. XX gets the raw text and WW gets
                            // the same number divided by 1000.
                            remark = ar.FormatString.Replace("XX", txtbox.Text.ToString());
                            decimal ppmvalue;
                            // TryParse and Convert.ToString both use the current culture, so the
                            // decimal separator follows the machine's settings.
                            decimal.TryParse(txtbox.Text.ToString(), out ppmvalue);
                            decimal ppmcalc = ppmvalue / 1000;
                            string mgkgvalue = Convert.ToString(ppmcalc);
                            remark = remark.Replace("WW", mgkgvalue);
                            if (AutoRemarks.Text.Contains(lastAflatoxinRemarkppm) && !string.IsNullOrWhiteSpace(lastAflatoxinRemarkppm))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemarkppm, " " + remark);
                            }
                            else
                            {
                                AutoRemarks.Text = autoremarks.ToString() + " " + remark.ToString();
                            }
                            lastAflatoxinRemarkppm = " " + remark;
                        }
                        // At this point remark still equals FormatString, because only
                        // Quantitative and HPLC rows changed it above.
                        if (ar.TestMethod == "mg/kg_mcg/kg")
                        {
                            // The unit popup is built fresh on each press, like the isomer popup,
                            // and RadMgKgGPopup is reused as its content.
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
                            // If a unit is selected once ShowDialog returns, Close is called on
                            // the popup.
                            if (RadComboBoxMGKG.SelectedValue != null)
                            {
                                mgkggPopup.Close();
                            }
                            // If the selection is neither mg/kg nor µg/kg, TT stays in the remark
                            // and only XX is filled.
                            remark = remark.Replace("XX", txtbox.Text.ToString());
                            if (RadComboBoxMGKG.SelectionBoxItem.ToString() == "mg/kg")
                            {
                                // With mg/kg chosen, the numeric input is divided by 1000. For
                                // example, 750 gives "0.75 mg/kg". With µg/kg, the input is kept
                                // as typed.
                                decimal ppmvalue;
                                decimal.TryParse(txtbox.Text.ToString(), out ppmvalue);
                                decimal ppmcalc = ppmvalue / 1000;
                                string mgkgvalue = Convert.ToString(ppmcalc);
                                remark = remark.Replace("TT", mgkgvalue + " mg/kg");

                            }
                            if (RadComboBoxMGKG.SelectionBoxItem.ToString() == "µg/kg")
                            {
                                remark = remark.Replace("TT", txtbox.Text.ToString() + " µg/kg");

                            }
                            // The mg/kg remark uses its own tracker, lastAflatoxinRemarkmgkg, so
                            // it replaces only its own earlier text.
                            if (AutoRemarks.Text.Contains(lastAflatoxinRemarkmgkg) && !string.IsNullOrWhiteSpace(lastAflatoxinRemarkmgkg))
                            {
                                AutoRemarks.Text = AutoRemarks.Text.Replace(lastAflatoxinRemarkmgkg, " " + remark);
                            }
                            else
                            {
                                AutoRemarks.Text = autoremarks.ToString() + " " + remark.ToString();
                            }
                            lastAflatoxinRemarkmgkg = " " + remark;
                        }
                        // A Type row depends on testMethodType, which an earlier method row set.
                        // If AutoRemarks already names a method, each keyword found is replaced by
                        // that stored name, for example every "Quantitative" becomes "HPLC".
                        // Otherwise the format is appended with XX filled from testMethodType,
                        // leading space included.
                        if (ar.TestMethod == "Type")
                        {
                            remark = ar.FormatString.Replace("XX", testMethodType);
                            // Contains and Replace are case-sensitive. Replace changes every
                            // occurrence of the keyword anywhere in AutoRemarks, not only inside
                            // the aflatoxin remark.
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
                                // If testMethodType is still empty at this point, XX is replaced
                                // by that empty value.
                                AutoRemarks.Text = autoremarks.ToString() + " " + remark.ToString();
                            }
                            // testMethodType keeps only the method name with one leading space, so a
                            // later Type press writes just that name in place of the keyword.
                            testMethodType = string.IsNullOrWhiteSpace(testMethodType) ? testMethodType : " " + testMethodType.Trim();
                        }
                        // aflaPopup is closed once the row has been processed, whichever branch
                        // ran.
                        aflaPopup.Close();
                    }
                }
            }
        }
    }
}
