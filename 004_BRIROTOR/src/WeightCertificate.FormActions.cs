/*
 * Handles the button, keyboard and selection events of the weight certificate page, working on its
 * controls and on the shared state in App.myGlobals. Clear, Close and Delete each open a Yes/No
 * RadWindow confirm, and the real work happens in the Closed callback only when Yes was chosen.
 * The commodity, class and subclass combo boxes and the grainCode text box keep each other in step
 * in both directions, with the graincodeText field recording the last code written so a user edit
 * can be detected. ChangeEditable switches the page between read-only proofing and editable data
 * entry. Delete paths send App.myGlobals.currentWeightInspection to the WCF service and then
 * return to the Home page.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using POCO_Entities;
using System.Windows.Input;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;
using BRIROTOR.ContentPages;

namespace BRIROTOR
{
    public partial class WeightCertificate : Page
    {
       
        /// <summary>
        /// Shows the clear prompt without waiting; the fields are only reset later in
        /// OnConfirmClear when the dialog closes.
        /// </summary>
        private void Button_Clear(object sender, RoutedEventArgs e)
        {
            RadWindow.Confirm(new DialogParameters
            {
                Header = "Confirm Clear",
                Owner = App.myGlobals.BRIROTORMainWindow,
                DialogStartupLocation = WindowStartupLocation.CenterOwner,
                Closed = OnConfirmClear,
                Content = "Are you sure you want to clear the screen?",
                IconContent = "",
                OkButtonContent = "Yes",
                CancelButtonContent = "No",
            });
        }

        private void OnConfirmClear(object sender, WindowClosedEventArgs e)
        {
            // DialogResult is nullable, so a null or false result leaves every field as it was.
            if (e.DialogResult != null)
                if (e.DialogResult.Value)
                {
                    inspectorList.Text = "";
                    // Also empties the factor text box dictionary, so factor entries do not
                    // survive into the next certificate.
                    factor_textbox_Dictionary.Clear();
                    Remarks.Text = "";
                    grainCode.Text = "";
                    PanTicketNum.Text = "";
                    companyList.Text = "";
                    servicePointList.Text = "";
                    consigneeList.Text = "";
                    Quantity.Text = "";
                    Identification.Text = "";
                    PermitNumber.Text = "";
                    inspectorList.Text = "";
                    movementList.Text = "";
                    companyList.Text = "";
                    locationList.Text = "";
                    countryList.Text = "";
                    NetWeightTxt.Text = "";
                    WeighMasterTxt.Text = "";
                    FeeGrid.SelectedItem = null;
                    StartDateTimePicker.SelectedValue = null;
                    FinishTimePicker.SelectedValue = null;
                    companyList.SelectedValue = null;
                    inspectorList.SelectedValue = null;
                    // The class and subclass pickers are hidden again, because they only reappear
                    // after a commodity with classes is chosen.
                    SubclassLbl.Visibility = Visibility.Collapsed;
                    SubclassComboBox.Visibility = Visibility.Collapsed;
                    ClassLbl.Visibility = Visibility.Collapsed;
                    ClassComboBox.Visibility = Visibility.Collapsed;
                    CommodityComboBox.Text = "";
                    // The service date is reset to the current time rather than cleared, so a
                    // fresh form still has a date.
                    DateOfService.SelectedValue = DateTime.Now;
                }
        }

        public void Button_Close(object sender, RoutedEventArgs e)
        {
            // Navigates away without a prompt only when every listed field is empty; combo box
            // texts are tested against null and text boxes against the empty string. For example,
            // text in Remarks alone is enough to show the confirm dialog.
            if (PanTicketNum.Text == "" && companyList.Text == null && StartDateTimePicker.SelectedValue == null && FinishTimePicker.SelectedValue == null
                && PermitNumber.Text == "" && Identification.Text == "" && consigneeList.Text == null
                && movementList.Text == null
                && grainCode.Text == "" && Remarks.Text == "" && inspectorList.Text == null && WeighMasterTxt.Text == ""
                && NetWeightTxt.Text == "" && servicePointList.Text == null && FeeGrid.SelectedItem == null && Quantity.Text == "")
            {
                // Re-enables the main window's data entry panel before returning to the Home page.
                App.myGlobals.BRIROTORMainWindow.DataEntryPanel.IsEnabled = true;
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
            }
            else
            {
                RadWindow.Confirm(new DialogParameters
                {
                    Header = "Confirm Close",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    Closed = OnConfirmClosed,
                    Content = "Are you sure you want to close the screen and not save your information?",
                    IconContent = "",
                    OkButtonContent = "Yes",
                    CancelButtonContent = "No",
                });
            }
        }

        /// <summary>
        /// On Yes, only WeighMasterTxt and the fee grid selection are reset before leaving; unsaved
        /// values are dropped because the page is navigated away.
        /// </summary>
        private void OnConfirmClosed(object sender, WindowClosedEventArgs e)
        {
            if (e.DialogResult != null)
                if (e.DialogResult.Value)
                {
                    WeighMasterTxt.Text = "";
                    FeeGrid.SelectedItem = null;
                    App.myGlobals.BRIROTORMainWindow.DataEntryPanel.IsEnabled = true;
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
                }
        }

        private void Button_Delete(object sender, RoutedEventArgs e)
        {
            RadWindow.Confirm(new DialogParameters
                {
                    Header = "Confirm Delete",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    Closed = OnConfirmDelete,
                    Content = "Are you sure you want to permanently delete this inspection?",
                    IconContent = "",
                    OkButtonContent = "Yes",
                    CancelButtonContent = "No",
                });
        }

        /// <summary>
        /// Deletes the inspection being edited after the user confirms; a null or false dialog
        /// result does nothing.
        /// </summary>
        private void OnConfirmDelete(object sender, WindowClosedEventArgs e)
        {
            if (e.DialogResult != null)
                if (e.DialogResult.Value)
                {
                    // All these related entity references are set to null first, so the object
                    // passed to deleteInspection carries none of them.
                    App.myGlobals.currentWeightInspection.ACCAbbreviation = null;
                    App.myGlobals.currentWeightInspection.CustomerConfig = null;
                    App.myGlobals.currentWeightInspection.Inspector = null;
                    App.myGlobals.currentWeightInspection.Consignee = null;
                    App.myGlobals.currentWeightInspection.ServicePoint = null;
                    App.myGlobals.currentWeightInspection.InspectionFactorDatas = null;
                    App.myGlobals.currentWeightInspection.InspectionRemarksSpecialGrades = null;
                    App.myGlobals.currentWeightInspection.CertificateTypeServiceType = null;
                    App.myGlobals.currentWeightInspection.InspectionType = null;
                    App.myGlobals.currentWeightInspection.CustomerConfigLocation = null;
                    App.myGlobals.currentWeightInspection.Invoices = null;
                    App.myGlobals.currentWeightInspection.CompanyCarrierSampleMethod = null;
                    App.myGlobals.currentWeightInspection.InspectionCompanyConfig = null;
                    try
                    {
                        App.WCFClient.deleteInspection(App.myGlobals.currentWeightInspection, App.myGlobals.session.ActiveSessionId);
                        // The inspection is removed from the local list only after the service
                        // call returns; if the call throws, it stays in the list and an alert is
                        // shown instead.
                        App.myGlobals.inspectionList.Remove(App.myGlobals.currentWeightInspection);
                    }
                    catch (System.Exception)
                    {
                        RadWindow.Alert(new DialogParameters
                        {
                        Content = "Network connection was lost -- Inspection not deleted.",
                        Owner = App.myGlobals.BRIROTORMainWindow,
                        DialogStartupLocation = WindowStartupLocation.CenterOwner
                        });
                    }
                    // Runs whether or not the delete succeeded, so the user always leaves this
                    // page after confirming.
                    App.myGlobals.BRIROTORMainWindow.ProoforPrint_GotFocus(this,new RoutedEventArgs());
                    App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
                }
        }
        /// <summary>
        /// Performs the same delete steps as OnConfirmDelete without asking first; the caller must
        /// have set App.myGlobals.currentWeightInspection to the inspection to remove.
        /// </summary>
        public void BatchDelete()
        {
            App.myGlobals.currentWeightInspection.ACCAbbreviation = null;
            App.myGlobals.currentWeightInspection.CustomerConfig = null;
            App.myGlobals.currentWeightInspection.Inspector = null;
            App.myGlobals.currentWeightInspection.Consignee = null;
            App.myGlobals.currentWeightInspection.ServicePoint = null;
            App.myGlobals.currentWeightInspection.InspectionFactorDatas = null;
            App.myGlobals.currentWeightInspection.InspectionRemarksSpecialGrades = null;
            App.myGlobals.currentWeightInspection.CertificateTypeServiceType = null;
            App.myGlobals.currentWeightInspection.InspectionType = null;
            App.myGlobals.currentWeightInspection.CustomerConfigLocation = null;
            App.myGlobals.currentWeightInspection.Invoices = null;
            App.myGlobals.currentWeightInspection.CompanyCarrierSampleMethod = null;
            App.myGlobals.currentWeightInspection.InspectionCompanyConfig = null;
            // A failed service call shows the alert and keeps the inspection in
            // App.myGlobals.inspectionList.
            try
            {
                App.WCFClient.deleteInspection(App.myGlobals.currentWeightInspection, App.myGlobals.session.ActiveSessionId);
                App.myGlobals.inspectionList.Remove(App.myGlobals.currentWeightInspection);
            }
            catch (System.Exception)
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Network connection was lost -- Inspection not deleted.",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
            }
            // Like the confirmed delete, the main window handler runs and the page returns to Home
            // even after a failure.
            App.myGlobals.BRIROTORMainWindow.ProoforPrint_GotFocus(this, new RoutedEventArgs());
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }

        /// <summary>
        /// Builds a new modal window for each click and hosts the existing RadInvoicePopup element
        /// inside it.
        /// </summary>
        private void Button_Enter(object sender, RoutedEventArgs e)
        {
            invoicePopup = new RadWindow();
            invoicePopup.Height = 500;
            invoicePopup.Width = 500;
            invoicePopup.Header = "Enter Invoice";
            // The page's own ContentFrame is sent to an Invoicing page for the currently selected
            // company and service point; an empty selection casts to null and is passed on as
            // null.
            ContentFrame.Navigate(new Invoicing((CustomerConfig)companyList.SelectedItem, (ServicePoint)servicePointList.SelectedItem));
            invoicePopup.Owner = App.myGlobals.BRIROTORMainWindow;
            invoicePopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            RadInvoicePopup.Visibility = Visibility.Visible;
            invoicePopup.Content = RadInvoicePopup;
            invoicePopup.Closed += this.RadInvoicePopup_Closed;
            // ShowDialog blocks until the invoice window closes.
            invoicePopup.ShowDialog();
        }

        /// <summary>
        /// Detaches RadInvoicePopup from the closed window so the same element can become the
        /// content of the window created by the next click.
        /// </summary>
        private void RadInvoicePopup_Closed(object sender, WindowClosedEventArgs e)
        {
            invoicePopup.Content = null;
        }

        /// <summary>
        /// Switches from proofing to data entry: fields become editable, the title's "Proofing"
        /// becomes "Data Entry", and Edit is swapped for Save with Delete shown.
        /// </summary>
        private void Button_Edit(object sender, RoutedEventArgs e)
        {
            ChangeEditable(true);
            TitleBanner.Text = TitleBanner.Text.Replace("Proofing", "Data Entry");
            EditBtn.Visibility = Visibility.Collapsed;
            SaveBtn.Visibility = Visibility.Visible;
            deleteBtn.Visibility = Visibility.Visible;

        }   
          

        /// <summary>
        /// On Return, moves focus out of the fee grid only when the selected item has a generated
        /// row; with no selection or an unrealized row nothing happens and the key is not marked
        /// handled.
        /// </summary>
        private void radGridView_KeyDown(object sender, KeyEventArgs e)
        {
            UIElement element = e.OriginalSource as UIElement;
            if (e.Key == Key.Return && element != null)
            {
                GridViewRow row = FeeGrid.ItemContainerGenerator.ContainerFromItem(FeeGrid.SelectedItem) as GridViewRow;
                if (row != null && row.Item != null)
                {
                    // Prefers the inspector list and falls back to the weighmaster box when the
                    // inspector list is hidden.
                    if (element.IsFocused || FeeGrid.IsFocused)
                    {
                        if (inspectorList.Visibility == Visibility.Visible)
                        {
                            inspectorList.Focus();
                            e.Handled = true;
                        }
                        else if (WeighMasterTxt.Visibility == Visibility.Visible)
                        {
                            WeighMasterTxt.Focus();
                            e.Handled = true;
                        }
                    }
                    // Reads the isF12Pressed field, which this handler never sets.
                    if ((isF12Pressed && element.IsFocused) || (isF12Pressed && FeeGrid.IsFocused) ||
                   (isF12Pressed && e.Key == Key.Down && FeeGrid.IsFocused))
                    {
                        WeighMasterTxt.Focus();
                        e.Handled = true;
                    }
                    // Runs whenever a row exists, regardless of focus, so focus always ends on
                    // inspectorList when it is visible, even after the F12 branch moved it to
                    // WeighMasterTxt.
                    if (inspectorList.Visibility == Visibility.Visible)
                    {
                        inspectorList.Focus();
                        e.Handled = true;
                    }
                    else if (WeighMasterTxt.Visibility == Visibility.Visible)
                    {
                        WeighMasterTxt.Focus();
                        e.Handled = true;
                    }
                }
            }
        }

        /// <summary>
        /// Return is forwarded to radGridView_KeyDown and always marked handled afterward; Tab
        /// focuses the grid but stays unhandled so normal tab navigation also proceeds.
        /// </summary>
        private void radGridView_KeyDown_1(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                radGridView_KeyDown(sender, e);
                e.Handled = true;
            }
            else if (e.Key == Key.Tab)
            {
                FeeGrid.Focus();
                e.Handled = false;
            }
        }

        /// <summary>
        /// A null selection converts to 0, which matches no commodity, so the class and subclass
        /// pickers collapse.
        /// </summary>
        private void CommodityComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            long commodityID = Convert.ToInt64(CommodityComboBox.SelectedValue);
            // The Where queries are deferred: Count() runs the filter once and ItemsSource re-runs
            // it whenever the combo box reads its items.
            var list = App.myGlobals.classList.Where(x => x.CommodityId == commodityID);
            if (list.Count() != 0)
            {
                ClassLbl.Visibility = Visibility.Visible;
                ClassComboBox.Visibility = Visibility.Visible;
                ClassComboBox.ItemsSource = list;
                // Only when the class box still holds a selection are that class's subclasses
                // loaded, and the subclass picker is shown or hidden by whether any exist.
                if (ClassComboBox.SelectedValue != null)
                {
                    long classID = Convert.ToInt64(ClassComboBox.SelectedValue);
                    var sublist = App.myGlobals.subclassList.Where(x => x.ClassId == classID);
                    if (sublist.Count() != 0)
                    {
                        SubclassLbl.Visibility = Visibility.Visible;
                        SubclassComboBox.Visibility = Visibility.Visible;
                        SubclassComboBox.ItemsSource = sublist;
                    }
                    else
                    {
                        SubclassComboBox.Visibility = Visibility.Collapsed;
                        SubclassLbl.Visibility = Visibility.Collapsed;
                        SubclassComboBox.ItemsSource = sublist;
                    }
                }
            }
            else
            {
                ClassLbl.Visibility = Visibility.Collapsed;
                ClassComboBox.Visibility = Visibility.Collapsed;
                ClassComboBox.ItemsSource = list;
                SubclassComboBox.Visibility = Visibility.Collapsed;
                SubclassLbl.Visibility = Visibility.Collapsed;
            }
            // The grain code becomes the commodity's abbreviation; SingleOrDefault gives null when
            // no commodity matches and throws if more than one does.
            grainCode.Text = App.myGlobals.commodityList.Where(x => x.CommodityId == commodityID).Select(x => x.Abbreviation).SingleOrDefault();
            // Records the code written here so grainCode_LostFocus can tell it from a code the
            // user typed.
            graincodeText = grainCode.Text;

        }

        /// <summary>
        /// Same show-or-hide rule one level down: the subclass picker appears only when the
        /// selected class has subclasses, and the grain code becomes the class abbreviation.
        /// </summary>
        private void ClassComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            long classID = Convert.ToInt64(ClassComboBox.SelectedValue);
            var list = App.myGlobals.subclassList.Where(x => x.ClassId == classID);
            if (list.Count() != 0)
            {
                SubclassLbl.Visibility = Visibility.Visible;
                SubclassComboBox.Visibility = Visibility.Visible;
                SubclassComboBox.ItemsSource = list;
            }
            else
            {
                SubclassComboBox.Visibility = Visibility.Collapsed;
                SubclassLbl.Visibility = Visibility.Collapsed;
                SubclassComboBox.ItemsSource = list;
            }
            grainCode.Text = App.myGlobals.classList.Where(x => x.ClassId == classID).Select(x => x.Abbreviation).SingleOrDefault();
            graincodeText = grainCode.Text;
        }

        /// <summary>
        /// Sets the grain code to the selected subclass's abbreviation, or null when none matches.
        /// </summary>
        private void SubclassComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            long subclassID = Convert.ToInt64(SubclassComboBox.SelectedValue);
            grainCode.Text = App.myGlobals.subclassList.Where(x => x.SubclassId == subclassID).Select(x => x.Abbreviation).SingleOrDefault();
            graincodeText = grainCode.Text;
        }

        /// <summary>
        /// Works in reverse of the combo box handlers: a typed code is upper-cased and compared
        /// with the last recorded code, so "abc" and "ABC" count as the same and nothing is looked
        /// up again.
        /// </summary>
        private void grainCode_LostFocus(object sender, RoutedEventArgs e)
        {
            string code = grainCode.Text.ToUpper();
            if (graincodeText != code)
            {
                graincodeText = code;
                // A blank code updates the recorded value but changes no picker.
                if (!String.IsNullOrWhiteSpace(grainCode.Text))
                {
                    // Looks up the abbreviation by exact match on the upper-cased code; an unknown
                    // code leaves the pickers unchanged.
                    ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == code).FirstOrDefault();
                    if (acc != null)
                    {
                        // The three checks below are independent, so when an abbreviation has
                        // several of Commodity, Class and Subclass set, each later block
                        // overwrites what the earlier one set.
                        if (acc.Commodity != null)
                        {
                            // Changing the selected commodity fires
                            // CommodityComboBox_SelectionChanged, which writes the commodity
                            // abbreviation into grainCode; the typed code is written back at the
                            // end of the block.
                            CommodityComboBox.SelectedValue = acc.CommodityId;
                            ClassComboBox.Visibility = Visibility.Collapsed;
                            ClassLbl.Visibility = Visibility.Collapsed;
                            SubclassComboBox.Visibility = Visibility.Collapsed;
                            SubclassLbl.Visibility = Visibility.Collapsed;
                            // Shows the class picker only when this commodity has classes, and
                            // leaves the subclass picker hidden.
                            var list = App.myGlobals.classList.Where(x => x.CommodityId == acc.CommodityId);
                            if (list.Count() != 0)
                            {
                                ClassLbl.Visibility = Visibility.Visible;
                                ClassComboBox.Visibility = Visibility.Visible;
                                ClassComboBox.ItemsSource = list;
                            }
                            grainCode.Text = code;
                        }

                        if (acc.Class != null)
                        {
                            // Selects the parent commodity first and reloads its classes so the
                            // class id being set next exists in the class list.
                            CommodityComboBox.SelectedValue = acc.Class.CommodityId;
                            long commodityID = Convert.ToInt64(CommodityComboBox.SelectedValue);
                            ClassComboBox.ItemsSource = App.myGlobals.classList.Where(x => x.CommodityId == commodityID);
                            ClassComboBox.SelectedValue = acc.ClassId;
                            SubclassComboBox.Visibility = Visibility.Collapsed;
                            SubclassLbl.Visibility = Visibility.Collapsed;
                            // The subclass picker is shown only when this class has subclasses;
                            // the class picker is always shown here.
                            var list = App.myGlobals.subclassList.Where(x => x.ClassId == acc.ClassId);
                            if (list.Count() != 0)
                            {
                                SubclassLbl.Visibility = Visibility.Visible;
                                SubclassComboBox.Visibility = Visibility.Visible;
                                SubclassComboBox.ItemsSource = list;
                            }
                            ClassComboBox.Visibility = Visibility.Visible;
                            ClassLbl.Visibility = Visibility.Visible;
                            grainCode.Text = code;
                        }

                        if (acc.Subclass != null)
                        {
                            // Walks up from the subclass to its class and commodity, filling each
                            // picker's items before selecting its value so every selection can be
                            // found.
                            CommodityComboBox.SelectedValue = acc.Subclass.Class.CommodityId;
                            ClassComboBox.ItemsSource = App.myGlobals.classList.Where(x => x.CommodityId == acc.Subclass.Class.CommodityId);
                            ClassComboBox.SelectedValue = acc.Subclass.ClassId;
                            SubclassComboBox.ItemsSource = App.myGlobals.subclassList.Where(x => x.ClassId == acc.Subclass.ClassId);
                            SubclassComboBox.SelectedValue = acc.SubclassId;
                            SubclassComboBox.Visibility = Visibility.Visible;
                            SubclassLbl.Visibility = Visibility.Visible;
                            ClassComboBox.Visibility = Visibility.Visible;
                            ClassLbl.Visibility = Visibility.Visible;
                            // Restores the typed code after the selection handlers wrote their own
                            // abbreviations into grainCode.
                            grainCode.Text = code;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Text boxes and pickers switch IsReadOnly and the other controls switch IsEnabled, both
        /// driven by the single isEditable flag; Button_Edit passes true to enter data entry mode.
        /// </summary>
        public void ChangeEditable(bool isEditable)
        {
            Remarks.IsReadOnly = !isEditable;
            grainCode.IsReadOnly = !isEditable;
            SubclassComboBox.IsEnabled = isEditable;
            ClassComboBox.IsEnabled = isEditable;
            CommodityComboBox.IsEnabled = isEditable;
            PanTicketNum.IsReadOnly = !isEditable;
            companyList.IsEnabled = isEditable;
            locationList.IsEnabled = isEditable;
            PermitNumber.IsReadOnly = !isEditable;
            Identification.IsReadOnly = !isEditable;
            consigneeList.IsEnabled = isEditable;
            movementList.IsEnabled = isEditable;
            countryList.IsEnabled = isEditable;
            Quantity.IsReadOnly = !isEditable;
            inspectorList.IsEnabled = isEditable;
            DateOfService.IsReadOnly = !isEditable;
            servicePointList.IsEnabled = isEditable;
            ClassIBtn.IsEnabled = isEditable;
            ClassIIBtn.IsEnabled = isEditable;
            NetWeightTxt.IsReadOnly = !isEditable;
            StartDateTimePicker.IsReadOnly = !isEditable;
            FinishTimePicker.IsReadOnly = !isEditable;
            // Disabling the fee grid also blocks the Return-key focus moves above, since a
            // disabled grid receives no key input.
            FeeGrid.IsEnabled = isEditable;
            WeighMasterTxt.IsReadOnly = !isEditable;
            carrierList.IsEnabled = isEditable;
        }
      
   }
}
