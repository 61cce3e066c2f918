/*
 * Event handlers for the certificate entry page that drive keyboard focus order, show or hide
 * dependent fields and keep derived values in step with user input. Choosing a sample method sets
 * the top and bottom-sampled checkboxes, the stowage exam and the movement from the method,
 * carrier and certificate type, and writes Movement and CompanyCarrierSampleMethod into
 * App.myGlobals.currentInspection. The specified and as-is checkboxes clear the shared as-is
 * values and call CalculateGrade. The black-light checkboxes keep one status phrase in
 * AutoRemarks, which the consignee selection adds or strips. Date fields warn about or clear old
 * dates in edit mode, and several handlers restore focus after a thread-pool delay marshalled back
 * through the dispatcher.
 */
using POCO_Entities;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using Telerik.Windows.Controls;
using System.Text.RegularExpressions;
using System.Windows.Input;
using BRIROTOR;
using System.Threading;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : Page
    {
        private void SampleMethodComboBox_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter moves focus to the first visible control in the order carrier, movement, top,
            // bottom-sampled, so hidden fields are skipped; grain code is the fallback when none
            // of these is visible.
            if (e.Key == Key.Return)
            {
                if (CarrierInput.Visibility == Visibility.Visible)
                {
                    CarrierInput.Focus();
                }
                else if (movementList.Visibility == Visibility.Visible)
                {
                    movementList.Focus();
                }
                else if (BoolTop.Visibility == Visibility.Visible)
                {
                    BoolTop.Focus();
                }
                else if (BoolBottomSampled.Visibility == Visibility.Visible)
                {
                    BoolBottomSampled.Focus();
                }
                else
                {
                    grainCode.Focus();
                }
                // Marking Enter handled stops it from also reaching the combo box or its parents
                // after focus has moved.
                e.Handled = true;
            }
        }

        private void specifiedCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            specifiedCheckBox.Visibility = Visibility.Visible;
            // When the as-is group is disabled, checking "specified" only reveals the text box;
            // the as-is values are left as they are and the grade is not recalculated.
            if (specifiedCheckBox.IsChecked == true && asIsCheckBoxGroup.IsEnabled == false)
            {
                SpecifiedTextBox.Visibility = Visibility.Visible;
                return;
            }

            // Specified and as-is are exclusive: the as-is box is unticked and its oil, protein
            // and starch values are blanked before the grade is recalculated without them.
            asIsCheckBox.IsChecked = false;
            AsisOilValue = "";
            AsisProteinValue = "";
            AsisStarchValue = "";
            SpecifiedTextBox.Visibility = Visibility.Visible;
            CalculateGrade();
        }

        private void specifiedCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            // Unticking hides and empties the specified text and blanks the as-is values, then
            // recalculates so the grade no longer uses either.
            if (specifiedCheckBox.IsChecked == false)
            {
                SpecifiedTextBox.Visibility = Visibility.Collapsed;
                SpecifiedTextBox.Text = null;
                AsisOilValue = "";
                AsisProteinValue = "";
                AsisStarchValue = "";
                CalculateGrade();
            }
        }

        private void SpecifiedTextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Blank text is skipped, so the reset to "" after a failed check re-raises this event
            // without looping or showing a second alert.
            if (!string.IsNullOrWhiteSpace(SpecifiedTextBox.Text))
            {
                // Accepts an optional minus sign followed by digits and an optional decimal part:
                // "12.5" and "-3" match and start a grade recalculation, while "abc" fails and is
                // rejected. A lone "-" or "." also matches.
                string pattern = @"^-?\d*(d*\.?\d*)?$";
                Match m = Regex.Match(SpecifiedTextBox.Text, pattern);
                if (m.Success)
                {
                    CalculateGrade();
                }
                else
                {
                    RadWindow.Alert(new DialogParameters { Content = "\r\nPlease enter a numeric value.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    SpecifiedTextBox.Text = "";
                    SpecifiedTextBox.Focus();
                }
            }
        }

        private void CustomerListKeyUp(object sender, KeyEventArgs e)
        {
            try
            {

                // Any exception in this handler, including a failed cast of the key event's
                // original source, is caught by the empty outer catch, so a failed search does
                // nothing visible.
                TextBox textbox = (TextBox)e.OriginalSource;

                if (textbox != null)
                {
                    string searchText = string.Empty;
                    searchText = companyList.Text;
                    if (searchText != null && searchText.Length >= 1)
                    {
                        // Re-running only when the text differs from the last search means keys
                        // that change no text, such as Shift, leave the selection alone.
                        if (searchText != previousCustomerSearch)
                        {
                            // Up and Down are left to the drop-down so the user can move through
                            // the matches without them being recomputed.
                            if (e.Key != Key.Down && e.Key != Key.Up)
                            {
                                previousCustomerSearch = searchText;
                                try
                                {
                                    // Case-insensitive search: the customer number must start with
                                    // the text, while name or location need only contain it.
                                    // Typing "12" matches number 123 and any name or location
                                    // containing "12".
                                    var source = from c in App.myGlobals.customerList
                                                 where
                                                     (c.Number != null && c.Number.ToString().ToUpper().StartsWith(searchText.ToUpper())) ||
                                                     (c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper()))
                                                     ||
                                                     (c.Location != null && c.Location.ToUpper().Contains(searchText.ToUpper()))
                                                 select c;

                                    if (source.Count() > 0)
                                    {
                                        // An exact number match takes precedence over the first
                                        // match. With "12" typed and customers 123 and 12 both in
                                        // the list, customer 12 is selected.
                                        CustomerConfig selectedCustomer = (from x in source
                                                                           where x.Number.ToString().ToUpper().Equals(searchText.ToUpper())
                                                                           select x).FirstOrDefault();
                                        if (selectedCustomer == null)
                                        {
                                            companyList.SelectedItem = source.FirstOrDefault();
                                        }
                                        else
                                        {
                                            companyList.SelectedItem = selectedCustomer;
                                        }
                                    }

                                    // Setting SelectedItem can replace the combo box text with the
                                    // item's display text, so the typed text is put back. The
                                    // caret goes to its end with nothing selected so typing
                                    // continues.
                                    companyList.Text = searchText;
                                    companyList.IsDropDownOpen = true;
                                    textbox.SelectionLength = 0;
                                    textbox.CaretIndex = searchText.Length;
                                }
                                catch (NullReferenceException ex)
                                {
                                    // On a null reference during the search the drop-down's items
                                    // are cleared and the error is logged rather than shown.
                                    companyList.ItemsSource = null;
                                    App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                                }
                            }
                        }
                    }
                }
                else
                {
                    MessageBox.Show("Error keyup received but could not find the sender object.");
                    App.myGlobals.logger.LogWarning("Certificate.xaml.cs: CustomerListKeyUp(): Error: keyup received but could not find the sender object");
                }
            }
            catch (Exception)
            {
            }
        }

        private void servicePointList_KeyUp(object sender, KeyEventArgs e)
        {
        }

        private void companyList_DropDownOpened(object sender, EventArgs e)
        {
        }

        private void SampleMethodComboBox_LostFocus(object sender, RoutedEventArgs e)
        {
            // With no sample method chosen, every field set below keeps its current state.
            if (SampleMethodComboBox.SelectedValue == null)
            {
                return;
            }
            if (carrierList.SelectedValue != null)
            {
                // Looks up the company's configuration for this carrier and sample method pair.
                // The first entry the match predicate accepts is stored on the current inspection,
                // or null if none is accepted.
                CarrierSampleMethodMatch match = new CarrierSampleMethodMatch { grainCarrierID = Convert.ToInt64(carrierList.SelectedValue), sampleMethodID = Convert.ToInt64(SampleMethodComboBox.SelectedValue) };
                App.myGlobals.currentInspection.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(new Func<CompanyCarrierSampleMethod, bool>(match.Matches)).Take(1).FirstOrDefault<CompanyCarrierSampleMethod>();
            }

            //find out sampleMethod is Mechinary Top or Local Probe
            SampleMethod wantedSampleMethod = App.myGlobals.sampleMethodList.Where(x => x.SampleMethodId == Convert.ToInt64(SampleMethodComboBox.SelectedValue)).FirstOrDefault();

            //show top checkbox
            if (wantedSampleMethod.SampleDepth != 0)
            {
                // A method with a non-zero sample depth starts with "top" ticked, and one with
                // depth 0 starts unticked.
                BoolTop.IsChecked = true;
            }
            else
            {
                BoolTop.IsChecked = false;
            }

            // BoolTop_Click runs only on the first focus loss after the method changed, and the
            // flag is then cleared so later focus losses do not repeat it.
            if (samplemethodChanged == true)
            {
                BoolTop_Click(sender, e);
            }
            samplemethodChanged = false;

            //show BoolBottomSampled
            switch (wantedSampleMethod.BottomNotSampledAction)
            {
                // The method's BottomNotSampledAction picks the bottom-sampled state: "checked"
                // shows it ticked and "disabled" hides it unticked. "unchecked" and any other
                // value show it unticked.
                case "checked":
                    BoolBottomSampled.Visibility = Visibility.Visible;
                    BoolBottomSampled.IsChecked = true;
                    break;
                case "disabled":
                    BoolBottomSampled.Visibility = Visibility.Collapsed;
                    BoolBottomSampled.IsChecked = false;
                    break;
                case "unchecked":
                    BoolBottomSampled.Visibility = Visibility.Visible;
                    BoolBottomSampled.IsChecked = false;
                    break;
                default:
                    BoolBottomSampled.Visibility = Visibility.Visible;
                    BoolBottomSampled.IsChecked = false;
                    break;
            }

            //if its submitted, hide the movement box
            if (SampleMethodComboBox.SelectedValue.Equals("Submitted") && carrierList.SelectedValue.Equals("Submitted"))
            {
                // A submitted sample on a submitted carrier has no movement, so the movement
                // controls are hidden and any chosen movement is cleared.
                movementDefault.Visibility = Visibility.Collapsed;
                movementList.SelectedValue = null;
                movementList.Visibility = Visibility.Collapsed;
            }

            //show Partial Exam
            if (SampleMethodComboBox.Text == "Mechanical Diverter" && carrierList.Text == "Hopper" && BoolStowageExam.IsChecked != true && !certType.Contains("Unofficial"))
            {
                // The stowage exam is ticked automatically only when the inspection has no stowage
                // value yet, so an earlier choice by the user is not overridden.
                if (App.myGlobals.currentInspection.BoolStowageExam == null)
                {
                    BoolStowageExam.IsChecked = true;
                    BoolStowageExam_Click(this, e);
                }
            }

            //set movement panel visibility
            if (SampleMethodComboBox.Text == "Local Probe")
            {
                // For a local probe, export certificates get the fixed movement "Export"; all
                // other certificate types get "Local", with sample depth and bottom-sampled
                // cleared. In both cases the movement list is hidden and the label states the
                // movement.
                if (certType == "Export")
                {
                    movementList.Visibility = Visibility.Collapsed;
                    App.myGlobals.currentInspection.Movement = "Export";
                    movementDefault.Content = "Movement is Export";
                }
                else if (carrierList.Text == "Local")//carrier type is local
                {
                    //clear fields
                    SampleDepth.Text = "";
                    BoolBottomSampled.IsChecked = false;
                    movementDefault.Content = "Movement is Local";
                    movementList.Visibility = Visibility.Collapsed;
                    App.myGlobals.currentInspection.Movement = "Local";
                }
                else
                {
                    //clear fields
                    SampleDepth.Text = "";
                    BoolBottomSampled.IsChecked = false;
                    movementDefault.Content = "Movement is Local";
                    movementList.Visibility = Visibility.Collapsed;
                    App.myGlobals.currentInspection.Movement = "Local";
                }

            }
            else
            {
                // Once the label has been set to the local text, a later non-probe method keeps
                // the movement as it is. Unofficial certificates change neither the movement nor
                // the controls here.
                if (SampleMethodComboBox.Text != "Local Probe" && movementDefault.Content != "Movement is Local")
                {
                    if (certType == "Export")
                    {
                        movementList.Visibility = Visibility.Collapsed;
                        App.myGlobals.currentInspection.Movement = "Export";
                        movementDefault.Content = "Movement is Export";
                    }
                    else if (certType != "Unofficial")
                    {
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                    }
                }
            }
        }
        
        private void inspectorList_DropDownOpened(object sender, EventArgs e)
        {
        }

        #region Weight Certificate Popup
        private void RadWeightCertPopup_Activated(object sender, EventArgs e)
        {
            // One-shot flag: when set, activating the weight certificate popup sends focus to the
            // main window instead, and the flag is cleared so later activations behave normally.
            if (cancelIDK == true)
            {
                mainWindow.Focus();
                cancelIDK = false;
            }

        }
        #endregion




        private void inspectorList_GotFocus(object sender, RoutedEventArgs e)
        {
            // The drop-down opens only when focus lands on the combo box's inner text box, so
            // focus reaching other parts of the control leaves it closed.
            if (e.OriginalSource is TextBox)
            {
                TextBox textbox = (TextBox)e.OriginalSource;
                if (textbox != null)
                {
                    inspectorList.IsDropDownOpen = true;
                }
            }
        }

        private void customerList_GotFocus(object sender, RoutedEventArgs e)
        {
            if (e.OriginalSource is TextBox)
            {
                TextBox textbox = (TextBox)e.OriginalSource;
                if (textbox != null)
                {
                    companyList.IsDropDownOpen = true;
                }
            }
        }

        private void servicepointList_GotFocus(object sender, RoutedEventArgs e)
        {
            if (e.OriginalSource is TextBox)
            {
                TextBox textbox = (TextBox)e.OriginalSource;
                if (textbox != null)
                {
                    servicePointList.IsDropDownOpen = true;
                }
            }
        }

        private void locationList_GotFocus(object sender, RoutedEventArgs e)
        {
            // The drop-down is opened only if it is closed, so focus returning from the open list
            // does not open it again.
            if (locationList.IsDropDownOpen == false)
            {
                if (e.OriginalSource is TextBox)
                {
                    TextBox textbox = (TextBox)e.OriginalSource;
                    if (textbox != null)
                    {
                        locationList.IsDropDownOpen = true;
                    }
                }
            }
        }

        private void inspectorList_LostFocus(object sender, RoutedEventArgs e)
        {
            if (e.OriginalSource is TextBox)
            {
                TextBox textbox = (TextBox)e.OriginalSource;
                if (textbox != null)
                {
                    // The typed text is stored as the last search, then replaced by the selected
                    // inspector's name so a partial entry is not left in the box. inspectorBool is
                    // set whether or not anything was selected.
                    previousInspectorSearch = textbox.Text;
                }
            }
            if (inspectorList.SelectedItem != null)
            {
                inspectorList.Text = ((Inspector)inspectorList.SelectedItem).Name;
            }
            inspectorBool = true;
        }

        private void servicePointList_LostFocus(object sender, RoutedEventArgs e)
        {
            if (e.OriginalSource is TextBox)
            {
                TextBox textbox = (TextBox)e.OriginalSource;
                if (textbox != null)
                {
                    previousServicePointSearch = textbox.Text;
                }
            }
        }

        private void DateOfSample_LostFocus(object sender, RoutedEventArgs e)
        {
            //check is a previous inspection date
            if (e.OriginalSource is RadWatermarkTextBox && mode == "edit")
            {
               

                DateTime? dt1;
                DateTime dt2;

                dt2 = DateTime.Today.AddMonths(-6);

                dt1 = DateOfSample.SelectedDate;

                // A date more than six months before today is cleared and refused. A date 10 days
                // old passes this test and only gets the five-day warning below, keeping its
                // value.
                if (dt1 < dt2)
                {
                    RadWindow.Alert(new DialogParameters { Content = "You have entered a date that is older than 6 months old", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });

                    DateOfSample.SelectedDate = null;

                    // set focus back on previous control
                    ThreadPool.QueueUserWorkItem((object obj) =>
                    {
                        Thread.Sleep(50);
                        PanTicketNum.Dispatcher.Invoke((Action)(() =>
                        {
                            DateOfSample.Focus();
                        }));
                        return;
                    });
                }
                else
                {
                    dt2 = DateTime.Today.AddDays(-5);

                    if (dt1 < dt2)
                    {
                        RadWindow.Alert(new DialogParameters { Content = "You have entered a date that is older than 5 days old", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                    }

                }

            }

        }

        private void DateOfService_LostFocus(object sender, RoutedEventArgs e)
        {
            //check is a previous inspection date
            if (e.OriginalSource is RadWatermarkTextBox && mode == "edit")
            {


                DateTime? dt1;
                DateTime dt2;

                dt2 = DateTime.Today.AddMonths(-6);

                dt1 = DateOfService.SelectedDate;

                // A date older than six months is cleared and focus is sent back to the picker
                // after the same 50 ms delay used for the sample date.
                if (dt1 < dt2)
                {
                    RadWindow.Alert(new DialogParameters { Content = "You have entered a date that is older than 6 months old", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });

                    DateOfService.SelectedDate = null;

                    // set focus back on previous control
                    ThreadPool.QueueUserWorkItem((object obj) =>
                    {
                        Thread.Sleep(50);
                        PanTicketNum.Dispatcher.Invoke((Action)(() =>
                        {
                            DateOfService.Focus();
                        }));
                        return;
                    });
                }

                // This check is not in an else branch, and dt1 still holds the entered value, so a
                // date past six months raises this alert too. A date 10 days old raises only this
                // one and keeps its value.
                dt2 = DateTime.Today.AddDays(-5);

                if (dt1 < dt2)
                {
                    RadWindow.Alert(new DialogParameters { Content = "You have entered a date that is older then 5 days old", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                }
            }
        }

        #region Inspector and Customer tab movement

        private void PreviousDatePicker_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Handled on the preview event so Enter and Tab both move to TextBox1 before the date
            // picker can act on them.
            if (e.Key == Key.Return)
            {
                TextBox1.Focus();
                e.Handled = true;
            }
            else if (e.Key == Key.Tab)
            {
                TextBox1.Focus();
                e.Handled = true;
            }
        }

        #endregion

        #region Syradex Black Light options

        private void SyradexBlackLightCheckbox_Click(object sender, RoutedEventArgs e)
        {
            CheckBox checkBox = (CheckBox)sender;

            // The two black-light boxes are exclusive. Ticking one unticks the other and strips
            // the other's phrase from the remarks before the new phrase is written.
            if (checkBox.Name == "SyradexBlackLightPositiveCheckbox")
            {
                if (SyradexBlackLightPositiveCheckbox.IsChecked == true)
                {
                    if (SyradexBlackLightNegativeCheckbox.IsChecked == true)
                    {
                        SyradexBlackLightNegativeCheckbox.IsChecked = false;
                        RemoveBlackLightStatus();
                    }
                }
            }
            else
            {
                if (SyradexBlackLightNegativeCheckbox.IsChecked == true)
                {
                    if (SyradexBlackLightPositiveCheckbox.IsChecked == true)
                    {
                        SyradexBlackLightPositiveCheckbox.IsChecked = false;
                        RemoveBlackLightStatus();
                    }
                }
            }

            // Unticking the only ticked box leaves neither ticked, so whichever phrase is present
            // is removed.
            if (SyradexBlackLightPositiveCheckbox.IsChecked == false && SyradexBlackLightNegativeCheckbox.IsChecked == false)
            {
                RemoveBlackLightStatus();
            }

                // Switching from negative to positive: the negative box is unticked,
                // RemoveBlackLightStatus finds no positive phrase and strips "Black Light
                // negative.". The Contains test below then fails and "Black Light positive." is
                // appended, so one phrase remains.
                if (SyradexBlackLightPositiveCheckbox.IsChecked == true)
                {
                    if (AutoRemarks.Text.Contains("Black Light negative."))
                    {
                        AutoRemarks.Text = AutoRemarks.Text.Replace("Black Light negative.", "Black Light positive.");
                    }
                    else
                    {
                        AutoRemarks.Text += "Black Light positive.";
                    }
                }
                else if (SyradexBlackLightNegativeCheckbox.IsChecked == true)
                {
                    if (AutoRemarks.Text.Contains("Black Light positive."))
                    {
                        AutoRemarks.Text = AutoRemarks.Text.Replace("Black Light positive.", "Black Light negative.");
                    }
                    else
                    {
                        AutoRemarks.Text += "Black Light negative.";
                    }
                }
            }

        private void consigneeList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Consignee 15 shows the black-light controls and appends the current status, which is
            // empty when neither box is ticked. Any other consignee hides them and strips the
            // phrase. getHeight then re-runs because the panel size has changed.
            if (consigneeList.SelectedValue != null)
            {
                if (consigneeList.SelectedValue.ToString() == "15")
                {
                    SyradexBlackLightLabel.Visibility = Visibility.Visible;
                    SyradexBlackLightPositiveCheckbox.Visibility = Visibility.Visible;
                    SyradexBlackLightNegativeCheckbox.Visibility = Visibility.Visible;

                    AutoRemarks.Text += BlackLightStatus();
                }
                else
                {
                    SyradexBlackLightLabel.Visibility = Visibility.Collapsed;
                    SyradexBlackLightPositiveCheckbox.Visibility = Visibility.Collapsed;
                    SyradexBlackLightNegativeCheckbox.Visibility = Visibility.Collapsed;

                    RemoveBlackLightStatus();
                }
                getHeight();
            }
            else
            {
                // With no selected value, the newly added item decides. A consignee other than 15
                // changes nothing here, and an empty selection hides the controls and strips the
                // phrase.
                if (e.AddedItems.Count > 0)
                {
                    if (((Consignee)e.AddedItems[0]).ConsigneeId == 15)
                    {
                        SyradexBlackLightLabel.Visibility = Visibility.Visible;
                        SyradexBlackLightPositiveCheckbox.Visibility = Visibility.Visible;
                        SyradexBlackLightNegativeCheckbox.Visibility = Visibility.Visible;
                        AutoRemarks.Text += BlackLightStatus();
                    } 
                }
                else
                {
                    SyradexBlackLightLabel.Visibility = Visibility.Collapsed;
                    SyradexBlackLightPositiveCheckbox.Visibility = Visibility.Collapsed;
                    SyradexBlackLightNegativeCheckbox.Visibility = Visibility.Collapsed;
                    RemoveBlackLightStatus();
                }
                getHeight();
            }
        }

        /// <summary>
        /// Positive takes precedence if both boxes are ticked, and an empty string is returned when
        /// neither is.
        /// </summary>
        private string BlackLightStatus()
        {
            if (SyradexBlackLightPositiveCheckbox.IsChecked == true)
            {
                return "Black Light positive.";
            }
            else if (SyradexBlackLightNegativeCheckbox.IsChecked == true)
            {
                return "Black Light negative.";
            }
            return "";
        }

        /// <summary>
        /// Removes one phrase kind, trying the phrase of the ticked box first and falling back to
        /// the other. With neither ticked, negative is tried first. Replace removes every copy of
        /// the chosen phrase.
        /// </summary>
        private void RemoveBlackLightStatus()
        {
            if (SyradexBlackLightPositiveCheckbox.IsChecked == true)
            {
                if (AutoRemarks.Text.Contains("Black Light positive."))
                {
                    AutoRemarks.Text = AutoRemarks.Text.Replace("Black Light positive.", "");
                }
                else
                {
                    AutoRemarks.Text = AutoRemarks.Text.Replace("Black Light negative.", "");
                }
            }
            else if (SyradexBlackLightNegativeCheckbox.IsChecked == true)
            {
                if (AutoRemarks.Text.Contains("Black Light negative."))
                {
                    AutoRemarks.Text = AutoRemarks.Text.Replace("Black Light negative.", "");
                }
                else
                {
                    AutoRemarks.Text = AutoRemarks.Text.Replace("Black Light positive.", "");
                }
            }
            else
            {
                if (AutoRemarks.Text.Contains("Black Light negative."))
                {
                    AutoRemarks.Text = AutoRemarks.Text.Replace("Black Light negative.", "");
                }
                else
                {
                    AutoRemarks.Text = AutoRemarks.Text.Replace("Black Light positive.", "");
                }
            }
        }

        #endregion

        #region shortcuts popup
        private void closeRadShortcutsPopupBtn_RadShortcutsPopup(object sender, RoutedEventArgs e)
        {
            shortcutsPopup.Close();
        }
        #endregion

        #region Unofficial Fees popup
        private void closeUnofficialBtn_Click(object sender, RoutedEventArgs e)
        {
            unofficialFeesPopup.Close();
        }

        private void closeFeeQty_Click(object sender, RoutedEventArgs e)
        {   
		}

        private void AflatoxinButton_Click(object sender, RoutedEventArgs e)
        {
            aflaPopup.Close();
        }

        private void AflatoxinKitButton_Click(object sender, RoutedEventArgs e)
        {
            // With no kit selected the click does nothing. The kit is stored in the in-memory
            // company configuration and saved through the service under the active session, and
            // the popup closes only after the save call returns.
            if (KitComboBox.SelectedItem != null)
            {
                App.myGlobals.currentCompanyConfig.InspectionCompany.AflatoxinKit = KitComboBox.Text;
                App.WCFClient.saveInspectionCompanyAfla(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, KitComboBox.Text, App.myGlobals.session.ActiveSessionId);

                aflaKitPopup.Close();
            }
           
        }

        #endregion

        private void Page_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            getHeight();
        }

        private void RadWeightCertPopup_Closed(object sender, Telerik.Windows.Controls.WindowClosedEventArgs e)
        {
            // The popup's content is dropped on close. After a 700 ms delay, focus goes back to
            // the control saved in oldFocus if it is still enabled, otherwise to the main window.
            weightCertPopup.Content = null;
            ThreadPool.QueueUserWorkItem((object obj) =>
            {
                Thread.Sleep(700);
                PanTicketNum.Dispatcher.Invoke((Action)(() =>
                {
                    if (oldFocus.IsEnabled)
                    {
                        oldFocus.Focus();
                    }
                    else
                    {
                        App.myGlobals.BRIROTORMainWindow.Focus();
                    }
                    
                }));
                return;
            });
        }

        private void FeeGrid_CellEditEnded(object sender, GridViewCellEditEndedEventArgs e)
        {
            // Recomputes the edited row's total from quantity and price, so a quantity of 3 at a
            // price of 2.50 gives 7.50. The row is then reassigned as the selection.
            InvoiceLineItem invoiceLineItem = (InvoiceLineItem)FeesGrid.SelectedItem;
            invoiceLineItem.TotalAmount = (invoiceLineItem.Quantity * invoiceLineItem.Price);
            FeesGrid.SelectedItem = invoiceLineItem;
        }

        #region Bool Clicks
        private void BoolBottomSampled_Click(object sender, RoutedEventArgs e)
        {
            // Clicking moves keyboard focus onto the checkbox so the field order continues from
            // it.
            BoolBottomSampled.Focus();
        }

        private void BoolDelivery_Click(object sender, RoutedEventArgs e)
        {
            BoolDelivery.Focus();
        }
        #endregion

        private void Identification_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Only official and official sample-only certificates limit the identification to 50
            // characters, compared case-insensitively. A pasted 51-character value is cut to 50
            // and the user is alerted. Setting Text re-raises this event, but the length is then
            // 50, so it stops.
            if (certType.ToLower() == "official" || certType.ToLower() == "official sample only")
            {

                if (Identification.Text.Length > 50)
                {
                    Identification.Text = Identification.Text.Substring(0, 50);
                    RadWindow.Alert(new DialogParameters() { Content = "You have reached the maximum characters allowed.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                }
            }
        }
		
        private void BoolUserFee_Click(object sender, RoutedEventArgs e)
        {
            // Focus moves to the user-fee checkbox unless the sender is a RadComboBox, in which
            // case focus stays where it is.
            if (sender != null && sender.GetType().Name != "RadComboBox")
            {
                BoolUserFee.Focus();
            }
        }

    }
}
