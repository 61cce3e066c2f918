/*
 * Builds the weight certificate page for one Inspection, in "view", "edit" or "correct" mode; most
 * mode checks ignore case, and any mode other than edit takes the proofing path. The constructor
 * stores its arguments and detaches several popups from their panels. It then fills in the
 * inspection's company and location objects from the cached customer list or the WCF service, and
 * shapes the form by certificate type: fee rows, units and visible fields. Edit mode selects the
 * stored lookups and replays the grain code through its lost-focus handler. The proofing path
 * shows Edit only, and correct mode replaces the global current inspection with a cloned,
 * renumbered copy. The commodity combo handlers are detached while selections are set,
 * PopulateGrainComboBoxes runs, the handlers are attached, and focus is placed last.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.Generic;
using POCO_Entities;
using System.Linq;
using System.Net.Mail;
using Telerik.Windows.Documents.FormatProviders.Pdf;
using Telerik.Windows.Documents.Model;
using Telerik.Windows.Controls.GridView;
using System.Media;
using System.Configuration;
using System.Windows.Media;
using System.Printing;
using Telerik.Windows.Data;
using WCFCommon;

namespace BRIROTOR
{
    /// <summary>
    /// Interaction logic for WeightCertificate.xaml
    /// </summary>
    public partial class WeightCertificate : Page
    {
        public Dictionary<long, long> factor_textbox_Dictionary = new Dictionary<long, long>();

        /// <summary>
        /// Filled on the proofing path with the grain abbreviation that is also put into grainCode.
        /// </summary>
        public string graincodeText = "";
        private List<long> reinspectedItems = new List<long>();
        public string configLocationId = "";

        private string previousServicePointSearch = "";
        private string previousInspectorSearch = "";
        private string previousSearchText = "";
        private string previousSearchText2 = "";
        private string previousLocationSearch = "";
        public string Rad_RX_CX_PopupWasOpen = "";

        /// <summary>
        /// cert is made App.myGlobals.currentWeightInspection, and most of this constructor reads
        /// that global rather than cert. In correct mode the global becomes a clone, while the
        /// selections that follow still read the original cert. isShortcutPressed chooses where
        /// focus lands, and pulledIn is only stored.
        /// </summary>
        public WeightCertificate(Inspection cert, string _mode, MainWindow main_window, FeeDefinition FeeToBeSelected, Boolean isShortcutPressed, Control oldFocus, Boolean pulledIn)
        {
            isF12Pressed = isShortcutPressed;
            mode = _mode;
            feeToBeSelected = FeeToBeSelected;
            mainWindow = main_window;
            publicInspection = cert;
            InitializeComponent();
            mainWindow.CC.ScrollToTop();
            // Each popup is removed from the panel that holds it after InitializeComponent, so
            // none of them is part of the page layout when it opens; RadRemarkPanel is also taken
            // out of RadRemarksPopup.
            commodityCertGrid.Children.Remove(Rad_RX_CX_Popup);
            commodityCertGrid.Children.Remove(RadSpecialStatementPopup);
            StackPanel0.Children.Remove(RadInvoicePopup);
            commodityCertGrid.Children.Remove(RadDuplicatePopup);
            commodityCertGrid.Children.Remove(RadRemarksPopup);
            RadRemarksPopup.Children.Remove(RadRemarkPanel);
            certFocus = oldFocus;

            if (mode.ToLower() == "view")
            {
                // AttachObjects runs only in view mode, before the customer lookups below and on
                // the caller's cert.
                AttachObjects(cert);
            }

            App.myGlobals.currentWeightInspection = cert;
            // Missing entry date and user-fee flag get defaults (now, false) before any binding
            // reads them.
            if (cert.DateOfEntry == null)
            {
                cert.DateOfEntry = DateTime.Now;
            }
            if (cert.BoolUserFee == null)
            {
                cert.BoolUserFee = false;
            }

            if (cert != null && cert.CustomerConfigId != 0)
            {
                // Only the CustomerId of the returned config is used, to pick the first
                // non-obsolete cached config of that customer. cert.CustomerConfig can therefore
                // end up as a different config of the same customer, or null if the cache holds
                // none.
                CustomerConfig tempConfig = App.WCFClient.getCustomerConfig(cert.CustomerConfigId, App.myGlobals.session.ActiveSessionId); // Loads Data
                if (tempConfig != null)
                {
                    cert.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerId == tempConfig.CustomerId && x.BoolObsolete == false).FirstOrDefault();
                }

                // The company's Customer is fetched from the service only when the chosen config
                // has none attached.
                if (cert.CustomerConfig != null && cert.CustomerConfig.Customer == null) //This is so it wont crash if a customerconfigid is set but not each of the other objects. The location might be associated to a different customer than the main company.
                {
                    cert.CustomerConfig.Customer = App.WCFClient.getCustomer(cert.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                }

                // The location is first matched in the cache by its exact CustomerConfigId. Only
                // on a miss does it fall back to the service and the first non-obsolete config of
                // that customer, as for the company.
                cert.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == cert.CustomerConfigLocationId).FirstOrDefault();
                if (cert.CustomerConfigLocation == null)
                {
                    CustomerConfig tempConfigLocation = App.WCFClient.getCustomerConfig(cert.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);  // Loads Data
                    if (tempConfigLocation != null)
                    {
                        cert.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerId == tempConfigLocation.CustomerId && x.BoolObsolete == false).FirstOrDefault();
                    }
                }

                if (cert.CustomerConfigLocation != null && cert.CustomerConfigLocation.Customer == null) //This is so it wont crash if a customerconfigid is set but not each of the other objects. The location might be associated to a different customer than the main company.
                {
                    cert.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(cert.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
                }

            }

            // Grid keyboard commands go through CustomKeyboardProvider, and key presses also reach
            // radGridView_KeyDown.
            FeeGrid.KeyboardCommandProvider = new CustomKeyboardProvider(FeeGrid);
            FeeGrid.KeyDown += radGridView_KeyDown;

            // Bindings on the grid resolve against App.myGlobals, including
            // currentWeightInspection.
            commodityCertGrid.DataContext = App.myGlobals;
            // certType is the selected certificate string. It picks the switch case below and is
            // also shown in the title banner.
            certType = App.myGlobals.currentWeightInspection.CertificateTypeServiceType.SelectedCertificate;
            // When opened by shortcut, the Close button is hidden.
            if (isShortcutPressed)
                CloseBtn.Visibility = Visibility.Hidden;
            pulled = pulledIn;

            // Only carrier sample methods whose ProbeMethod is "Weights" are offered.
            carrierList.ItemsSource = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.ProbeMethod == "Weights").ToList();
            // Each case filters feeList by a Type string. A certType outside these five leaves
            // FeeGrid without rows and Units unchanged.
            switch (certType)
            {
                case "Class X Weights (Official)":
                    FeeGrid.ItemsSource = App.myGlobals.feeList.Where(x => x.Type == "ClassX").ToList();
                    App.myGlobals.currentWeightInspection.Units = "Pounds";
                    carrierList.Visibility = Visibility.Visible;
                    carrierLabel.Visibility = Visibility.Visible;
                    break;

                // Class Y has no inspector: the Inspector is cleared and the inspector picker is
                // swapped for the weighmaster text box.
                case "Class Y Weights (Official)":
                    FeeGrid.ItemsSource = App.myGlobals.feeList.Where(x => x.Type == "ClassY").ToList();
                    App.myGlobals.currentWeightInspection.Units = "Pounds";
                    carrierList.Visibility = Visibility.Visible;
                    carrierLabel.Visibility = Visibility.Visible;
                    App.myGlobals.currentWeightInspection.Inspector = null;
                    InspectorLbl.Visibility = Visibility.Collapsed;
                    inspectorList.Visibility = Visibility.Collapsed;
                    WeighMasterLbl.Visibility = Visibility.Visible;
                    WeighMasterTxt.Visibility = Visibility.Visible;
                    break;

                // Stowage sets no units. It hides movement, permit, start time and net weight, and
                // because the start picker is collapsed here, the date fill below skips it.
                case "Stowage Exam (Official)":
                    FeeGrid.ItemsSource = App.myGlobals.feeList.Where(x => x.Type == "Stowage").ToList();
                    movementDefault.Visibility = Visibility.Collapsed;
                    movementList.Visibility = Visibility.Collapsed;
                    PermitNumber.Visibility = Visibility.Collapsed;
                    PermitLbl.Visibility = Visibility.Collapsed;
                    StartDateTimeLbl.Visibility = Visibility.Collapsed;
                    StartDateTimePicker.Visibility = Visibility.Collapsed;
                    NetWeightPanel.Visibility = Visibility.Collapsed;
                    movementDefault.Margin = new Thickness(0);
                    carrierList.Visibility = Visibility.Visible;
                    carrierLabel.Visibility = Visibility.Visible;
                    break;
                    
                // Classified weights get the goldenrod bar and hide the date panel. In view mode
                // WeightClass "I" or "II" checks the matching button, and any other value leaves
                // both unchecked.
                case "Classified Weights 1 and 2 (Unofficial)":
                    FeeGrid.ItemsSource = App.myGlobals.feeList.Where(x => x.Type == "Classified").ToList();
                    App.myGlobals.currentWeightInspection.Units = "Pounds";
                    BrushConverter bc = new BrushConverter();
                    certColorBar.Background = (Brush)bc.ConvertFrom("#f5d22e");
                    certColorLabel.Text = "Goldenrod Certificate";
                    DateTimePanel.Visibility = Visibility.Collapsed;
                    ClassifiedWeightPanel.Visibility = Visibility;

                    if (mode == "view")
                    {
                        if (cert.WeightClass == "I")
                        {
                            ClassIBtn.IsChecked = true;
                        }
                        if (cert.WeightClass == "II")
                        {
                            ClassIIBtn.IsChecked = true;
                        }
                    }

                    App.myGlobals.currentWeightInspection.Inspector = null;
                    InspectorLbl.Visibility = Visibility.Collapsed;
                    inspectorList.Visibility = Visibility.Collapsed;
                    WeighMasterLbl.Visibility = Visibility.Visible;
                    WeighMasterTxt.Visibility = Visibility.Visible;
                    movementDefault.Margin = new Thickness(0);
                    break;

                case "Commodity Weights (AMA Official)":
                    FeeGrid.ItemsSource = App.myGlobals.feeList.Where(x => x.Type == "CommWght").ToList();
                    App.myGlobals.currentWeightInspection.Units = "Pounds";
                    carrierList.Visibility = Visibility.Visible;
                    carrierLabel.Visibility = Visibility.Visible;
                    break;
            }

            // The fixed movement choices; the proofing path compares Movement against these
            // strings.
            movementList.Items.Add("Local");
            movementList.Items.Add("Export");
            movementList.Items.Add("In");
            movementList.Items.Add("Out");

            // The company and location boxes both list the whole cached customer list, sorted by
            // name.
            companyList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            locationList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            inspectorList.ItemsSource = App.myGlobals.inspectorList.OrderBy(x => x.Name);
            consigneeList.ItemsSource = App.myGlobals.consigneeList.OrderBy(x => x.Name);
            servicePointList.ItemsSource = App.myGlobals.servicePointList.OrderBy(x => x.FullAddress.City);
            FeeGrid.KeyboardCommandProvider = new CustomKeyboardProvider(FeeGrid);

            // The pickers are filled only when visible. A null StartDateTime or EndDateTime falls
            // back to DateOfSample; if both are null the picker keeps its value.
            if (StartDateTimePicker.Visibility == Visibility.Visible)
            {
                if (cert.StartDateTime != null)
                {
                    StartDateTimePicker.SelectedValue = cert.StartDateTime;
                }
                else if (cert.DateOfSample != null)
                {
                    StartDateTimePicker.SelectedValue = cert.DateOfSample;
                }
            }

            if (FinishTimePicker.Visibility == Visibility.Visible)
            {
                if (cert.EndDateTime != null)
                {
                    FinishTimePicker.SelectedValue = cert.EndDateTime;
                }
                else if (cert.DateOfSample != null)
                {
                    FinishTimePicker.SelectedValue = cert.DateOfSample;
                }
            }

            if (mode.ToLower() == "edit")
            {
                // A zero id means no company, and the box is left unselected.
                if (cert.CustomerConfigId != 0)
                {
                    companyList.SelectedValue = cert.CustomerConfigId;
                    companyList.SelectedItem = companyList.SelectedItem;
                }
                if (cert.InspectorId != null)
                {
                    inspectorList.SelectedValue = cert.InspectorId;
                }
                if (cert.CustomerConfigLocationId != 0)
                {
                    // After the location is selected by id, the same config is looked up in the
                    // cache so the selected item and the box text follow it. Example: id 57
                    // selects config 57, and its Location string becomes the box text.
                    locationList.SelectedValue = cert.CustomerConfigLocationId;

                    CustomerConfig loc_temp = App.myGlobals.customerList.Where(x => x.CustomerConfigId == Convert.ToInt32(locationList.SelectedValue)).FirstOrDefault();
                    if (loc_temp != null)
                    {
                        string tempText = loc_temp.Location;
                        locationList.SelectedItem = loc_temp;
                        locationList.Text = tempText;
                        tempText = "";

                    }
                    else
                    {
                        CustomerConfig config_temp = App.myGlobals.customerList.Where(x => x.CustomerConfigId == Convert.ToInt32(locationList.SelectedValue)).FirstOrDefault();
                        if (loc_temp != null)
                        {
                            string tempText = loc_temp.Location;
                            locationList.SelectedItem = loc_temp;
                            locationList.Text = tempText;
                            tempText = "";
                        }
                    }
                }

                if (cert.ServicePointId != 0)
                {
                    servicePointList.SelectedValue = cert.ServicePointId;
                }

                TitleBanner.Text = "Data Entry - " + certType + " Certificate";

                App.myGlobals.currentWeightInspection.PurposeCode = "Original"; // For some reason it was set to Reinspected. Setting it to original.
                // InspectionType becomes the cached type named "Original", or null if the list has
                // none.
                App.myGlobals.currentWeightInspection.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.Type == "Original").FirstOrDefault();

                // The upper-cased abbreviation is put in grainCode, and grainCode_LostFocus is
                // called directly with placeholder sender and args, so the same handling runs as
                // when the user leaves the box.
                if (App.myGlobals.currentWeightInspection.ACCAbbreviation != null)
                {
                    grainCode.Text = App.myGlobals.currentWeightInspection.ACCAbbreviation.Abbreviation.ToUpper();
                    grainCode_LostFocus(new object(), new RoutedEventArgs());
                }

                if (cert.ACCAbbreviation != null)
                {
                    grainCode.Text = cert.ACCAbbreviation.Abbreviation.ToUpper();
                    grainCode_LostFocus(new object(), new RoutedEventArgs());
                }
                else
                {
                    // Without a loaded ACCAbbreviation, the cached list is searched by
                    // ACCAbbreviationId, and the text is used as stored, not upper-cased.
                    ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == cert.ACCAbbreviationId).FirstOrDefault();
                    if (acc != null)
                    {
                        grainCode.Text = acc.Abbreviation;
                        grainCode_LostFocus(new object(), new RoutedEventArgs());
                    }
                }

                // A shortcut open sends focus to net weight, otherwise to the pan ticket number.
                if (isF12Pressed == true)
                {
                    NetWeightTxt.Focus();
                }
                else
                {
                    if (mode.ToLower() != "view")
                        PanTicketNum.Focus();
                }
                // DateOfService defaults to now, but a set DateOfSample overrides it, so the
                // sample date wins whenever it exists.
                if (App.myGlobals.currentWeightInspection.DateOfService == null)
                {
                    App.myGlobals.currentWeightInspection.DateOfService = DateTime.Now;
                }

                if (App.myGlobals.currentWeightInspection.DateOfSample != null)
                {
                    App.myGlobals.currentWeightInspection.DateOfService = App.myGlobals.currentWeightInspection.DateOfSample;
                }
            }
            else
            {
                // The proofing layout shows Edit and hides delete, save and clear; correct mode
                // then swaps Edit for Save.
                EditBtn.Visibility = Visibility.Visible;
                deleteBtn.Visibility = Visibility.Collapsed;
                SaveBtn.Visibility = Visibility.Collapsed;
                ClearBtn.Visibility = Visibility.Collapsed;
                TitleBanner.Text = "Proofing - " + certType + " Certificate";
                if (mode.ToLower() == "correct")
                {
                    EditBtn.Visibility = Visibility.Collapsed;
                    SaveBtn.Visibility = Visibility.Visible;
                    // The clone has its id cleared to 0, its obsolete flags reset and a new entry
                    // date. It keeps the old certificate number in OldCertificateNumber and gets
                    // "Cx" appended to the pan ticket, so "1234" becomes "1234Cx". It is marked
                    // Corrected with type Original, and its invoices are dropped.
                    Inspection correctCert = cert.Clone();
                    correctCert.InspectionId = 0;
                    correctCert.BoolObsolete = false;
                    correctCert.DateOfObsolete = null;
                    correctCert.DateOfEntry = DateTime.Now;
                    correctCert.OldCertificateNumber = cert.CertificateNumber;
                    TitleBanner.Text = "Correct - " + certType + " Certificate";
                    correctCert.PanTicketNumber = cert.PanTicketNumber + "Cx";
                    correctCert.PurposeCode = "Corrected";
                    correctCert.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.Type == "Original").FirstOrDefault();
                    correctCert.Invoices = null;
                    App.myGlobals.currentWeightInspection = correctCert;
                }

                // Setting SelectedValue below raises SelectionChanged, so these handlers are
                // removed until the selections are in place.
                CommodityComboBox.SelectionChanged -= CommodityComboBox_SelectionChanged;
                ClassComboBox.SelectionChanged -= ClassComboBox_SelectionChanged;
                SubclassComboBox.SelectionChanged -= SubclassComboBox_SelectionChanged;

                // Local hides the list and puts the movement in the label text. In and Out show
                // the list. Any other value, Export or null included, shows it too, except for
                // Stowage, which keeps it hidden.
                switch (App.myGlobals.currentWeightInspection.Movement)
                {
                    case "Local":
                        movementList.Visibility = Visibility.Collapsed;
                        movementDefault.Content = "Movement is Local";
                        break;
                    case "In":
                    case "Out":
                        movementList.Visibility = Visibility.Visible;
                        movementDefault.Content = "Movement";
                        break;
                    default:
                        if (certType != "Stowage Exam (Official)")
                        {
                            movementList.Visibility = Visibility.Visible;
                            movementDefault.Content = "Movement";
                        }
                        break;
                }

                // The company and location boxes take CustomerConfigId values, as in edit mode.
                // A company or location that the lookups above left empty leaves its box empty.
                if (cert.CustomerConfig != null)
                {
                    companyList.SelectedValue = cert.CustomerConfig.CustomerConfigId;
                }
                if (cert.CustomerConfigLocation != null)
                {
                    locationList.SelectedValue = cert.CustomerConfigLocation.CustomerConfigId;
                }
                // These three are set straight from the ids; an id with no matching item leaves
                // its box unselected.
                inspectorList.SelectedValue = cert.InspectorId;
                consigneeList.SelectedValue = cert.ConsigneeId;
                servicePointList.SelectedValue = cert.ServicePointId;

                ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == cert.ACCAbbreviationId).FirstOrDefault();
                if (acc != null)
                {
                    grainCode.Text = acc.Abbreviation;
                    graincodeText = acc.Abbreviation;
                }

                // The abbreviation points at a commodity, a class or a subclass, and the first
                // non-null id wins. For a class, the commodity is reached through acc.Class and
                // the class box is filled with that commodity's classes. For a subclass, the chain
                // runs Subclass to Class to Commodity, and both the class and subclass boxes are
                // filled and shown.
                if (cert.ACCAbbreviation.CommodityId != null)
                {
                    CommodityComboBox.SelectedValue = cert.ACCAbbreviation.CommodityId;
                }
                else if (cert.ACCAbbreviation.ClassId != null)
                {
                    CommodityComboBox.SelectedValue = acc.Class.CommodityId;
                    ClassComboBox.ItemsSource = App.myGlobals.classList.Where(x => x.CommodityId == acc.Class.CommodityId);
                    ClassComboBox.Visibility = Visibility.Visible;
                    ClassLbl.Visibility = Visibility.Visible;
                    ClassComboBox.SelectedValue = acc.ClassId.Value;
                }
                else if (cert.ACCAbbreviation.SubclassId != null)
                {
                    CommodityComboBox.SelectedValue = acc.Subclass.Class.CommodityId;
                    ClassComboBox.ItemsSource = App.myGlobals.classList.Where(x => x.CommodityId == acc.Subclass.Class.CommodityId);
                    ClassComboBox.Visibility = Visibility.Visible;
                    ClassLbl.Visibility = Visibility.Visible;
                    ClassComboBox.SelectedValue = acc.Subclass.ClassId;
                    SubclassComboBox.ItemsSource = App.myGlobals.subclassList.Where(x => x.ClassId == acc.Subclass.ClassId);
                    SubclassComboBox.Visibility = Visibility.Visible;
                    SubclassLbl.Visibility = Visibility.Visible;
                    SubclassComboBox.SelectedValue = acc.SubclassId.Value;
                }

                // For four of the types, every special-grade remark is appended to Remarks, each
                // followed by CRLF; Commodity Weights is not among them.
                if (cert.CertificateTypeServiceType != null)
                {
                    if (cert.CertificateTypeServiceType.SelectedCertificate == "Class X Weights (Official)" ||
                        cert.CertificateTypeServiceType.SelectedCertificate == "Class Y Weights (Official)" ||
                        cert.CertificateTypeServiceType.SelectedCertificate == "Classified Weights 1 and 2 (Unofficial)" ||
                        cert.CertificateTypeServiceType.SelectedCertificate == "Stowage Exam (Official)")
                    {
                        foreach (var r in cert.InspectionRemarksSpecialGrades)
                        {
                            Remarks.Text = Remarks.Text + r.Remarks + "\r\n";
                        }
                    }
                }
            }
            // View mode locks the fields through ChangeEditable(false), whatever the proofing path
            // set up.
            if (mode.ToLower() == "view")
            {
                ChangeEditable(false);
            }
            // When both NetWeight and Remarks are set, the stored remarks replace any
            // special-grade text appended above.
            if (cert.NetWeight != null && cert.Remarks != null)
            {
                Remarks.Text = cert.Remarks;
            }

            // On the proofing path the handlers are still detached here, so
            // PopulateGrainComboBoxes runs without them; they are attached afterwards.
            PopulateGrainComboBoxes();
            CommodityComboBox.SelectionChanged += CommodityComboBox_SelectionChanged;
            ClassComboBox.SelectionChanged += ClassComboBox_SelectionChanged;
            SubclassComboBox.SelectionChanged += SubclassComboBox_SelectionChanged;

            // On a shortcut open with a quantity, fee rows are selected from the existing
            // invoices' line items. Each FeeDefinition is found by id and selected only if it is
            // among the grid's filtered rows, so with several matches the last one stays selected.
            // With no invoices, the last weight certificate fee becomes the grid's DataContext.
            if (App.myGlobals.currentWeightInspection.Quantity != null && isF12Pressed == true)
            {
                NetWeightTxt.Focus();

                if (App.myGlobals.currentWeightInspection.Invoices.Count > 0)
                {
                    foreach (Invoice i in App.myGlobals.currentWeightInspection.Invoices)
                    {
                        foreach (var item in i.InvoiceLineItems)
                        {
                            FeeDefinition line = App.myGlobals.feeList.Where(x => x.FeeDefinitionId == item.FeeDefinitionId).SingleOrDefault();
                            if (FeeGrid.Items.Contains(line))
                                FeeGrid.SelectedItem = line;
                        }
                    }
                }
                else if (App.myGlobals.lastWeightCertFee != null)
                {
                    FeeGrid.DataContext = App.myGlobals.lastWeightCertFee;
                }
                if (App.myGlobals.currentWeightInspection != null)
                {
                    WeighMasterTxt.Text = App.myGlobals.currentWeightInspection.WeighMaster;
                }
            }
            // Focus is set again for every mode, so the proofing path also gets focus; view mode
            // without the shortcut gets none.
            if (isF12Pressed == true)
            {
                NetWeightTxt.Focus();
            }
            else
            {
                if (mode.ToLower() != "view")
                    PanTicketNum.Focus();
            }
        }
    }
}
