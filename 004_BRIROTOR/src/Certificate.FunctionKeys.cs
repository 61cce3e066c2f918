/*
 * Turns function-key and Alt shortcuts on the certificate page into actions. Alt then S calls the
 * save handler. F5 and F6 look up inspections by pan ticket and open a correction or reinspection
 * certificate. F1, F3, F4 and F8 open the grain code, special statement, grade-or-better and
 * keyboard shortcut popups. F7 clears or reloads the factor boxes, and F12 opens the weight
 * certificate selection. Alt+S depends on the AltKeyPressed field, which carries state from one
 * KeyDown event to the next. The popup windows are kept in page fields so their Closed and other
 * handlers, defined elsewhere in the partial class, can reach them.
 */
using BRIROTOR.ContentPages;
using System;
using System.Collections.Generic;
#region Imports
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Telerik.Windows.Controls;
using POCO_Entities;
#endregion

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : Page
    {
        #region Events

        /// <summary>
        /// Runs once per KeyDown on the page. Each function-key branch acts only when Shift is not
        /// held, so Shift+F-key combinations pass through this handler without action. Most
        /// branches set e.Handled so the key stops routing after its action runs.
        /// </summary>
        private void CertPage_KeyDown(object sender, KeyEventArgs e)
        {
            // Only key-down transitions are processed; key-up and other states fall through
            // untouched.
            if (e.IsDown)
            {
                #region Shift Alt

                if (
                    (e.Key != Key.LeftShift || e.Key != Key.RightShift)
                    )
                {
                    // Alt+S is detected across two events. The first event, for the Alt key
                    // itself, sets AltKeyPressed. The next key event always clears the flag, and
                    // saves only if that key was S. For example, pressing Alt, then S, gives
                    // SystemKey LeftAlt (flag set) and then SystemKey S (flag cleared, save runs).
                    if (AltKeyPressed)
                    {
                        AltKeyPressed = false;
                        // While Alt is down, WPF reports the pressed key in SystemKey and sets Key
                        // to Key.System, so S has to be checked here rather than in e.Key.
                        if (e.SystemKey == Key.S)
                        {
                            Button_Save(sender, new RoutedEventArgs());
                        }
                    }
                    // This check runs after the clear above. An Alt event, including a held Alt
                    // that auto-repeats, therefore clears any earlier flag and sets it again.
                    if (e.SystemKey == Key.LeftAlt || e.SystemKey == Key.RightAlt)
                    {
                        AltKeyPressed = true;
                    }
                    #endregion

                    #region Pan Ticket Correction (F5)

                    // F5 corrects a certificate. It finds the inspections that share the pan
                    // ticket in PanTicketNum, narrows them to one, and, if that one is printed and
                    // the user agrees, navigates to a new Certificate page in "correct" mode.
                    if (e.Key == Key.F5 && ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift))
                    {
                        // Starts empty so the later Count checks work on a list even when the call
                        // below is skipped by its exception.
                        List<Inspection> inspectionByPanTicket = new List<Inspection>();
                        try
                        {
                            // The query is scoped by ticket text, the current inspection company,
                            // the lowercased certificate type of this page and the active session
                            // id.
                            inspectionByPanTicket = App.WCFClient.GetListOfInspectionsByPanTicket
                                (PanTicketNum.Text, App.myGlobals.currentCompanyConfig.InspectionCompanyId, certType.ToLower(), App.myGlobals.session.ActiveSessionId);
                        }
                        catch
                        {
                            // Any failure of the service call ends the F5 handling here with an
                            // alert. e.Handled is not set on this path.
                            RadWindow.Alert(new DialogParameters
                            {
                                Content = "Network connection was lost -- this Pan Ticket Number could not be corrected.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                            // Returning here skips the duplicate handling and leaves e.Handled
                            // unset.
                            return;
                        }
                        Inspection inspToShow = null;
                        // Filtering runs only when the service returned more than one match. A
                        // single match, or none, is used as returned.
                        if (inspectionByPanTicket.Count > 1)
                        {
                            foreach (Inspection insp in inspectionByPanTicket)
                            {
                                // Inspections without a loaded CertificateTypeServiceType get one
                                // from the cached global certificate type list, matched by id, so
                                // the filter below can read SelectedCertificate.
                                if (insp.CertificateTypeServiceType == null)
                                    insp.CertificateTypeServiceType =
                                       App.myGlobals.certificateTypeList.Where
                                                 (x => x.CertificateTypeServiceTypeId == insp.CertificateTypeServiceTypeId).FirstOrDefault();
                            }
                            var type = certType.ToLower();
                            // The filter keeps only inspections whose selected certificate equals
                            // this page's certType, ignoring case. For example, three matches
                            // where two are of this page's type leave two, and the picker opens.
                            // If only one matches, it is used directly.
                            inspectionByPanTicket = inspectionByPanTicket.Where(x => x.CertificateTypeServiceType.SelectedCertificate.ToLower() == type).ToList();
                        }

                        // Two or more candidates remain, so the user has to pick one from the
                        // duplicate grid.
                        if (inspectionByPanTicket.Count > 1)
                        {
                            DuplicateGrid.ItemsSource = inspectionByPanTicket;
                            try
                            {
                                // A new RadWindow is built on each F5 press. RadDuplicatePopup is
                                // reused as its content.
                                duplicatePopup = new RadWindow();
                                // The size handler and the double-click handler are attached to
                                // each new window, so they belong to this window only.
                                duplicatePopup.SizeChanged += GridHeightHackDPTN;
                                duplicatePopup.Height = 650;
                                duplicatePopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                                duplicatePopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                                duplicatePopup.Header = "Duplicate Pan Ticket Numbers";
                                duplicatePopup.MouseDoubleClick += RadDuplicatePopup_MouseDoubleClick;
                                duplicatePopup.Margin = new Thickness(0, 0, 0, 0);
                                RadDuplicatePopup.Visibility = Visibility.Visible;
                                duplicatePopup.Content = RadDuplicatePopup;
                                duplicatePopup.Owner = App.myGlobals.BRIROTORMainWindow;
                                duplicatePopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                                duplicatePopup.Closed += duplicatePopup_Closed;
                                // ShowDialog blocks until the popup closes. The lines after it
                                // therefore run only once the user has finished with the grid.
                                duplicatePopup.ShowDialog();
                            }
                            catch (Exception ex)
                            {
                                // Errors while building or showing the popup are logged. Control
                                // then continues with whatever selection is held.
                                App.myGlobals.logger.LogError("certificate.xaml.cs duplicatepopup error: "
                                    + ex.ToString());
                            }
                            // Which inspection goes on is decided by
                            // selectedInspectionFromDuplicates, read after the dialog returns; it
                            // is set outside this method. If it is null, nothing further happens
                            // for this key press.
                            inspToShow = selectedInspectionFromDuplicates;
                        }
                        else
                        {
                            // Zero or one candidate: FirstOrDefault yields the single inspection,
                            // or null when the list is empty, which skips all further steps.
                            inspToShow = inspectionByPanTicket.FirstOrDefault();
                        }
                        if (inspToShow != null)
                        {
                            // Only printed certificates can be corrected. BoolPrinted is nullable
                            // and is read with .Value here, so this step expects it to have a
                            // value.
                            if (inspToShow.BoolPrinted.Value)
                            {
                                MessageBoxResult msgResult = MessageBox.Show
                                    ("Do you want to correct this certificate?", "Correct Certificate?", MessageBoxButton.YesNo);
                                if (msgResult == MessageBoxResult.Yes)
                                {
                                    // The correction opens as a new Certificate page in the main
                                    // window's content frame, built from the chosen inspection in
                                    // "correct" mode.
                                    mainWindow.ContentFrame.Navigate(new Certificate(inspToShow, "correct", mainWindow));
                                }
                            }
                            else
                            {
                                RadWindow.Alert(new DialogParameters
                                {
                                    Content = "This ticket has not been printed yet.",
                                    Owner = App.myGlobals.BRIROTORMainWindow,
                                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                                });
                            }
                        }
                        // F5 is marked handled on every path that reaches here, including when no
                        // inspection was found. Execution then continues to the remaining key
                        // checks.
                        e.Handled = true;
                    }
                    #endregion

                    #region Pan Ticket Reinspect (F6)

                    // F6 follows the same lookup, filtering and picking steps as F5, but ends on a
                    // Certificate page in "reinspect" mode. Its alert text names reinspection.
                    if (e.Key == Key.F6 && ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift))
                    {
                        List<Inspection> inspectionByPanTicket = new List<Inspection>();
                        try
                        {
                            inspectionByPanTicket = App.WCFClient.GetListOfInspectionsByPanTicket
                                (PanTicketNum.Text, App.myGlobals.currentCompanyConfig.InspectionCompanyId, certType.ToLower(), App.myGlobals.session.ActiveSessionId);
                        }
                        catch
                        {
                            RadWindow.Alert(new DialogParameters
                            {
                                Content = "Network connection was lost -- this Pan Ticket Number could not be reinspected.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                            return;
                        }
                        Inspection inspToShow = null;
                        if (inspectionByPanTicket.Count > 1)
                        {
                            foreach (Inspection insp in inspectionByPanTicket)
                            {
                                if (insp.CertificateTypeServiceType == null)
                                    insp.CertificateTypeServiceType =
                                       App.myGlobals.certificateTypeList.Where
                                                 (x => x.CertificateTypeServiceTypeId == insp.CertificateTypeServiceTypeId).FirstOrDefault();
                            }
                            var type = certType.ToLower();
                            inspectionByPanTicket = inspectionByPanTicket.Where(x => x.CertificateTypeServiceType.SelectedCertificate.ToLower() == type).ToList();
                        }

                        // As with F5, a picker is shown only when two or more inspections of this
                        // page's type share the ticket.
                        if (inspectionByPanTicket.Count > 1)
                        {
                            DuplicateGrid.ItemsSource = inspectionByPanTicket;
                            duplicatePopup = new RadWindow();
                            // Before the modal popup is shown, the page's duplicatepopupOpen flag
                            // is set to true.
                            duplicatepopupOpen = true;
                            duplicatePopup.SizeChanged += GridHeightHackDPTN;
                            duplicatePopup.Height = 650;
                            duplicatePopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                            duplicatePopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                            duplicatePopup.Header = "Duplicate Pan Ticket Numbers";
                            duplicatePopup.MouseDoubleClick += RadDuplicatePopup_MouseDoubleClick;
                            duplicatePopup.Margin = new Thickness(0, 0, 0, 0);
                            RadDuplicatePopup.Visibility = Visibility.Visible;
                            duplicatePopup.Content = RadDuplicatePopup;
                            duplicatePopup.Owner = App.myGlobals.BRIROTORMainWindow;
                            duplicatePopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                            duplicatePopup.Closed += duplicatePopup_Closed;
                            // Unlike the F5 branch, building and showing this popup is not wrapped
                            // in a try block.
                            duplicatePopup.ShowDialog();
                            // As with F5, the choice comes from selectedInspectionFromDuplicates
                            // after the modal dialog returns.
                            inspToShow = selectedInspectionFromDuplicates;
                        }
                        else
                        {
                            inspToShow = inspectionByPanTicket.FirstOrDefault();
                        }
                        if (inspToShow != null)
                        {
                            // A reinspection is offered only for a printed certificate. An
                            // unprinted one gets the same alert as for F5.
                            if (inspToShow.BoolPrinted.Value)
                            {
                                MessageBoxResult msgResult = MessageBox.Show
                                    ("Do you want to reinspect this certificate?", "Reinspect Certificate?", MessageBoxButton.YesNo);
                                if (msgResult == MessageBoxResult.Yes)
                                {
                                    // Navigates the main window's content frame to a new
                                    // Certificate page for the chosen inspection in "reinspect"
                                    // mode.
                                    mainWindow.ContentFrame.Navigate(new Certificate(inspToShow, "reinspect", mainWindow));
                                }
                            }
                            else
                            {
                                RadWindow.Alert(new DialogParameters
                                {
                                    Content = "This ticket has not been printed yet.",
                                    Owner = App.myGlobals.BRIROTORMainWindow,
                                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                                });
                            }
                        }
                        // F6 is marked handled whether or not a certificate was opened.
                        e.Handled = true;
                    }
                    #endregion

                    #region CropCode List (F1)

                    // F1 opens the grain code list as a non-modal window owned by the main window,
                    // then stops handling this key.
                    if (e.Key == Key.F1 && ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift))
                    {
                        BRIROTOR.ContentPages.popupGrainCodes popup = new BRIROTOR.ContentPages.popupGrainCodes();
                        popup.Owner = App.myGlobals.BRIROTORMainWindow;
                        popup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                        popup.Show();
                        e.Handled = true;
                        return ;
                    }

                    #endregion

                    #region Special Statement Popup (F3)

                    if (e.Key == Key.F3 && ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift))
                    {
                        // The special statement grid is filled only the first time, from the
                        // global remarks shortcut list sorted by Remark. Later presses reuse the
                        // same items.
                        if (SpecialGrid.ItemsSource == null)
                        {
                            SpecialGrid.ItemsSource = App.myGlobals.remarksShortcutList.OrderBy(x => x.Remark);
                        }
                        // The control that has focus before the popup opens is saved in oldFocus.
                        oldFocus = (Control)Keyboard.FocusedElement;
                        specialStatementPopup = new RadWindow();
                        specialStatementPopup.SizeChanged += GridHeightHackSpecial;
                        specialStatementPopup.Width = 800;
                        specialStatementPopup.Height = 650;
                        specialStatementPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                        specialStatementPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                        specialStatementPopup.Header = "Special Statements";
                        specialStatementPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                        specialStatementPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                        RadSpecialStatementPopup.Visibility = Visibility.Visible;
                        specialStatementPopup.Closed += specialStatementPopup_Closed;
                        // The special statement panel goes inside a new ScrollViewer, which
                        // becomes the window content, so the panel can scroll within the 800 by
                        // 650 window.
                        scroll = new ScrollViewer();
                        scroll.Content = RadSpecialStatementPopup;
                        specialStatementPopup.Content = scroll;
                        // Show is non-modal, so focus can move to the search box right after the
                        // window appears.
                        specialStatementPopup.Show();
                        SearchTxtBox.Focus();
                        e.Handled = true;
                        return ;
                    }

                    #endregion

                    #region Grade or Better Popup (F4) - class only hopper

                    // F4 opens the grade-or-better selector. Which path runs depends on whether
                    // the current inspection already holds a grade containing "or better".
                    if (e.Key == Key.F4 && ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift))
                    {
                        if (App.myGlobals.currentInspection.GrainGrade != null)
                        {
                            // A stored "or better" grade builds the window for the current
                            // inspection's ACC abbreviation. It then tries to preselect the
                            // matching radio button.
                            if (App.myGlobals.currentInspection.GrainGrade.Contains("or better"))
                            {
                                CreateOrBetterWindow(App.myGlobals.currentInspection.ACCAbbreviation.Abbreviation);
                                RadioButton desiredRadioButton = null;

                                // The stored grade text is matched exactly against the No. 2 to
                                // No. 6 labels. Any other text, such as a different spelling or
                                // grade number, leaves desiredRadioButton null.
                                switch (App.myGlobals.currentInspection.GrainGrade)
                                {
                                    case "No. 2 or better":
                                        desiredRadioButton = (gradePanel.FindName("radioBtnGrade2") as RadioButton);
                                        break;
                                    case "No. 3 or better":
                                        desiredRadioButton = (gradePanel.FindName("radioBtnGrade3") as RadioButton);
                                        break;
                                    case "No. 4 or better":
                                        desiredRadioButton = (gradePanel.FindName("radioBtnGrade4") as RadioButton);
                                        break;
                                    case "No. 5 or better":
                                        desiredRadioButton = (gradePanel.FindName("radioBtnGrade5") as RadioButton);
                                        break;
                                    case "No. 6 or better":
                                        desiredRadioButton = (gradePanel.FindName("radioBtnGrade6") as RadioButton);
                                        break;

                                }
                                // The popup opens only when a radio button was matched. Unmatched
                                // "or better" grades open nothing, after CreateOrBetterWindow has
                                // already run.
                                if (desiredRadioButton != null)
                                {
                                    desiredRadioButton.IsChecked = true;
                                    isOrBetter = true;
                                    // Checking the button sets isOrBetter and stores the button's
                                    // content as gradeTextDesignation before the window is shown.
                                    gradeTextDesignation = desiredRadioButton.Content.ToString();
                                    gradeOrBetterPopup = new RadWindow();
                                    gradeOrBetterPopup.Height = 318;
                                    gradeOrBetterPopup.Width = 250;
                                    gradeOrBetterPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                                    gradeOrBetterPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                                    gradeOrBetterPopup.Header = "Grade or Better";
                                    gradeOrBetterPopup.Closed += RadGradeorBetterPopup_Closed;
                                    RadGradeorBetterPopup.Visibility = Visibility.Visible;
                                    gradeOrBetterPopup.Content = RadGradeorBetterPopup;
                                    gradeOrBetterPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                                    gradeOrBetterPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                                    gradeOrBetterPopup.Show();
                                }

                            }
                            else //program does not save the or better return from DataBase, must pull from ACC list 
                            {
                                // With no stored "or better" grade, the ACC abbreviation comes
                                // from the grain code box, uppercased. For example, "hrw" is
                                // looked up as "HRW".
                                var code = grainCode.Text.ToUpper();
                                // The abbreviation must match an entry in the global ACC list
                                // exactly, after uppercasing. With no match, no window is created.
                                var acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == code).FirstOrDefault();
                                if (acc != null)
                                {
                                    // This path opens the selector without preselecting any grade.
                                    CreateOrBetterWindow(code);
                                    gradeOrBetterPopup = new RadWindow();
                                    gradeOrBetterPopup.Height = 318;
                                    gradeOrBetterPopup.Width = 250;
                                    gradeOrBetterPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                                    gradeOrBetterPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                                    gradeOrBetterPopup.Header = "Grade or Better";
                                    gradeOrBetterPopup.Closed += RadGradeorBetterPopup_Closed;
                                    RadGradeorBetterPopup.Visibility = Visibility.Visible;
                                    gradeOrBetterPopup.Content = RadGradeorBetterPopup;
                                    gradeOrBetterPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                                    gradeOrBetterPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                                    gradeOrBetterPopup.Show();
                                }
                                // This path marks F4 handled whether or not a window was shown.
                                e.Handled = true;
                                return ;
                            }
                        }
                        else //program does not save the or better return from DataBase, must pull from ACC list 
                        {
                            // A null GrainGrade takes the same route as a grade without "or
                            // better": it looks up the uppercased grain code in the ACC list and
                            // opens the selector with nothing preselected.
                            var code = grainCode.Text.ToUpper();
                            var acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == code).FirstOrDefault();
                            if (acc != null)
                            {
                                CreateOrBetterWindow(code);
                                gradeOrBetterPopup = new RadWindow();
                                gradeOrBetterPopup.Height = 318;
                                gradeOrBetterPopup.Width = 250;
                                gradeOrBetterPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                                gradeOrBetterPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                                gradeOrBetterPopup.Header = "Grade or Better";
                                gradeOrBetterPopup.Closed += RadGradeorBetterPopup_Closed;
                                RadGradeorBetterPopup.Visibility = Visibility.Visible;
                                gradeOrBetterPopup.Content = RadGradeorBetterPopup;
                                gradeOrBetterPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                                gradeOrBetterPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                                gradeOrBetterPopup.Show();
                            }
                            e.Handled = true;
                            return ;
                        }
                    }

                    #endregion

                    #region Aflatoxin Correct (F7)

                    // F7 toggles the factor entry area. If factors are loaded, shown by the first
                    // factor label having text, it clears all 18 boxes and flips the F7 indicator.
                    // If factors are empty, it reloads them from the grain code.
                    if (e.Key == Key.F7 && ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift))
                    {
                        TextBlock factorLabel1 = (FactorsPanel.FindName("Label1") as TextBlock);
                        // Label1 acts as the marker for loaded factors. Blank or whitespace text
                        // counts as not loaded.
                        if (!string.IsNullOrWhiteSpace(factorLabel1.Text))
                        {
                            // f7Pressed and the visibility of the F7Active and F7Deactive
                            // indicators are flipped together, so the indicator always shows the
                            // new state.
                            if (f7Pressed == true)
                            {
                                f7Pressed = false;
                                this.F7Active.Visibility = Visibility.Collapsed;
                                this.F7Deactive.Visibility = Visibility.Visible;
                            }
                            else
                            {
                                f7Pressed = true;
                                this.F7Active.Visibility = Visibility.Visible;
                                this.F7Deactive.Visibility = Visibility.Collapsed;
                            }

                            factor_textbox_Dictionary.Clear();
                            // Factor controls are found by name, TextBox1 to TextBox18, Label1 to
                            // Label18 and UnitLbl1 to UnitLbl18, so the panel must define all 18
                            // of each.
                            for (int i = 1; i <= 18; i++)
                            {
                                TextBox factorTextBox = (FactorsPanel.FindName("TextBox" + i) as TextBox);
                                factorTextBox.Text = "";
                                factorTextBox.IsEnabled = true;
                                factorTextBox.KeyDown += Page_KeyDown;
                                factorTextBox.BorderThickness = new Thickness(1);
                                // The border is reset to a 1-pixel line in a fixed color, parsed
                                // from its hex string by BrushConverter.
                                factorTextBox.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FFBCCDE5");
                                TextBlock factorLabel = (FactorsPanel.FindName("Label" + i) as TextBlock);
                                factorLabel.Text = "";
                                /// Units
                                TextBlock factorunits = (FactorsPanel.FindName("UnitLbl" + i) as TextBlock);
                                factorunits.Text = "";
                                factorunits.Foreground = Brushes.Black;
                                factorunits.FontSize = 12;
                                // The saved aflatoxin remarks and the test method text are cut out
                                // of Remarks by plain text replacement. This sits inside the loop,
                                // so it runs on each of the 18 passes; after the first pass those
                                // strings are already gone.
                                if (!string.IsNullOrWhiteSpace(lastAflatoxinRemark))
                                {
                                    Remarks.Text = Remarks.Text.Replace(lastAflatoxinRemark, "");
                                }
                                if (!string.IsNullOrWhiteSpace(lastAflatoxinRemarkppm))
                                {
                                    Remarks.Text = Remarks.Text.Replace(lastAflatoxinRemarkppm, "");
                                }
                                if (!string.IsNullOrWhiteSpace(lastAflatoxinRemarkmgkg))
                                {
                                    Remarks.Text = Remarks.Text.Replace(lastAflatoxinRemarkmgkg, "");
                                }
                                if (!string.IsNullOrWhiteSpace(testMethodType))
                                {
                                    Remarks.Text = Remarks.Text.Replace(testMethodType, "");
                                }
                            }
                        }
                        else if (!string.IsNullOrWhiteSpace(grainCode.Text))
                        {
                            {
                                // On the reload path f7Pressed is set to false. The F7 indicator
                                // visibility is not changed here.
                                f7Pressed = false;
                                // The grain code is uppercased and matched against the ACC list.
                                // Without a match, only f7Pressed changes.
                                var acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == grainCode.Text.ToUpper()).FirstOrDefault();
                                if (acc != null)
                                {
                                    // A commodity-level ACC entry selects its commodity and hides
                                    // the class and subclass pickers. The class picker is shown
                                    // again only if that commodity has classes. Factors are then
                                    // loaded at commodity level.
                                    if (acc.Commodity != null)
                                    {
                                        CommodityComboBox.SelectedValue = acc.CommodityId;
                                        ClassComboBox.Visibility = Visibility.Hidden;
                                        ClassLbl.Visibility = Visibility.Hidden;
                                        SubclassComboBox.Visibility = Visibility.Hidden;
                                        SubclassLbl.Visibility = Visibility.Hidden;
                                        var classes = App.myGlobals.classList.Where(x => x.CommodityId == acc.CommodityId).OrderBy(x => x.Name);
                                        if (classes.Count() != 0)
                                        {
                                            ClassLbl.Visibility = Visibility.Visible;
                                            ClassComboBox.Visibility = Visibility.Visible;
                                            ClassComboBox.ItemsSource = classes;
                                        }
                                        PutFactorsInBoxes("Commodity", acc.CommodityId.Value);
                                    }
                                    // A class-level entry selects the class's commodity, fills the
                                    // class list for it and selects the class. It shows the
                                    // subclass picker only if the class has subclasses, then loads
                                    // class-level factors.
                                    if (acc.Class != null)
                                    {
                                        CommodityComboBox.SelectedValue = acc.Class.CommodityId;
                                        var commodityId = Convert.ToInt64(CommodityComboBox.SelectedValue);
                                        var classes = App.myGlobals.classList.Where(x => x.CommodityId == commodityId).OrderBy(x => x.Name);
                                        ClassComboBox.ItemsSource = classes;
                                        ClassComboBox.SelectedValue = acc.ClassId;
                                        SubclassComboBox.Visibility = Visibility.Hidden;
                                        SubclassLbl.Visibility = Visibility.Hidden;
                                        var subClasses = App.myGlobals.subclassList.Where(x => x.ClassId == acc.ClassId).OrderBy(x => x.Name);
                                        if (subClasses.Count() != 0)
                                        {
                                            SubclassLbl.Visibility = Visibility.Visible;
                                            SubclassComboBox.Visibility = Visibility.Visible;
                                            SubclassComboBox.ItemsSource = subClasses;
                                        }
                                        ClassComboBox.Visibility = Visibility.Visible;
                                        ClassLbl.Visibility = Visibility.Visible;
                                        PutFactorsInBoxes("Class", acc.ClassId.Value);
                                    }
                                    // A subclass-level entry selects the commodity, class and
                                    // subclass along the chain and shows all pickers. The three
                                    // checks are independent, so an entry with more than one level
                                    // set runs each block in turn, and the last one that runs
                                    // decides the combo selections.
                                    if (acc.Subclass != null)
                                    {
                                        CommodityComboBox.SelectedValue = acc.Subclass.Class.CommodityId;
                                        ClassComboBox.ItemsSource = App.myGlobals.classList.Where(x => x.CommodityId == acc.Subclass.Class.CommodityId).OrderBy(x => x.Name);
                                        ClassComboBox.SelectedValue = acc.Subclass.ClassId;
                                        SubclassComboBox.ItemsSource = App.myGlobals.subclassList.Where(x => x.ClassId == acc.Subclass.ClassId).OrderBy(x => x.Name);
                                        SubclassComboBox.SelectedValue = acc.SubclassId;
                                        SubclassComboBox.Visibility = Visibility.Visible;
                                        SubclassLbl.Visibility = Visibility.Visible;
                                        ClassComboBox.Visibility = Visibility.Visible;
                                        ClassLbl.Visibility = Visibility.Visible;
                                        PutFactorsInBoxes("Subclass", acc.SubclassId.Value);
                                    }
                                }
                            }
                        }
                        // F7 is always marked handled and ends the handler, whichever path ran.
                        e.Handled = true;
                        return ;
                    }

                    #endregion

                    #region Keyboard Shortcuts (F8)

                    // F8 loads a KeyboardShortcuts page, constructed with false, into the shortcut
                    // frame and opens it in a new non-modal window.
                    if (e.Key == Key.F8 && ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift))
                    {
                        ShortcutContentFrame.Navigate(new KeyboardShortcuts(false));
                        shortcutsPopup = new RadWindow();
                        shortcutsPopup.Height = 535;
                        shortcutsPopup.Width = 800;
                        shortcutsPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                        shortcutsPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                        shortcutsPopup.Header = "Keyboard Shortcuts";
                        RadShortcutsPopup.Visibility = Visibility.Visible;
                        shortcutsPopup.Content = RadShortcutsPopup;
                        shortcutsPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                        shortcutsPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                        shortcutsPopup.Closed += shortcutsPopup_Closed;
                        shortcutsPopup.Show();
                        e.Handled = true;
                        return ;
                    }
                    #endregion

                    #region New Weight Certificate (F12)

                    // F12 opens the weight certificate selection, unless the page is in correction
                    // mode.
                    if (e.Key == Key.F12 && ((Keyboard.Modifiers & ModifierKeys.Shift) != ModifierKeys.Shift))
                    {
                        // The mode check ignores case, so any casing of "correct" blocks weight
                        // entry and shows the explanation alert.
                        if (mode.ToLower() == "correct")
                        {

                            RadWindow.Alert(new DialogParameters
                            {
                                Content =
                                            "You cannot enter a weight certificate while entering a correction.\r\n" +
                                            "If you wish to correct the associated weight certificate,\r\n" +
                                            "please do so through the weight entry screen.",
                                Owner = App.myGlobals.BRIROTORMainWindow,
                                DialogStartupLocation = WindowStartupLocation.CenterOwner
                            });
                            e.Handled = true;
                            return ;
                        }
                        // The focused control is saved in oldFocus before the weight dialogs take
                        // focus.
                        oldFocus = (Control)Keyboard.FocusedElement;
                        // The weight certificate window is created once and kept in the field. Its
                        // Activated and Closed handlers are attached only at creation, so repeat
                        // presses do not add them again.
                        if (weightCertPopup == null)
                        {
                            weightCertPopup = new RadWindow();
                            weightCertPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                            weightCertPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                            weightCertPopup.Header = "Weight Certificate";
                            weightCertPopup.Activated += RadWeightCertPopup_Activated;
                            weightCertPopup.Closed += RadWeightCertPopup_Closed;
                        }
                        // A new selection dialog is built only when the weight certificate window
                        // is not open. Otherwise the key is just marked handled.
                        if (!weightCertPopup.IsOpen)
                        {
                            // RadWeightSelectionPopup is detached from commodityCertGrid first. A
                            // WPF element can have only one logical parent, and it is about to
                            // become the content of the new window.
                            commodityCertGrid.Children.Remove(RadWeightSelectionPopup);
                            weightCertSelectPopup = new RadWindow();
                            weightCertSelectPopup.VerticalAlignment = System.Windows.VerticalAlignment.Center;
                            weightCertSelectPopup.HorizontalAlignment = System.Windows.HorizontalAlignment.Center;
                            weightCertSelectPopup.Header = "Weight Cert Selection";
                            RadWeightSelectionPopup.Visibility = Visibility.Visible;
                            weightCertSelectPopup.Visibility = Visibility.Visible;
                            weightCertSelectPopup.Content = RadWeightSelectionPopup;
                            weightCertSelectPopup.KeyDown += RadWeightSelectionPopup_KeyDown;
                            weightCertSelectPopup.Closed += weightSelect_Closed;
                            weightCertSelectPopup.Owner = App.myGlobals.BRIROTORMainWindow;
                            weightCertSelectPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                            WeightComboBox.Focus();
                            // The selection dialog is modal, so the page waits until it closes.
                            // Focus is requested on WeightComboBox before it is shown.
                            weightCertSelectPopup.ShowDialog();
                            e.Handled = true;
                            return ;
                        }
                        else
                        {
                            // When the weight certificate window is already open, F12 is marked
                            // handled and nothing else happens.
                            e.Handled = true;
                        }
                    }
                }
                #endregion
            }
        }
        #endregion
    }
}
