/*
 * Drives keyboard data entry on the weight certificate page. Most handlers are PreviewKeyDown
 * handlers that, on Enter or Return, move focus to the next field and mark the key handled; the
 * order depends on which optional fields and panels are visible and on the certType field. The
 * chain runs from the ticket number through company, location, optional permit, identification,
 * consignee, optional movement, grain code and quantity, then weight or date-time fields, remarks
 * and the fee grid, with a second chain from results through inspector and service point to Save.
 * The company, location, consignee and inspector boxes also have KeyUp handlers that search the
 * global lists in App.myGlobals and pick a match. Those searches share the previous-text fields,
 * which skip a repeat search of unchanged text, and inspectorBool, which suppresses one inspector
 * search.
 */
using POCO_Entities;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Documents.FormatProviders.Pdf;

using PDFCreation;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for WeightCertificate.xaml
    /// </summary>
    public partial class WeightCertificate : Page
    {
        /// <summary>
        /// DateOfSample_Alert check if the date is to old
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DateOfSample_Alert(object sender, Telerik.Windows.Controls.Calendar.CalendarDateChangedEventArgs e)
        {
            // The comparison includes the time of day, so a value at midnight exactly five days
            // back is already earlier than Now minus five days once the current day is past
            // midnight. For example, at noon on the 10th, a sample date of the 5th at 00:00
            // triggers the alert.
            if (App.myGlobals.currentWeightInspection.DateOfSample < System.DateTime.Now.AddDays(-5))
            {
                Telerik.Windows.Controls.RadWindow.Alert(new DialogParameters { Content = "You have entered a date that is older then 5 days old", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                // The date is clamped to exactly five days ago, using the current time of day, so
                // a date the user picks can never stay older than that limit.
                App.myGlobals.currentWeightInspection.DateOfSample = System.DateTime.Now.AddDays(-5);
            }
        }

        /// <summary>
        /// companyList selection changed event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void companyList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }
        
        /// <summary>
        /// movementList selection changed event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void movementList_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // A null selection leaves the country controls as they were; only a real selection
            // re-evaluates their visibility.
            if (movementList.SelectedValue != null)
            {
                // The country fields are shown only when both conditions hold: the movement is
                // Export and certType is one of the three official certificate types below. Every
                // other combination falls through to the collapse at the end.
                if (movementList.SelectedValue.ToString() == "Export")
                {
                    // certType is compared by exact display string, so a change in wording or
                    // casing of these names silently hides the country fields.
                    if (certType == "Class X Weights (Official)" ||
                     certType == "Class Y Weights (Official)" ||
                     certType == "Commodity Weights (AMA Official)")
                    {
                        // The early return skips the collapse below, which is the default for
                        // every other selection.
                        this.countryLabel.Visibility = System.Windows.Visibility.Visible;
                        this.countryList.Visibility = System.Windows.Visibility.Visible;
                        return;
                    }
                }
                // Collapsed rather than Hidden, so the label and list take no layout space when
                // they do not apply.
                this.countryLabel.Visibility = System.Windows.Visibility.Collapsed;
                this.countryList.Visibility = System.Windows.Visibility.Collapsed;
            }
        }

        /// <summary>
        /// PanTicketNum_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void PanTicketNum_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // While the ticket number is empty, every key, including Tab and Enter, goes through
            // to the text box unhandled, so none of the custom navigation below runs until
            // something has been typed.
            if (this.PanTicketNum.Text == "")
            {
                return;
            }

            // Tab is redirected to the company list, and marking it handled stops the default tab
            // order from moving focus somewhere else.
            if (e.Key == Key.Tab)
            {
                this.companyList.Focus();
                if (this.PanTicketNum.Text == "")
                {
                    this.PanTicketNum.Focus();
                }
                e.Handled = true;
            }
            // Right arrow jumps straight to Identification instead of moving the caret inside the
            // text box, because the key is marked handled.
            if (e.Key == Key.Right)
            {
                this.Identification.Focus();
                if (this.PanTicketNum.Text == "")
                {
                    this.PanTicketNum.Focus();
                }
                e.Handled = true;
            }
            // Down arrow is turned into a Right arrow when a plain TextBox has focus. The
            // exact-type check excludes TextBox subclasses. The key is marked handled whether or
            // not the conversion happens.
            if (e.Key == Key.Down)
            {
                if (Keyboard.FocusedElement.GetType() == typeof(TextBox))
                {
                    // Two Right presses are produced: one through Windows Forms SendKeys, queued
                    // to the OS, and one synthetic KeyDown routed directly through the WPF
                    // InputManager to the primary keyboard source.
                    System.Windows.Forms.SendKeys.SendWait("{RIGHT}");
                    KeyEventArgs keyEvent = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Right);
                    keyEvent.RoutedEvent = Keyboard.KeyDownEvent;
                    InputManager.Current.ProcessInput(keyEvent);
                }
                e.Handled = true;
            }
            // Enter and Return share this path; the two enum members carry the same value, so
            // either test catches the key.
            if (e.Key == Key.Return || e.Key == Key.Enter)
            {
                this.companyList.Focus();
                // Focus is first sent to the company list and then pulled back while the ticket
                // label is visible, which keeps the user on the ticket field in that state.
                if (this.PanTicketNum.Text == "" || this.PanTicketNumLabel.Visibility == System.Windows.Visibility.Visible)
                {
                    this.PanTicketNum.Focus();
                }
                e.Handled = true;
            }
        }

        /// <summary>
        /// companyList_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void companyList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Enter confirms the company and moves on to the location list. Other keys reach the
            // combo box normally, so typing still feeds CustomerListKeyUp.
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                this.locationList.Focus();
                e.Handled = true;
            }
        }

        /************************************New way to search using telerik Third Party Control***********************************************/

        /// <summary>
        /// CustomerListKeyUp(): The key up event is used to accomplish these objectives
        ///     1. Recognize the first key pressed and place that key pressed at the beginning of what's in the text bar.
        ///     2. Recognize each and every key pressed on after then first and inputs it into the string
        ///     3. Select the item automatically from the drop box when what the user inputted matches the item
        ///     4. Open the drop box when the key pressed is not the down or up arrow
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CustomerListKeyUp(object sender, RoutedEventArgs e)
        {
            // Only key-ups that come from the combo box's inner TextBox are handled. The handler
            // must be wired to a key event, because e is cast directly to KeyEventArgs below.
            if (e.OriginalSource is TextBox)
            {
                TextBox textbox = (TextBox)e.OriginalSource;

                if (textbox is TextBox)
                {
                    var searchText = "";
                    searchText = this.companyList.Text;
                    // A search runs only for a non-empty text that differs from the last searched
                    // text and for keys other than Up and Down. Up and Down are left for stepping
                    // through the open drop-down without triggering a new search.
                    if (searchText != null && searchText.Length >= 1 && searchText != previousSearchText && ((KeyEventArgs)e).Key != Key.Down && ((KeyEventArgs)e).Key != Key.Up)
                    {
                        // previousSearchText is also written by ConsigneeListKeyUp. The skip
                        // therefore applies when the text equals the last text searched in either
                        // the company box or the consignee box.
                        previousSearchText = searchText;
                        try
                        {
                            // A customer matches when its number starts with the text or its name
                            // or location contains it, all compared in upper case. For example,
                            // "12" matches number 1234, and also a customer named "DOCK 12" at any
                            // number.
                            var r = from c in App.myGlobals.customerList
                                    where ((c.Number != null && c.Number.ToString().ToUpper().StartsWith(searchText.ToUpper())) || (c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper())) || (c.Location != null && c.Location.ToUpper().Contains(searchText.ToUpper())))
                                    select c;

                            var rr = from c in r
                                     select c;

                            // The query is deferred, so Count, Where and FirstOrDefault each
                            // re-run the filter over App.myGlobals.customerList.
                            if (rr.Count() > 0)
                            {
                                // An exact number match is preferred over the first partial match.
                                // Typing "12" therefore selects customer 12 rather than an earlier
                                // 1234 or "DOCK 12".
                                CustomerConfig record = rr.Where(x => x.Number.ToString().ToUpper().Equals(searchText.ToUpper())).FirstOrDefault();

                                if (record == null)
                                {
                                    // With no exact number match, the first customer in list order
                                    // that passes the filter is selected.
                                    this.companyList.SelectedItem = rr.FirstOrDefault();
                                }
                                else
                                {
                                    this.companyList.SelectedItem = record;
                                }
                            }
                            // Text is restored after SelectedItem is set, because selecting an
                            // item replaces the editable text with the item's display text and
                            // would overwrite what the user typed.
                            this.companyList.Text = searchText;
                            this.companyList.IsDropDownOpen = true;
                            // Clearing the selection and putting the caret at the end lets the
                            // next keystroke append to the typed text instead of replacing
                            // highlighted text.
                            textbox.SelectionLength = 0;
                            textbox.CaretIndex = searchText.Length;
                        }
                        catch (NullReferenceException ex)
                        {
                            // Any null reference during the search clears the company list's items
                            // and logs a warning instead of letting the exception escape the key
                            // handler.
                            this.companyList.ItemsSource = null;
                            App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                        }
                    }
                }
                else
                {
                    System.Windows.MessageBox.Show("Error keyup received but could not find the sender object.");
                    App.myGlobals.logger.LogWarning("Certificate.xaml.cs: CustomerListKeyUp(): Error: keyup received but could not find the sender object");
                }
            }
        }

        /************************************New way to search using telerik Third Party Control***********************************************/

        /// <summary>
        /// locationList_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void locationList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // The permit number is visited only when that field is visible; otherwise Enter goes
            // straight to Identification.
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                if (this.PermitNumber.Visibility == System.Windows.Visibility.Visible)
                {
                    PermitNumber.Focus();
                }
                else
                {
                    Identification.Focus();

                }
                e.Handled = true;
            }
        }

        /////////////////////////////// NEW Location List Search TDC //////////////////////////////////////
        /// <summary>
        /// locationListKeyUp(): The key up event is used to accomplish three objectives like the customerListKeyUp
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void LocationListKeyUp(object sender, RoutedEventArgs e)
        {
            // Navigation keys are ignored up front, so the Enter that locationList_PreviewKeyDown
            // uses to move focus never triggers a location search.
            if (((KeyEventArgs)e).Key == Key.Tab || ((KeyEventArgs)e).Key == Key.Return || ((KeyEventArgs)e).Key == Key.Enter)
            {
                return;
            }


            // A key-up from a source that is not a text box is ignored.
            TextBox textbox = e.OriginalSource as TextBox;

            if (textbox is TextBox)
            {

                var searchText = "";

                // The text of the location combo box, not the inner TextBox, is the search term.
                searchText = this.locationList.Text;

                // This uses the same gating as the customer search, but with its own
                // previousLocationSearch field, so location searches are not skipped by text
                // searched in other boxes.
                if (searchText != null && searchText.Length >= 1 && searchText != previousLocationSearch && ((KeyEventArgs)e).Key != Key.Down && ((KeyEventArgs)e).Key != Key.Up)
                {
                    // previousSearchText2 is assigned together with previousLocationSearch, but
                    // only previousLocationSearch is read in the gate above.
                    previousSearchText2 = searchText;
                    previousLocationSearch = searchText;
                    try
                    {
                        // The projection copies Location into Name, so the Name test in the filter
                        // below checks the location a second time; in effect the search matches a
                        // number prefix or a location substring.
                        var myCustomerList = from x in App.myGlobals.customerList
                                             select new { CustomerConfigId = x.CustomerConfigId, Name = x.Location, Number = x.Number, Location = x.Location };

                        var r = from c in myCustomerList
                                where ((c.Number != null && c.Number.ToString().ToUpper().StartsWith(searchText.ToUpper())) || (c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper())) || (c.Location != null && c.Location.ToUpper().Contains(searchText.ToUpper())))
                                select c;

                        var rr = from c in r
                                 select c;

                        if (rr.Count() > 0)
                        {
                            // As with the company search, an exact number match wins over the
                            // first partial match.
                            var record = rr.Where(x => x.Number.ToString().ToUpper().Equals(searchText.ToUpper())).FirstOrDefault();

                            if (record == null)
                            {
                                // The selection is made by CustomerConfigId through SelectedValue
                                // rather than by item, because the projected anonymous objects are
                                // not the items bound to the list.
                                this.locationList.SelectedValue = rr.FirstOrDefault().CustomerConfigId;

                            }
                            else
                            {
                                this.locationList.SelectedValue = record.CustomerConfigId;

                            }
                        }
                        // The typed text is restored after the selection for the same reason as in
                        // CustomerListKeyUp.
                        this.locationList.Text = searchText;
                        this.locationList.IsDropDownOpen = true;
                        textbox.SelectionLength = 0;
                        textbox.CaretIndex = searchText.Length;
                    }
                    catch (NullReferenceException ex)
                    {
                        // On a null reference the location list's items are cleared and the error
                        // is logged; nothing is rethrown.
                        this.locationList.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                    }
                }

            }
        }

        /// <summary>
        /// PermitNumber_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void PermitNumber_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // The permit number is reached only when it is visible, and Enter always continues to
            // Identification.
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                Identification.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// Identification_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Identification_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Right arrow skips ahead to the net weight field instead of moving the caret.
            if (e.Key == Key.Right)
            {
                NetWeightTxt.Focus();
                e.Handled = true;
            }
            // Enter moves on to the consignee list, the next step of the main entry chain.
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                consigneeList.Focus();
                e.Handled = true;
            }
            // Down arrow is converted to a Right arrow in the same way as in
            // PanTicketNum_PreviewKeyDown, by SendKeys followed by a synthetic KeyDown through the
            // InputManager.
            if (e.Key == Key.Down)
            {
                if (Keyboard.FocusedElement.GetType() == typeof(TextBox))
                {
                    System.Windows.Forms.SendKeys.SendWait("{RIGHT}");
                    KeyEventArgs keyEvent = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Right);
                    keyEvent.RoutedEvent = Keyboard.KeyDownEvent;
                    InputManager.Current.ProcessInput(keyEvent);

                }
                e.Handled = true;
            }
        }

        /// <summary>
        /// ConsigneeListKeyUp(): The key up event is used to accomplish three objectives like the customerListKeyUp
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ConsigneeListKeyUp(object sender, RoutedEventArgs e)
        {
            // Unlike the location handler, a key-up from a source that is not a TextBox reaches
            // the else branch below, which shows a message box.
            TextBox textbox = e.OriginalSource as TextBox;

            if (textbox is TextBox)
            {
                var searchText = "";
                searchText = this.consigneeList.Text;

                // Consignee searches need at least two characters, so a single typed letter leaves
                // the list untouched.
                if (searchText != null && searchText.Length >= 2 && searchText != previousSearchText && ((KeyEventArgs)e).Key != Key.Down && ((KeyEventArgs)e).Key != Key.Up)
                {
                    // previousSearchText is shared with CustomerListKeyUp, as noted there.
                    previousSearchText = searchText;
                    try
                    {
                        // A consignee matches when its code or name contains the text, ignoring
                        // case. There is no exact-match preference, so the first match in list
                        // order is selected.
                        var r = from c in App.myGlobals.consigneeList
                                where ((c.Code != null && c.Code.ToUpper().Contains(searchText.ToUpper())) || (c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper())))
                                select c;

                        var rr = from c in r
                                 select c;

                        if (rr.Count() > 0)
                        {
                            this.consigneeList.SelectedItem = rr.FirstOrDefault();
                        }
                        // The typed text is put back after the selection so the user's input is
                        // not replaced by the item's display text.
                        this.consigneeList.Text = searchText;
                        this.consigneeList.IsDropDownOpen = true;
                        textbox.SelectionLength = 0;
                        textbox.CaretIndex = searchText.Length;
                    }
                    catch (NullReferenceException ex)
                    {
                        // On a null reference the consignee list's items are cleared and the error
                        // is logged.
                        this.consigneeList.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                    }
                }

            }
            else
            {
                System.Windows.MessageBox.Show("Error keyup received but could not find the sender object.");
                App.myGlobals.logger.LogWarning("Certificate.xaml.cs: LocationListKeyUp(): Error: keyup received but could not find the sender object");
            }
        }
        
        /// <summary>
        /// consigneeList_LostFocus()
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void consigneeList_LostFocus(object sender, RoutedEventArgs e)
        {
            // When the box loses focus, any partial search text is replaced by the full name of
            // the selected consignee. With no selection, the typed text is left as it is.
            if (this.consigneeList.SelectedItem != null)
            {
                Consignee selectedConsignee = (Consignee)this.consigneeList.SelectedItem;
                this.consigneeList.Text = selectedConsignee.Name;
            }
        }

        /// <summary>
        /// consigneeList_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void consigneeList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // The movement list is visited only when it is visible; otherwise focus goes to
                // the grain code.
                if (this.movementList.Visibility == System.Windows.Visibility.Visible)
                {
                    movementList.Focus();
                }
                else
                {
                    grainCode.Focus();

                }
                e.Handled = true;
            }
 
        }
        
        /// <summary>
        /// movementList_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void movementList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Enter on the movement list always continues to the grain code. Country selection,
            // when shown, is not part of this Enter chain.
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                grainCode.Focus();
                e.Handled = true;
            }        
        }

        /// <summary>
        /// grainCode_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void grainCode_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // The lost-focus handler is called directly, so its processing of the grain code
                // finishes before focus moves to Quantity.
                grainCode_LostFocus(sender, e);
                Quantity.Focus();
                e.Handled = true;
            }
        }
        
        /// <summary>
        /// CommodityComboBox_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CommodityComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // The optional class and subclass combo boxes are visited only when visible, and
                // each falls back to Quantity.
                if (this.ClassComboBox.Visibility == System.Windows.Visibility.Visible)
                {
                    ClassComboBox.Focus();
                }
                else
                {
                    Quantity.Focus();
                }
                e.Handled = true;
            }
        }
        
        /// <summary>
        /// ClassComboBox_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ClassComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // The subclass box is visited only when visible; otherwise focus goes straight to
                // Quantity.
                if (this.SubclassComboBox.Visibility == System.Windows.Visibility.Visible)
                {
                    this.SubclassComboBox.Focus();
                }
                else
                {
                    Quantity.Focus();
                }
                e.Handled = true;
            }
        }
        
        /// <summary>
        /// SubclassComboBox_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SubclassComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                Quantity.Focus();
                e.Handled = true;
            }
        }
        
        /// <summary>
        /// Quantity_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Quantity_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // The next stop after Quantity depends on the visible panels, checked in this
                // order: classified-weight buttons first, then the date-time panel, then Remarks.
                if (ClassifiedWeightPanel.Visibility == System.Windows.Visibility.Visible)
                {
                    ClassIBtn.Focus();

                }
                else if (DateTimePanel.Visibility == System.Windows.Visibility.Visible)
                {
                    // For the AMA commodity certificate, the net weight field comes before any
                    // time pickers.
                    if (certType == "Commodity Weights (AMA Official)")
                    {
                        NetWeightTxt.Focus();
                    }
                    else
                    {
                        // When neither picker is visible, focus stays on Quantity, but Enter is
                        // still marked handled.
                        if (StartDateTimePicker.Visibility == System.Windows.Visibility.Visible)
                        {
                            StartDateTimePicker.Focus();
                        }
                        else if (FinishTimePicker.Visibility == System.Windows.Visibility.Visible)
                        {
                            FinishTimePicker.Focus();
                        }


                    }
                }
                else
                {
                    // With neither panel visible, the weight and time steps are skipped and entry
                    // goes straight to the remarks.
                    Remarks.Focus();

                }
                e.Handled = true;
            }
        }
        
        /// <summary>
        /// StartDateTimePicker_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void StartDateTimePicker_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                FinishTimePicker.Focus();
                e.Handled = true;
            }
        }
        
        /// <summary>
        /// FinishTimePicker_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void FinishTimePicker_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                Remarks.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// Remarks_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Remarks_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return ||e.Key == Key.Tab)
            {
                // When the fee grid has rows but no selection, the first row is selected before
                // focus moves, so keyboard input in the grid starts on a real row.
                if (this.FeeGrid.Items.Count > 0 && this.FeeGrid.SelectedItem == null)
                {
                    this.FeeGrid.SelectedItem = this.FeeGrid.Items[0];
                }

                // Tab is captured here too, so leaving Remarks by Tab also lands on the fee grid
                // instead of following the default tab order.
                this.FeeGrid.Focus();
                e.Handled = true;
            }
            // WPF reports F10 as a system key, so it is read from SystemKey rather than Key.
            if (e.SystemKey == Key.F10)
            {
                // Only Shift+F10 while Remarks itself has focus runs the remark shortcut; F10 with
                // other modifiers, or from other elements, is only swallowed.
                if (e.SystemKey == Key.F10 && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift && this.Remarks.IsFocused)
                {
                    //capture shift + f10 to do shortcut menu
                    //get the shortcut object

                    Shortcuts myAction = App.myGlobals.shortcutList.Where(x => x.FunctionKey == 10 && x.Type == "Remark").FirstOrDefault();

                    // The first configured shortcut with function key 10 and type "Remark" is
                    // used. No matching entry, or an entry with no Action, does nothing.
                    if (myAction != null)
                    {
                        if (myAction.Action != null)
                        {
                            CreateRemark(myAction);
                        }                        
                    }
                }

                // F10 is marked handled in every case, so it never passes on to other handlers,
                // with or without Shift.
                e.Handled = true;
            }
        }

        /// <summary>
        /// Results_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Results_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Enter on the results field begins the second chain: inspector, date of service,
            // service point, then Save.
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                inspectorList.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// InspectorListKeyUp(): The key up event is used to accomplish three objectives
        ///     1. Recognize the first key pressed and place that key pressed at the beginning of what's in the text bar.
        ///     2. Recognize each and every key pressed on after then first and inputs it into the string
        ///     3. Open the drop box if a match is made
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void InspectorListKeyUp(object sender, RoutedEventArgs e)
        {
            TextBox textbox = e.OriginalSource as TextBox;
            // A true inspectorBool suppresses exactly one key-up search, because it is reset to
            // false at the end of every call.
            if (inspectorBool == false)
            {
                if (textbox is TextBox)
                {
                    var searchText = "";
                    searchText = this.inspectorList.Text;

                    // The search needs at least two characters. Unlike the other searches, the
                    // previous-text field is updated after the check, on every key-up from the
                    // TextBox.
                    if (searchText != null && searchText.Length >= 2 && searchText != previousInspectorSearch && ((KeyEventArgs)e).Key != Key.Down && ((KeyEventArgs)e).Key != Key.Up)
                    {
                        try
                        {
                            // Initials are tried first. Names are searched only when no initials
                            // contain the text, so "JO" selects an inspector with initials "JOB"
                            // before one named "John".
                            var r = from i in App.myGlobals.inspectorList
                                     where (i.Initials != null && i.Initials.ToUpper().Contains(searchText.ToUpper()))
                                     select i;

                            var rr = from i in r
                                     select i;

                            if (rr.Count() != 0)
                            {
                                this.inspectorList.SelectedItem = rr.FirstOrDefault();
                            }
                            else
                            {
                                // This fallback runs only when no initials matched, taking the
                                // first inspector whose name contains the text.
                                var a = from i in App.myGlobals.inspectorList
                                        where (i.Name != null && i.Name.ToUpper().Contains(searchText.ToUpper()))
                                        select i;

                                var aa = from i in a
                                         select i;

                                if (aa.Count() != 0)
                                {
                                    this.inspectorList.SelectedItem = aa.FirstOrDefault();
                                }
                                
                            }
                            this.inspectorList.Text = searchText;
                            this.inspectorList.IsDropDownOpen = true;
                            // Only the caret is moved here; the selection length is not cleared as
                            // it is in the other searches.
                            textbox.CaretIndex = searchText.Length;
                        }
                        catch (NullReferenceException ex)
                        {
                            this.inspectorList.ItemsSource = null;
                            App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                        }
                    }
                    // The text is recorded even when no search ran, such as after an Up or Down
                    // key, so an unchanged text is not searched again on the next key-up.
                    previousInspectorSearch = searchText;
                }
                else
                {
                    System.Windows.MessageBox.Show("Error keyup received but could not find the sender object.");
                    App.myGlobals.logger.LogWarning("Certificate.xaml.cs: InspectorListKeyUp(): Error: keyup received but could not find the sender object");
                }
            }
            // The reset runs whether or not a search happened, so each true value set elsewhere
            // blocks only the next key-up.
            inspectorBool = false;
        }

        /// <summary>
        /// inspectorList_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void inspectorList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // After the inspector comes the date of service; WeighMasterTxt_PreviewKeyDown
                // also leads here.
                DateOfService.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// DateOfService_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void DateOfService_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                servicePointList.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// servicePointList_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void servicePointList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // Save is focused but not pressed, so the user confirms with a further key.
                SaveBtn.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// ClassIBtn_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ClassIBtn_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                ClassIIBtn.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// ClassIIBtn_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ClassIIBtn_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // When the net weight panel is hidden, focus goes to the finish time picker and
                // the start picker is skipped.
                if (NetWeightPanel.Visibility == System.Windows.Visibility.Visible)
                {
                    NetWeightTxt.Focus();
                }
                else
                {
                    FinishTimePicker.Focus();
                }
                e.Handled = true;
            }
        }
    
        /// <summary>
        /// NetWeightTxt_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void NetWeightTxt_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // Time pickers are checked in order, start before finish. When neither is visible,
                // focus stays on the net weight field, though Enter is handled.
                if (DateTimePanel.Visibility == System.Windows.Visibility.Visible)
                {
                    if (StartDateTimePicker.Visibility == System.Windows.Visibility.Visible)
                    {
                        StartDateTimePicker.Focus();
                    }
                    else if (FinishTimePicker.Visibility == System.Windows.Visibility.Visible)
                    {
                        FinishTimePicker.Focus();
                    }                   
                }
                else
                {
                    Remarks.Focus();
                }
                e.Handled = true;
            }
        }

        /// <summary>
        /// importClosed event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void importClosed(object sender, Telerik.Windows.Controls.WindowClosedEventArgs e)
        {
            // A closed window without a result, such as one dismissed without a button, is treated
            // as a cancel.
            if (!e.DialogResult.HasValue)
            {
                e.DialogResult = false;
            }

            // Only a confirmed import moves the inspection to proof and opens the proof view.
            if (e.DialogResult == true)
            {
                try
                {
                    // Any exception from the service call is discarded, and the proof view is
                    // opened afterwards whether or not the move succeeded.
                    App.WCFClient.moveImportToProof(this.importedInspection.InspectionId, App.myGlobals.session.ActiveSessionId);
                }
                catch { }

                // The "cert" sender and null arguments are passed to the main window's proof
                // handler to switch the main window to the proof view.
                this.mainWindow.Proof_Click("cert", null);
            }
        }
        /// <summary>
        /// WeighMasterTxt_PreviewKeyDown event
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void WeighMasterTxt_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // The weigh master field joins the second chain at the date of service.
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                DateOfService.Focus();
                e.Handled = true;
            }
        }
    }
}
