/*
 * Code-behind for a data-entry page. It steers keyboard movement in its grids and moves fee
 * definitions between an available list and a selected list inside a fees popup, then totals the
 * selected fees. It checks a pan ticket number against the service for earlier certificates and
 * reacts with a label, an import confirmation or a duplicate popup. It also warns about sample and
 * service dates, filters remark shortcuts, applies the grade-or-better choice and blocks refresh
 * navigation. The fee handlers share unofficialFeeList and selectedUnofficialFeesList. Each popup
 * hosts a panel declared on the page, and its Closed handler sets Content to null so the same
 * panel can be hosted again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Navigation;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Controls.Navigation;
using Telerik.Windows.Data;
using Application = System.Windows.Application;
using MessageBox = System.Windows.MessageBox;
using ListBox = System.Windows.Controls.ListBox;
using POCO_Entities;
using Windows1 = global::System.Windows;

namespace BRIROTOR
{
    public partial class Certificate : Page
    {

        /// <summary>
        /// Locks DuplicateGrid to the popup height minus 10 by setting both MinHeight and
        /// MaxHeight; for example, a popup height of 400 pins the grid at 390. Nothing changes
        /// while Height is NaN, which is the case when no explicit height has been set.
        /// </summary>
        private void GridHeightHackDPTN(object sender, EventArgs e)
        {
            if (!Double.IsNaN(this.RadDuplicatePopup.Height))
            {
                this.DuplicateGrid.MaxHeight = this.RadDuplicatePopup.Height - 10;
                this.DuplicateGrid.MinHeight = this.RadDuplicatePopup.Height - 10;
            }
        }

        /// <summary>
        /// Turns Tab into Down and Shift+Tab into Up, so tabbing moves between rows instead of
        /// leaving the grid. Marking the original event handled stops the Tab from also moving
        /// focus.
        /// </summary>
        private void Grid_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.IsDown)
            {
                if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift)
                {
                    // The synthesized key is sent to the active input source through the
                    // InputManager, so the focused element receives it as a real keypress.
                    // RoutedEvent must be set first, or there is no event for the input manager to
                    // raise.
                    KeyEventArgs keyEvent = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Down);
                    keyEvent.RoutedEvent = Keyboard.KeyDownEvent;
                    InputManager.Current.ProcessInput(keyEvent);
                    e.Handled = true;
                }


                if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
                {
                    KeyEventArgs keyEvent = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Up);
                    keyEvent.RoutedEvent = Keyboard.KeyDownEvent;
                    InputManager.Current.ProcessInput(keyEvent);
                    e.Handled = true;
                }

            }
        }

        private void GridSelected_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.IsDown)
            {

            }
        }

        #region Fees
            /// <summary>
            /// Each time the available-fees grid gains focus, selection resets to its first row,
            /// even if another row was selected before.
            /// </summary>
            private void UnofficialFeesGrid_GotFocus(object sender, RoutedEventArgs e)
            {
                if (this.UnofficialFeesGrid.Items.Count > 0)
                {
                    this.UnofficialFeesGrid.SelectedItem = this.UnofficialFeesGrid.Items[0];
                }

                // Makes the selected row the current row as well, so keyboard actions start from
                // the row that shows as selected.
                if (this.UnofficialFeesGrid.CurrentItem != this.UnofficialFeesGrid.SelectedItem)
                {
                    this.UnofficialFeesGrid.CurrentItem = this.UnofficialFeesGrid.SelectedItem;
                }
            }

            /// <summary>
            /// Unlike the available grid, only SelectedItem is moved to the first row here;
            /// CurrentItem is left as it was.
            /// </summary>
            private void SelectedUnofficialFeesGrid_GotFocus(object sender, RoutedEventArgs e)
            {
                if (this.SelectedUnofficialFeesGrid.Items.Count > 0)
                {
                    this.SelectedUnofficialFeesGrid.SelectedItem = this.SelectedUnofficialFeesGrid.Items[0];
                }

            }

            /// <summary>
            /// The row is found by walking up from the clicked element, so double-clicking a header
            /// or an empty area finds no row and does nothing.
            /// </summary>
            private void UnofficialFeesGrid_MouseDoubleClick(object sender, Windows1.Input.MouseButtonEventArgs e)
            {
                var downSource = e.OriginalSource as UIElement;
                if (downSource != null)
                {
                    var row = downSource.ParentOfType<GridViewRow>();
                    if (row != null && row.Item != null)
                    {
                        FeeDefinition feeDefinition = (FeeDefinition)row.Item;
                        // A chosen fee enters the selected list with quantity 1 and is removed
                        // from the available list, so it cannot be picked twice until it is
                        // cleared.
                        selectedUnofficialFeesList.Add(new UnofficialFees(1, feeDefinition));
                        unofficialFeeList.Remove(feeDefinition);

                        this.PopulateSelectedUnofficialFeesGrid();
                        this.PopulateUnofficialFeesGrid();
                    }
                }
             
            }

            /// <summary>
            /// Return does the same move as a double-click, but it takes the row from the grid's
            /// SelectedItem instead of the pointer. ContainerFromItem yields null when no row
            /// container exists for that item, and then nothing happens.
            /// </summary>
            private void UnofficialFeesGrid_KeyDown(object sender, KeyEventArgs e)
            {
  
                if (e.Key == (Key.Return))
                {
                    var downSource = e.OriginalSource as UIElement;
                    GridViewRow row = this.UnofficialFeesGrid.ItemContainerGenerator.ContainerFromItem(this.UnofficialFeesGrid.SelectedItem) as GridViewRow;
                    if (downSource != null)
                    {
                        if (row != null && row.Item != null)
                        {
                            FeeDefinition feeDefinition = (FeeDefinition)row.Item;
                            selectedUnofficialFeesList.Add(new UnofficialFees(1, feeDefinition));
                            unofficialFeeList.Remove(feeDefinition);

                            this.PopulateSelectedUnofficialFeesGrid();
                            this.PopulateUnofficialFeesGrid();

                            // Focus moves to the selected grid so the quantity of the fee just
                            // added can be edited at once.
                            this.SelectedUnofficialFeesGrid.Focus();

                        }
                    }

                }            
                
            }

            /// <summary>
            /// In the selected-fees grid, plain Return is replaced by a synthesized F2, the
            /// RadGridView begin-edit key. Shift+Return is left unhandled.
            /// </summary>
            private void SelectedUnofficialFeesGrid_KeyDown(object sender, System.Windows.Input.KeyEventArgs e)
            {
                if (e.Key == (Key.Return))
                {
                    var downSource = e.OriginalSource as UIElement;
                    GridViewRow row = this.SelectedUnofficialFeesGrid.ItemContainerGenerator.ContainerFromItem(this.SelectedUnofficialFeesGrid.SelectedItem) as GridViewRow;
                    if (downSource != null)
                    {
                        if (row != null && row.Item != null)
                        {
                            if (e.Key == Key.Return && (Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift)
                            {
                                KeyEventArgs keyEvent = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.F2);
                                keyEvent.RoutedEvent = Keyboard.KeyDownEvent;
                                InputManager.Current.ProcessInput(keyEvent);
                                e.Handled = true;
                            }
 

                        }
                    }

                }


                // With exactly one selected fee, Tab sends focus back to the available grid. With
                // more than one, Tab and Shift+Tab move down and up a row. With none, no row is
                // found and the key passes through.
                if (e.Key == (Key.Tab))
                {
                    var downSource = e.OriginalSource as UIElement;
                    GridViewRow row = this.SelectedUnofficialFeesGrid.ItemContainerGenerator.ContainerFromItem(this.SelectedUnofficialFeesGrid.SelectedItem) as GridViewRow;
                    if (downSource != null)
                    {
                        if (row != null && row.Item != null)
                        {

                            if (this.SelectedUnofficialFeesGrid.Items.Count == 1)
                            {
                                this.UnofficialFeesGrid.Focus();
                                return;
                            }

                            if (this.SelectedUnofficialFeesGrid.Items.Count > 1)
                            {
                                if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift)
                                {
                                    KeyEventArgs keyEvent = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Down);
                                    keyEvent.RoutedEvent = Keyboard.KeyDownEvent;
                                    InputManager.Current.ProcessInput(keyEvent);
                                    e.Handled = true;
                                }


                                if (e.Key == Key.Tab && (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
                                {
                                    KeyEventArgs keyEvent = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource, 0, Key.Up);
                                    keyEvent.RoutedEvent = Keyboard.KeyDownEvent;
                                    InputManager.Current.ProcessInput(keyEvent);
                                    e.Handled = true;
                                }




                                // Any cell still in edit mode is committed, so the typed value
                                // reaches the bound item.
                                if (this.SelectedUnofficialFeesGrid.CurrentCell.IsInEditMode)
                                {
                                    this.SelectedUnofficialFeesGrid.CurrentCell.CommitEdit();
                                }
                            }

                        }
                    }

                }




            }



            /// <summary>
            /// Rebind makes the grid re-read the list after it has been changed in place.
            /// </summary>
            private void PopulateSelectedUnofficialFeesGrid()
            {
                this.SelectedUnofficialFeesGrid.ItemsSource = selectedUnofficialFeesList;
                this.SelectedUnofficialFeesGrid.Rebind();
            }

            /// <summary>
            /// Every fee definition already selected is removed from the available list first, so
            /// nothing shows in both grids. Only active fees are shown, sorted by name; inactive
            /// ones stay in the list but are hidden.
            /// </summary>
            private void PopulateUnofficialFeesGrid()
            {
                foreach (UnofficialFees i in selectedUnofficialFeesList)
                {
                    unofficialFeeList.Remove(i.feeDefinition);
                }


                // The query is lazy, so the grid sees the list's contents as they are whenever it
                // enumerates them.
                this.UnofficialFeesGrid.ItemsSource = unofficialFeeList.Where(x => x.BoolActive == true).OrderBy(x => x.FeeName);
                this.UnofficialFeesGrid.Rebind();
            }

            /// <summary>
            /// Returns every selected fee definition to the available list before clearing the
            /// selection; clearing first would drop them from both lists.
            /// </summary>
            private void ClearFeesBtn_Click(object sender, RoutedEventArgs e)
            {
                foreach (UnofficialFees i in selectedUnofficialFeesList)
                {
                    unofficialFeeList.Add(i.feeDefinition);
                }
                selectedUnofficialFeesList.Clear();

                this.PopulateSelectedUnofficialFeesGrid();
                this.PopulateUnofficialFeesGrid();
            }

            /// <summary>
            /// Builds a new modal window on each click around the page's fee panel, centred on the
            /// main window, then totals the selection.
            /// </summary>
            private void UnofficialFeesBtn_Click(object sender, RoutedEventArgs e)
            {
                unofficialFeesPopup = new RadWindow();
                unofficialFeesPopup.VerticalAlignment = VerticalAlignment.Center;
                unofficialFeesPopup.HorizontalAlignment = HorizontalAlignment.Center;
                unofficialFeesPopup.Header = "Unofficial Fees";
                unofficialFeesPopup.Margin = new Thickness(0);
                unofficialFeesPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                unofficialFeesPopup.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                RadUnofficialFeesPopup.Visibility = System.Windows.Visibility.Visible;
                unofficialFeesPopup.Content = RadUnofficialFeesPopup;
                // Detaching the panel on close lets the next window take it as content, because a
                // WPF element can have only one logical parent.
                unofficialFeesPopup.Closed += new EventHandler<WindowClosedEventArgs>(unofficialFeesPopup_Closed);
                unofficialFeesPopup.ShowDialog();
                // The total is the sum of quantity times amount over the selected fees; for
                // example, 2 × 12.50 plus 1 × 5.00 gives 30.00, shown in currency format.
                decimal feeSum = 0;
                foreach (UnofficialFees i in selectedUnofficialFeesList)
                {
                    feeSum += (i.quantity * i.feeDefinition.Amount).Value;
                }

                FeeTotalLbl.Content = "Fees Total: " + feeSum.ToString("c");
            }

            void unofficialFeesPopup_Closed(object sender, WindowClosedEventArgs e)
            {
                unofficialFeesPopup.Content = null;
            }
        #endregion  

        /// <summary>
        /// Runs the duplicate check when the pan ticket box loses focus. It skips the check when
        /// focus went to CloseBtn, when the box is empty, or when the certificate type contains
        /// "Weight".
        /// </summary>
        private void PanTicketNum_LostFocus(object sender, RoutedEventArgs e)
        {
            //logic to check if the close button was clicked - if it was return and don't validate the pan ticket number
            IInputElement focusedControl = FocusManager.GetFocusedElement(this);
            RadButton b = focusedControl as RadButton;
            if (b != null)
            {
                if (b.Name == "CloseBtn")
                {
                    return;
                }
            }

            // Cleared before any early return, so importClosed never acts on a match found for an
            // earlier ticket number.
            importedInspection = null;
            if (PanTicketNum.Text == "" || certType.Contains("Weight"))
            {
                return;
            }
            PanTicketNumLabel.Visibility = Visibility.Hidden;
            // This placeholder is replaced by the service result; a null result means no earlier
            // certificate was found.
            Inspection possibleInspection = new Inspection();

            

            try
            {
                //inspection method that only checks the duplication in the same company setup location
                possibleInspection = App.WCFClient.CheckInspectionPanTixs(App.myGlobals.currentCompanyConfig.InspectionCompany.InspectionCompanyId, PanTicketNum.Text, null, App.myGlobals.session.ActiveSessionId);
            }
            catch (Exception ex)
            {
                ex.ToString();
                // When the service call fails, the user is warned, the data entry panel is
                // re-enabled and the frame navigates to the home page, leaving this page.
                Telerik.Windows.Controls.RadWindow.Alert(new Telerik.Windows.Controls.DialogParameters() { Content = "Network connection was lost -- this Pan Ticket Number may already exist.", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });

                App.myGlobals.BRIROTORMainWindow.DataEntryPanel.IsEnabled = true;
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);

                return;
            }

            if (possibleInspection != null) //there is a potential match
            {
                // A match that is the inspection currently being edited is not treated as a
                // duplicate.
                if (possibleInspection.InspectionId != App.myGlobals.currentInspection.InspectionId)
                {
                    // Only matches entered within the last 60 days raise the popup or import flow;
                    // one from 59 days ago does, one from 61 days ago only sets the label text. A
                    // null DateOfEntry fails this comparison and goes to the else branch.
                    if (possibleInspection.DateOfEntry > DateTime.Now.AddDays(-60)) //only show the dates that are less than 60 days ago (so they won't see a ton of old guys).
                    {
                        if (possibleInspection.BoolObsolete == true)
                        {
                            // DateOfEntry has a value here, because the 60-day comparison only
                            // passes with one.
                            PanTicketNumLabel.Content = "A certificate was entered with that same Pan Ticket Number on " + possibleInspection.DateOfEntry.Value.ToString("d") + " and has since been Reinspected, Corrected or Voided.";
                            PanTicketNumLabel.Visibility = Visibility.Visible;
                            return;
                        }
                        // Both flags are nullable, so a null in either skips the import path.
                        if (possibleInspection.IsImported == true && possibleInspection.IsReProcessed == false)
                        {
                            this.importedInspection = possibleInspection;
                            DialogParameters importConfirm = new DialogParameters();
                            importConfirm.Content = "This ticket has been imported from GIP1. " + "\r\n" + " To ensure the integrity of the cert it will need to be edited and saved in proofing. " + "\r\n" + " Click OK to go to the proofing screen.";
                            importConfirm.Owner = App.myGlobals.BRIROTORMainWindow;
                            importConfirm.DialogStartupLocation = WindowStartupLocation.CenterOwner;
                            importConfirm.Closed += new EventHandler<WindowClosedEventArgs>(importClosed);
                            // The confirm dialog's answer is handled in importClosed; returning
                            // here keeps the duplicate popup from also opening.
                            RadWindow.Confirm(importConfirm);
                            return;
                        }
                        mostRecentGlobal = possibleInspection;

                        // A fixed 200 by 310 modal alert hosts the page's Rad_RX_CX_Popup panel;
                        // its Closed handler detaches the panel again.
                        rxcxPopup = new RadWindow();
                        rxcxPopup.Height = 200;
                        rxcxPopup.Width = 310;
                        rxcxPopup.VerticalAlignment = VerticalAlignment.Center;
                        rxcxPopup.HorizontalAlignment = HorizontalAlignment.Center;
                        rxcxPopup.Header = "Duplicate Pan Ticket Alert";
                        rxcxPopup.Margin = new Thickness(0);
                        rxcxPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                        rxcxPopup.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
                        Rad_RX_CX_Popup.Visibility = System.Windows.Visibility.Visible;
                        rxcxPopup.Content = Rad_RX_CX_Popup;
                        rxcxPopup.Closed += new EventHandler<WindowClosedEventArgs>(rxcxPopup_Closed);
                        rxcxPopup.ShowDialog();

                        // Marks this focus event handled.
                        e.Handled = true;
  
                    }
                    else
                    {
                        // Formatting with {0:d} shows the date only; a null date formats as an
                        // empty string.
                        PanTicketNumLabel.Content = "A certificate was entered with that same Pan Ticket Number on " + string.Format("{0:d}", possibleInspection.DateOfEntry);
                        PanTicketNumLabel.Visibility = Visibility.Visible;
                    }
                }


            }
        }

        void rxcxPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            rxcxPopup.Content = null;
        }

        /// <summary>
        /// A dismissed dialog with no result counts as cancel. On OK the service is asked to move
        /// the imported inspection to proofing, and the proofing screen opens even if that call
        /// throws.
        /// </summary>
        private void importClosed(object sender, Telerik.Windows.Controls.WindowClosedEventArgs e)
        {
            if (e.DialogResult == null)
            {
                e.DialogResult = false;
            }
            if (e.DialogResult != null)
            {
                if (e.DialogResult.Value)
                {
                    try
                    {
                        App.WCFClient.moveImportToProof(this.importedInspection.InspectionId, App.myGlobals.session.ActiveSessionId);
                       
                    }
                    catch
                    {
                    }
                    mainWindow.Proof_Click("cert", null);
                }
            }
        }

        /// <summary>
        /// Closes the duplicate alert and sets the open marker. Unless duplicatepopupOpen is set,
        /// it refocuses the pan ticket box. The flag is reset afterwards, so only the next call is
        /// affected.
        /// </summary>
        private void myFocus(object sender, RoutedEventArgs e)
        {
            this.rxcxPopup.Close();
            this.Rad_RX_CX_PopupWasOpen = "Open";

            if (this.duplicatepopupOpen == false)
            {
                // The focus call runs about 700 ms later on a pool thread. It is passed back
                // through the dispatcher because WPF elements may only be touched from the thread
                // that owns them.
                System.Threading.ThreadPool.QueueUserWorkItem(delegate(object state)
                {
                    System.Threading.Thread.Sleep(700);
                    this.PanTicketNum.Dispatcher.Invoke(new Action(delegate
                    {
                        this.PanTicketNum.Focus();
                    }));
                });
            }
            this.duplicatepopupOpen = false;
            e.Handled = true;
        }


        /// <summary>
        /// A double-clicked row in the duplicate list becomes selectedInspectionFromDuplicates, and
        /// the duplicate popup is closed.
        /// </summary>
        private void RadDuplicatePopup_MouseDoubleClick(object sender, Windows1.Input.MouseButtonEventArgs e)
        {
            var downSource = e.OriginalSource as UIElement;
            if (downSource != null)
            {
                var row = downSource.ParentOfType<GridViewRow>();
                if (row != null && row.Item != null)
                {
                    this.selectedInspectionFromDuplicates = (Inspection)row.Item;
                    this.duplicatePopup.Close();
                }
            }
        }


        private void DateOfSample_Alert(object sender, SelectionChangedEventArgs e)
        {

            // The comparison uses the current time, not midnight. At 10:00 on the 10th, a sample
            // dated the 5th at 00:00 is older than the 5th at 10:00 and triggers the warning. A
            // null date never warns, and the date is not changed.
            if (App.myGlobals.currentInspection.DateOfSample < DateTime.Now.AddDays(-5))
            {
                Telerik.Windows.Controls.RadWindow.Alert(new Telerik.Windows.Controls.DialogParameters() { Content = "You have entered a date that is older then 5 days old", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
            }
        }

        private void DateOfService_Alert(object sender, SelectionChangedEventArgs e)
        {
            // A service date more than a day ahead is warned about and clamped to exactly now plus
            // one day, time included; at 09:00 on the 10th, it becomes 09:00 on the 11th.
            if (App.myGlobals.currentInspection.DateOfService > DateTime.Now.AddDays(1))
            {
                Telerik.Windows.Controls.RadWindow.Alert(new Telerik.Windows.Controls.DialogParameters() { Content = "You have entered a date that is more than one day in the future", Owner = App.myGlobals.BRIROTORMainWindow, DialogStartupLocation = WindowStartupLocation.CenterOwner });
                App.myGlobals.currentInspection.DateOfService = DateTime.Now.AddDays(1);
            }
        }

        private void SearchBtn_Click(object sender, RoutedEventArgs e)
        {
            // An empty or whitespace search shows every shortcut sorted by remark. Otherwise the
            // match ignores case and finds the text anywhere in the remark, and the matches keep
            // the list order rather than being sorted.
            if (String.IsNullOrWhiteSpace(SearchTxtBox.Text))
            {
                this.SpecialGrid.ItemsSource = App.myGlobals.remarksShortcutList.OrderBy(x => x.Remark);
            }
            else
            {
                this.SpecialGrid.ItemsSource = App.myGlobals.remarksShortcutList.Where(x => x.Remark.ToLower().StartsWith(SearchTxtBox.Text.ToLower()) || x.Remark.ToLower().Contains(SearchTxtBox.Text.ToLower()));
            }
        }

        /// <summary>
        /// Clears the search box and restores the full sorted shortcut list.
        /// </summary>
        private void ClearBtn1_Click(object sender, RoutedEventArgs e)
        {
            SearchTxtBox.Text = "";
            this.SpecialGrid.ItemsSource = App.myGlobals.remarksShortcutList.OrderBy(x => x.Remark);
        }

        private void closeBtn_RadSpecialStatementPopup(object sender, RoutedEventArgs e)
        {
            this.specialStatementPopup.Close();
        }

        /// <summary>
        /// A checked plain-grade button turns or-better off. Otherwise the grades for the
        /// abbreviation shown in ACCLbl are scanned for a checked button named radioBtnGrade plus
        /// the grade value, such as radioBtnGrade2 for value 2, and the first one found wins. If
        /// none is checked, the earlier or-better values stay as they were.
        /// </summary>
        private void RadGradeorBetterPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            RadioButton radioBtnGrade = (RadioButton)this.gradePanel.FindName("radioBtnGrade");
            if (radioBtnGrade.IsChecked.Value)
            {
                isOrBetter = false;
                gradeTextDesignation = "";
            }
            else
            {
                //Find the grade Id for the selected number
                Label lbl = (Label)this.gradePanel.FindName("ACCLbl");
                ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == lbl.Content.ToString()).FirstOrDefault();
                if (acc != null)
                {
                    List<Grade> gradeList = App.myGlobals.gradeList.Where(x => x.ACCAbbreviationId == acc.ACCAbbreviationId).ToList();
                    foreach (Grade g in gradeList)
                    {
                        RadioButton rbtn = (RadioButton)this.gradePanel.FindName("radioBtnGrade" + g.GradeValue);
                        if (rbtn != null)
                        {
                            if (rbtn.IsChecked.Value)
                            {
                                isOrBetter = true;
                                gradeTextDesignation = rbtn.Content.ToString();
                                previousOrBetter = rbtn.Content.ToString();
                                break;
                            }
                        }

                    }


                }
            }
            // The grade is recalculated from the updated values before the panel is detached from
            // the window.
            CalculateGrade();
            gradeOrBetterPopup.Content = null;
        }

        /// <summary>
        /// Closing the window raises its Closed event, and RadGradeorBetterPopup_Closed applies the
        /// choice there.
        /// </summary>
        private void orBetterSaveClose(object sender, RoutedEventArgs e)
        {
            gradeOrBetterPopup.Close();
            e.Handled = true;
        }

        public void  Close_Click(object sender, RoutedEventArgs e)
        {
            weightCertPopup.Close();
        }

        /// <summary>
        /// A refresh request is cancelled, so the page keeps its current state. All other
        /// navigation modes go ahead.
        /// </summary>
        public void OnNavigating(object sender, NavigatingCancelEventArgs e)
        {
            if (e.NavigationMode == NavigationMode.Refresh)
            {
                e.Cancel = true;
            }
        }

        
        
    }
}
