/*
 * Handles the certificate page's buttons: close, clear, delete, invoice entry and edit. Close,
 * clear and delete open Telerik confirm dialogs, and the dialogs' Closed callbacks do the work
 * only when the user picks Yes. The handlers share App.myGlobals.currentInspection, the main
 * window's DataEntryPanel and ContentFrame, and page fields such as mode, stonesValues and
 * factor_textbox_Dictionary. Deleting strips related references from currentInspection, sends it
 * to the WCF service, and drops it from the global inspection list. BatchDelete repeats the delete
 * without a dialog or navigation.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using POCO_Entities;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.Data.PropertyGrid;
using System.Threading.Tasks; // For Task

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for Certificate.xaml
    /// </summary>
    public partial class Certificate : Page
    {
        #region ButtonFunctions
        /// <summary>
        /// Goes straight to Home only when every listed field is unset. Text boxes are tested
        /// against "" and the list controls' Text against null, as written. A grainCode of "N/A"
        /// counts as empty. If any one field holds a value, the Yes/No dialog is shown and
        /// OnConfirmClosed decides.
        /// </summary>
        public void Button_Close(object sender, RoutedEventArgs e)
        {
            if (PanTicketNum.Text == "" && companyList.Text == null && DateOfSample.SelectedValue == null && PermitNumber.Text == "" && Identification.Text == "" && consigneeList.Text == null && carrierList.Text == null && SampleMethodComboBox.Text == null && movementList.Text == null
                && (grainCode.Text == "" || grainCode.Text == "N/A") == true && Remarks.Text == "" && inspectorList.Text == null && servicePointList.Text == null && countryList.Text == null && UnofficialGradeComboBox.SelectedValue == null)
            {
                // Re-enables the main window's data entry panel before leaving, so the panel is
                // usable again once Home loads.
                App.myGlobals.BRIROTORMainWindow.DataEntryPanel.IsEnabled = true;
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
            }
            else
            {
                RadWindow.Confirm(new DialogParameters()
                {
                    Header = "Confirm Close",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    Closed = OnConfirmClosed,
                    Content = "Are you sure you want to close the screen and not save your information?",
                    IconContent = "",
                    OkButtonContent = "Yes",
                    CancelButtonContent = "No"
                });
            }
        }

        /// <summary>
        /// Navigates away only on an explicit Yes. If the dialog is dismissed without a button,
        /// DialogResult is null; No gives false. In both cases the page and its data stay as they
        /// are.
        /// </summary>
        private void OnConfirmClosed(object sender, WindowClosedEventArgs e)
        {
            if (e.DialogResult != null)
            {
                if (e.DialogResult.Value == true)
                {
                    App.myGlobals.BRIROTORMainWindow.DataEntryPanel.IsEnabled = true;
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
                }
            }
        }
        #endregion

        /// <summary>
        /// Runs after the clear dialog closes and acts only on Yes. It blanks every input, factor
        /// row, checkbox and stones total. It also resets Remarks on currentInspection itself. In
        /// correct or reinspect mode it also turns the inspection back into an Original one and
        /// switches mode to "edit".
        /// </summary>
        private void OnConfirmClear(object sender, WindowClosedEventArgs e)
        {
            if (e.DialogResult != null)
            {
                if (e.DialogResult.Value == true)
                {

                    inspectorList.Text = "";
                    factor_textbox_Dictionary.Clear();
                    GrainGrade.Text = "";
                    this.Remarks.Text = "";
                    AutoRemarks.Text = "";
                    // Clears the remark stored on the shared inspection object, not only the text
                    // box.
                    App.myGlobals.currentInspection.Remarks = "";
                    Results.Text = "";

                    grainCode.Text = "";
                    PanTicketNum.Text = "";
                    PermitNumber.Text = "";
                    servicePointList.Text = "";
                    consigneeList.Text = "";
                    Quantity.Text = "1";
                    Identification.Text = "";
                    previousSampleMethod = "";
                   
                    // Hidden, rather than collapsed, keeps the class and subclass controls' layout
                    // space while they are invisible.
                    SubclassLbl.Visibility = Visibility.Hidden;
                    SubclassComboBox.Visibility = Visibility.Hidden;
                    ClassLbl.Visibility = Visibility.Hidden;
                    ClassComboBox.Visibility = Visibility.Hidden;

                    CommodityComboBox.Text = "";
                    
                    // Walks the 18 factor rows by their generated names, TextBox1 to TextBox18,
                    // Label1 to Label18 and UnitLbl1 to UnitLbl18. If a name is missing, FindName
                    // returns null and the property access throws. Each box is briefly enabled to
                    // reset it, then disabled again, so all 18 end blank and disabled.
                    // Page_KeyDown is attached to each box on every pass.
                    for (int i = 1; i < 19; i++)
                    {
                        TextBox tb = (TextBox)FactorsPanel.FindName("TextBox" + i);
                        tb.Text = "";
                        tb.IsEnabled = true;
                        tb.KeyDown += Page_KeyDown;
                        tb.BorderThickness = new Thickness(1);
                        // Restores a 1-pixel border in the colour given by the ARGB hex string,
                        // replacing whatever border the box had before.
                        tb.BorderBrush = (Brush)(new BrushConverter().ConvertFrom("#FFBCCDE5"));
                 
                        TextBlock lbl = (TextBlock)FactorsPanel.FindName("Label" + i);
                        lbl.Text = "";

                        TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + i);
                        unit.Text = "";

                        tb.IsEnabled = false;
                    }
                    inspectorList.Text = "";
                    movementList.Text = "";
                    // The company and location lists are set to null rather than "", and
                    // locationList also loses its SelectedItem.
                    companyList.Text = null;
                    locationList.Text = null;
                    locationList.SelectedItem = null;
                    SampleMethodComboBox.Text = "";
                    carrierList.Text = "";
                    countryList.Text = "";
                    configLocationId = "";

                    // Replaces stonesValues with a new empty dictionary instead of clearing the
                    // existing one. Any other holder of the old dictionary keeps its entries.
                    stonesValues = new Dictionary<String, decimal>();
                    StonesCtTxt.Text = "";
                    StonesPctTxt.Text = "";

                    // Clears the selections after the Text reset, so the lists end with no
                    // selected value as well as no text.
                    inspectorList.SelectedValue = null;
                    movementList.SelectedValue = null;
                    companyList.SelectedValue = null;
                    locationList.SelectedValue = null;
                    SampleMethodComboBox.SelectedValue = null;
                    carrierList.SelectedValue = null;
                    countryList.SelectedValue = null;

                    DateOfSample.SelectedValue = null;
                    // The sample date is left empty, but the service date is reset to the current
                    // time.
                    DateOfService.SelectedValue = System.DateTime.Now;
                    BoolTop.IsChecked = false;
                    // Setting IsChecked in code does not raise Click. The Top and Stowage Exam
                    // click handlers are therefore called directly, so their dependent UI follows
                    // the unchecked state.
                    BoolTop_Click(sender, new RoutedEventArgs());
                    BoolUserFee.IsChecked = true;
                    BoolBottomSampled.IsChecked = false;
                    BoolStowageExam.IsChecked = false;
                    BoolStowageExam_Click(sender, new RoutedEventArgs());
                    BoolDelivery.IsChecked = false;
                    Quantity.Text = "1";
                    BoolComposite.IsChecked = false;
                    FreeInspectionCheckbox.IsChecked = false;

                    SpecifiedTextBox.Text = "";
                    exemptionChckBox.IsChecked = false;
                    asIsCheckBox.IsChecked = false;
                    specifiedCheckBox.IsChecked = false;
                    asIsCheckBoxGroup.Visibility = Visibility.Collapsed;
                    SampleDepth.Text = ""; 

                    // The mode test ignores case, so "Correct" and "REINSPECT" also match.
                    if (mode.ToLower() == "correct" || mode.ToLower() == "reinspect")
                    {
                        reinspectionMessage = "";
                        correctionMessage = "";

                        TitleBanner.Text = "Data Entry - " + certType + " Certificate";

                        // Quantity falls back to 1 only when the inspection has none. An existing
                        // value is kept.
                        if (App.myGlobals.currentInspection.Quantity == null)
                        {
                            App.myGlobals.currentInspection.Quantity = 1;
                        }

                        App.myGlobals.currentInspection.PurposeCode = "Original";
                        // FirstOrDefault leaves InspectionType null if inspectionTypeList has no
                        // entry whose Type is "Original".
                        App.myGlobals.currentInspection.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.Type == "Original").FirstOrDefault();
                        if(App.myGlobals.currentInspection.DateOfService == null)
                        {
                            App.myGlobals.currentInspection.DateOfService = System.DateTime.Now;
                        }
                        // The user fee box is ticked here only while it is visible.
                        if (BoolUserFee.Visibility == Visibility.Visible)
                        {
                            BoolUserFee.IsChecked = true;
                        }

                        // Reloads the grain lists and subscribes the commodity, class and subclass
                        // selection handlers. Setting mode to "edit" afterwards means a second
                        // clear skips this block.
                        PopulateGrainComboBoxes();
                        this.CommodityComboBox.SelectionChanged += CommodityComboBox_SelectionChanged;
                        this.ClassComboBox.SelectionChanged += ClassComboBox_SelectionChanged;
                        this.SubclassComboBox.SelectionChanged += SubclassComboBox_SelectionChanged;


                        mode = "edit";
                    }

                    // The correction and reinspection fields are reset, and their panel collapsed,
                    // in every mode, not only correct or reinspect.
                    SurrenderedCheckBox.IsChecked = false;
                    PreviousNumberTxt.Text = "";
                    PreviousDatePicker.SelectedDate = null;
                    CorrectionDueToTxt.Text = "";
                    CorrectionChargeCheckBox.IsChecked = false;
                    BasisRadioBtn.IsChecked = true;
                    AllOtherResultsCheckBox.IsChecked = false;
                    CorrectionReinspectionPanel.Visibility = Visibility.Collapsed;
                }
            }
        }
        /// <summary>
        /// Only asks for confirmation; OnConfirmClear does the clearing.
        /// </summary>
        private void Button_Clear(object sender, RoutedEventArgs e)
        {
            RadWindow.Confirm(new DialogParameters()
            {
                Header = "Confirm",
                Owner = App.myGlobals.BRIROTORMainWindow,
                DialogStartupLocation = WindowStartupLocation.CenterOwner,
                Closed = OnConfirmClear,
                Content = "Are you sure you want to clear the screen?",
                IconContent = "",
                OkButtonContent = "Yes",
                CancelButtonContent = "No"
            });
        }

        /// <summary>
        /// Only asks for confirmation; OnConfirmDelete does the deletion.
        /// </summary>
        private void Button_Delete(object sender, RoutedEventArgs e)
        {
            RadWindow.Confirm(new DialogParameters()
            {
                Header = "Confirm Delete",
                Owner = App.myGlobals.BRIROTORMainWindow,
                DialogStartupLocation = WindowStartupLocation.CenterOwner,
                Closed = OnConfirmDelete,
                Content = "Are you sure you want to permanently delete this inspection?",
                IconContent = "",
                OkButtonContent = "Yes",
                CancelButtonContent = "No"
            });
        }

        #region BatchDelete
        /// <summary>
        /// The wait cursor is set before the result is checked and reset at the end, so it also
        /// covers No and dismissal. The related references on currentInspection are nulled before
        /// the service call, so the object passed to deleteInspection carries none of them. They
        /// stay null even if the call then fails.
        /// </summary>
        private void OnConfirmDelete(object sender, WindowClosedEventArgs e)
        {
            Mouse.OverrideCursor = Cursors.Wait;
            if (e.DialogResult != null)
            {
                if (e.DialogResult.Value == true)
                {
                    App.myGlobals.currentInspection.ACCAbbreviation = null;
                    App.myGlobals.currentInspection.CustomerConfig = null;
                    App.myGlobals.currentInspection.Inspector = null;
                    App.myGlobals.currentInspection.Consignee = null;
                    App.myGlobals.currentInspection.ServicePoint = null;
                    App.myGlobals.currentInspection.InspectionFactorDatas = null;
                    App.myGlobals.currentInspection.InspectionRemarksSpecialGrades = null;
                    App.myGlobals.currentInspection.CertificateTypeServiceType = null;
                    App.myGlobals.currentInspection.InspectionType = null;
                    App.myGlobals.currentInspection.CustomerConfigLocation = null;
                    App.myGlobals.currentInspection.Invoices = null;
                    App.myGlobals.currentInspection.CompanyCarrierSampleMethod = null;
                    App.myGlobals.currentInspection.InspectionCompanyConfig = null;

                    try
                    {

                        // The inspection leaves inspectionList only if deleteInspection returns
                        // without throwing. Any exception, of whatever kind, produces the
                        // network-lost alert and keeps the list entry.
                        App.WCFClient.deleteInspection(App.myGlobals.currentInspection, App.myGlobals.session.ActiveSessionId);
                        App.myGlobals.inspectionList.Remove(App.myGlobals.currentInspection); 

                    }
                    catch
                    {
                        RadWindow.Alert(new DialogParameters()
                        {
                            Content = "Network connection was lost -- Inspection not deleted.",
                            Owner = App.myGlobals.BRIROTORMainWindow,
                            DialogStartupLocation =   WindowStartupLocation.CenterOwner,
                        });

                    }

                    // Runs on success and failure alike, then returns to Home.
                    App.myGlobals.BRIROTORMainWindow.ProoforPrint_GotFocus(this, new RoutedEventArgs());


                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);

                }
            }
            Mouse.OverrideCursor = null;
        }

        /// <summary>
        /// Performs the same reference clearing, service call and list removal as OnConfirmDelete,
        /// but with no dialog, no wait cursor and no navigation. It acts on whatever
        /// currentInspection holds when called, so the caller must set that first.
        /// </summary>
        public void BatchDelete()
        {
            {
                App.myGlobals.currentInspection.ACCAbbreviation = null;
                App.myGlobals.currentInspection.CustomerConfig = null;
                App.myGlobals.currentInspection.Inspector = null;
                App.myGlobals.currentInspection.Consignee = null;
                App.myGlobals.currentInspection.ServicePoint = null;
                App.myGlobals.currentInspection.InspectionFactorDatas = null;
                App.myGlobals.currentInspection.InspectionRemarksSpecialGrades = null;
                App.myGlobals.currentInspection.CertificateTypeServiceType = null;
                App.myGlobals.currentInspection.InspectionType = null;
                App.myGlobals.currentInspection.CustomerConfigLocation = null;
                App.myGlobals.currentInspection.Invoices = null;
                App.myGlobals.currentInspection.CompanyCarrierSampleMethod = null;
                App.myGlobals.currentInspection.InspectionCompanyConfig = null;

                try
                {

                    // On success the inspection is removed from the global list; on any exception
                    // the alert is shown instead and the entry stays.
                    App.WCFClient.deleteInspection(App.myGlobals.currentInspection, App.myGlobals.session.ActiveSessionId);
                    App.myGlobals.inspectionList.Remove(App.myGlobals.currentInspection);

                }
                catch
                {
                    RadWindow.Alert(new DialogParameters()
                    {
                        Content = "Network connection was lost -- Inspection not deleted.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    });

                }

                App.myGlobals.BRIROTORMainWindow.ProoforPrint_GotFocus(this, new RoutedEventArgs());
            }
        }
        #endregion

        /// <summary>
        /// Builds a new RadWindow on every click and hosts RadInvoicePopup in it. The frame is
        /// loaded with the Invoicing page for the selected company and service point; an empty
        /// selection passes null. ShowDialog makes the window modal.
        /// </summary>
        private void Button_Enter(object sender, RoutedEventArgs e)
        {

            invoicePopup = new RadWindow();
            invoicePopup.Height = 500;
            invoicePopup.Width = 500;
            invoicePopup.Header = "Enter Invoice";
            ContentFrame.Navigate(new ContentPages.Invoicing((CustomerConfig)companyList.SelectedItem, (ServicePoint)servicePointList.SelectedItem));
            invoicePopup.Owner = App.myGlobals.BRIROTORMainWindow;
            invoicePopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            RadInvoicePopup.Visibility = Visibility.Visible;
            invoicePopup.Content = RadInvoicePopup;
            invoicePopup.Closed += new EventHandler<WindowClosedEventArgs>(RadInvoicePopup_Closed);
            invoicePopup.ShowDialog();
        }

        /// <summary>
        /// Detaching RadInvoicePopup from the closed window lets the next click place it in a new
        /// window. A WPF element can have only one logical parent.
        /// </summary>
        private void RadInvoicePopup_Closed(object sender, WindowClosedEventArgs e)
        {
            invoicePopup.Content = null;
        }


        /// <summary>
        /// Switches the page from proofing to editing: the fields become editable, "Proofing" in
        /// the banner becomes "Data Entry" (a banner without that word is left as it is), Edit is
        /// hidden, and Delete and Save are shown.
        /// </summary>
        private void Button_Edit(object sender, RoutedEventArgs e)
        {
            ChangeEditable(true);
            TitleBanner.Text = TitleBanner.Text.Replace("Proofing", "Data Entry");

            EditBtn.Visibility = Visibility.Hidden;
            deleteBtn.Visibility = Visibility.Visible;
            SaveBtn.Visibility = Visibility.Visible;
        }
    }
}
