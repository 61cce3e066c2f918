/*
 * Runs the certificate entry page for one grain inspection. The constructor opens or clones an
 * inspection into App.myGlobals.currentInspection and fills the lists and fields from it.
 * Button_Save validates the entries, recalculates the grade, and writes the fields, factor rows,
 * remarks and unofficial fee invoice back onto that same object before queuing it for the upload
 * thread. Correction and reinspection fetch a printed inspection by pan ticket and open a new page
 * on a clone; their check boxes keep a generated message current in the automatic remarks by
 * replacing the previous one. Popups are RadWindows that borrow StackPanels taken off the page
 * grid. The factor slots are the elements TextBoxN, LabelN and UnitLblN for N from 1 to 18, mapped
 * to factor ids through factor_textbox_Dictionary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Navigation;
using POCO_Entities;
using Telerik.Windows.Controls;
using Telerik.Windows.Controls.GridView;

namespace BRIROTOR
{
    /// <summary>
    /// Construction, state, saving and the keyboard and popup handlers of the certificate page.
    /// </summary>
    public partial class Certificate : Page
    {
        /// <summary>
        /// Host window of the page. OpenPrintedTicket uses it to navigate to a correction or
        /// reinspection copy, and Page_Unloaded falls back to its frame's NavigationService.
        /// </summary>
        MainWindow mainWindow;
        private bool AltKeyPressed;
        /// <summary>
        /// Cleared in Page_Unloaded when the page leaves the frame.
        /// </summary>
        private bool isLoaded;
        public bool f5Pressed;
        public bool f7Pressed;
        private bool samplemethodChanged;
        /// <summary>
        /// Set when the inspector list loses focus and cleared after the next key-up, so
        /// InspectorListKeyUp skips the one key that brought focus back.
        /// </summary>
        private bool inspectorBool;
        /// <summary>
        /// Set when the IDK popup is cancelled instead of saved.
        /// </summary>
        private bool cancelIDK;
        /// <summary>
        /// Set when more than one inspection shares the entered pan ticket and the duplicate picker
        /// is opened.
        /// </summary>
        private bool duplicatepopupOpen;

        /// <summary>
        /// Grade calculator input, rebuilt by CalculateGrade from the eighteen factor boxes.
        /// </summary>
        public Dictionary<long, double> factorValues = new Dictionary<long, double>();
        public Dictionary<long, string> factorValueInput = new Dictionary<long, string>();
        public Dictionary<long, string> factorUnits = new Dictionary<long, string>();
        public Dictionary<long, string> factorOdorYesNo = new Dictionary<long, string>();
        /// <summary>
        /// When set and gradeTextDesignation is not blank, Button_Save stores that designation as
        /// GrainGrade in place of the calculator's grade.
        /// </summary>
        public bool isOrBetter;
        /// <summary>
        /// IDK stage chosen in the IDK popup: 1 for stage 1 counts only, 2 for stage 2 and 3
        /// counts, and 100 for an applicant request. Stage1RadioBtn_Checked keeps the radio buttons
        /// and this value in step.
        /// </summary>
        public long IDKStage;
        /// <summary>
        /// Joined with ", " into the SpecialGrades of the general remark row when the inspection is
        /// saved, and left null there when the list is empty.
        /// </summary>
        public List<string> SpecialGradeList = new List<string>();
        /// <summary>
        /// Yes/no answer from the odor popup. Button_Save copies it into the odor remark's
        /// OdorYesNo; it starts as "" and the close button maps a null answer to "".
        /// </summary>
        public string odorComboBoxYesNoLblSelectedPublic = "";
        public string StarlinkRemark;
        public TextBox fumonisinTxtBox;
        public decimal AsisOilCalc;
        public decimal AsisProteinCalc;
        public decimal AsisStarchCalc;

        public Inspection mostRecentGlobal;
        /// <summary>
        /// Set when a row is picked in the duplicate pan ticket popup. OpenPrintedTicket reads it
        /// after that modal dialog returns.
        /// </summary>
        public Inspection selectedInspectionFromDuplicates;
        Inspection importedInspection;
        /// <summary>
        /// Fee definitions of type "Unofficial", loaded only for certificate types whose name
        /// contains "Unofficial".
        /// </summary>
        public List<FeeDefinition> unofficialFeeList = new List<FeeDefinition>();
        /// <summary>
        /// Control that had focus before the special statement popup opened; it gets focus back
        /// when the popup closes, if it is still enabled.
        /// </summary>
        public Control oldFocus;
        /// <summary>
        /// Wraps the special statement panel while the popup is shown. Its content is set to null
        /// on close so the panel has no parent the next time it is wrapped.
        /// </summary>
        ScrollViewer scroll;

        /// <summary>
        /// Each popup window is created anew when shown and takes a page StackPanel as Content. The
        /// Closed handlers set Content back to null, because a WPF element can have only one parent
        /// at a time and the panel must be free for the next window.
        /// </summary>
        RadWindow gradeOrBetterPopup;
        RadWindow aflaKitPopup;
        RadWindow duplicatePopup;
        RadWindow weightCertSelectPopup;
        RadWindow weightCertPopup;
        RadWindow rxcxPopup;
        RadWindow odorPopup;
        RadWindow starlinkPopup;
        RadWindow unofficialFeesPopup;
        RadWindow specialStatementPopup;
        RadWindow specialGradesPopup;
        RadWindow shortcutsPopup;
        RadWindow invoicePopup;
        RadWindow idkPopup;

        /// <summary>
        /// Predicate that picks the company carrier sample method of one carrier and one sample
        /// method.
        /// </summary>
        private class CarrierSampleMethodMatch
        {
            /// <summary>
            /// Both ids must equal those of the company carrier sample method for Matches to accept
            /// it.
            /// </summary>
            public long grainCarrierID;
            public long sampleMethodID;

            /// <summary>
            /// True only when both the carrier id and the sample method id are equal; a match on
            /// one id alone is rejected.
            /// </summary>
            public bool Matches(CompanyCarrierSampleMethod c)
            {
                return c.GrainCarrierId == grainCarrierID && c.SampleMethodId == sampleMethodID;
            }
        }

        /// <summary>
        /// Opens an inspection on the page. "edit" enters a new or existing inspection, "view" shows
        /// one for proofing, and "correct" and "reinspect" start a new inspection from a printed
        /// one. The inspection becomes App.myGlobals.currentInspection; Page_Loaded then fills the
        /// factors and the grain selection from it.
        /// </summary>
        public Certificate(Inspection cert, string _mode, MainWindow main_window)
        {
            // Set before InitializeComponent, since the mode decides below which buttons, banner
            // and handlers the page gets.
            mode = _mode;
            mainWindow = main_window;
            InitializeComponent();

            // The popup panels are hosted by RadWindows when they are shown, so they leave the
            // page grid here.
            foreach (StackPanel popup in new StackPanel[] { RadUnofficialFeesPopup, RadInvoicePopup, RadShortcutsPopup, RadWeightCertPopup, RadSpecialStatementPopup, RadGradeorBetterPopup,
                RadIsomerPopup, RadMgKgGPopup, RadDuplicatePopup, Rad_IDK_Popup, RadStonesPopup, Rad_FUM_Popup, Rad_ZEAR_Popup, Rad_RX_CX_Popup, RadOdorPopup, RadUnitsPopup,
                RadFeeQtyPopup, RadAflatoxinPopup, RadAflatoxinKitPopup, RadWeightSelectionPopup, StarlinkPopupPanel, SpecialGradesStackPanel })
            {
                // The panels come out of the grid before any RadWindow can take them as Content. A
                // panel still held by the grid would have two parents, which WPF rejects.
                commodityCertGrid.Children.Remove(popup);
            }

            // The remark, statement and as-is texts are compared with "" and searched with
            // Contains, so they start empty rather than null.
            lastAflatoxinRemark = "";
            lastAflatoxinRemarkppm = "";
            lastAflatoxinRemarkmgkg = "";
            loadedAflatoxinRemark = "";
            testMethodType = "";
            txtBoxDON = "";
            txtBoxZEAR1 = "";
            txtBoxZEAR2 = "";
            txtBoxZEAR3 = "";
            txtBoxZEAR4 = "";
            txtBoxStage1 = "";
            txtBoxStage2 = "";
            txtBoxIDK1 = "";
            txtBoxIDK2 = "";
            AsisOilValue = "";
            AsisProteinValue = "";
            AsisStarchValue = "";
            AsisLabel = "";
            correctionMessage = "";
            reinspectionMessage = "";
            configLocationId = "";
            previousSampleMethod = "";
            stonesValues = new Dictionary<string, decimal>();
            reqFactors = new List<long>();
            optFactors = new List<long>();
            xtraFactors = new List<long>();

            // Only an inspection already saved (id not 0) has related objects to attach. A new one
            // starts with id 0.
            if (cert.InspectionId != 0)
            {
                AttachObjects(cert);
            }
            // An inspection opened without an entry date is stamped with the current time. A
            // correction or reinspection copy below is restamped anyway.
            if (cert.DateOfEntry == null)
            {
                cert.DateOfEntry = DateTime.Now;
            }
            // For edit and view this is the inspection itself. A correction or reinspection swaps
            // in a clone at the end of the next block, so the printed inspection is never edited.
            App.myGlobals.currentInspection = cert;
            // certType is the certificate type name. The colour bar tests whether it contains
            // "Unofficial", while the grade box and the save step compare it with "Unofficial"
            // exactly.
            certType = cert.CertificateTypeServiceType.SelectedCertificate;

            if (mode.ToLower() == "correct" || mode.ToLower() == "reinspect")
            {
                // A correction or reinspection is saved as a new inspection built from a copy of
                // the printed one. Its pan ticket gets the "Cx" or "Rx" prefix and it points back
                // to the certificate it replaces.
                Inspection newCert = cert.Clone();
                // Id 0 makes the copy a new inspection for the upload. It also sends the copy down
                // the else branch further on, which fills the fields from it, because that branch
                // tests for "edit" mode.
                newCert.InspectionId = 0;
                newCert.BoolObsolete = false;
                newCert.DateOfObsolete = null;
                newCert.DateOfEntry = DateTime.Now;
                newCert.BoolPrinted = false;
                newCert.BoolProofed = false;
                // The copy is not printed or proofed yet, so its certificate number, certificate
                // date and all send and notification links start empty.
                newCert.DateOfCertificate = null;
                newCert.ResultSentLogId = null;
                newCert.ConsigneeResultSentLogId = null;
                newCert.CertificateNotificationId = null;
                newCert.CertificateNumber = null;
                // The replaced certificate's number and date move to the copy's "old certificate"
                // fields, which fill the correction panel and the "supersedes" sentence of the
                // remarks.
                newCert.OldCertificateNumber = cert.CertificateNumber;
                newCert.DateOfOldCert = cert.DateOfCertificate;
                newCert.Invoices = null;
                // The copied factor and remark rows are new rows of the new inspection, so the
                // upload does not write over the rows of the certificate being replaced.
                foreach (InspectionFactorData data in newCert.InspectionFactorDatas)
                {
                    data.InsepectionFactorDataId = 0;
                }
                foreach (InspectionRemarksSpecialGrades remark in newCert.InspectionRemarksSpecialGrades)
                {
                    remark.InspectionRemarksSpecialGradesId = 0;
                }
                if (mode.ToLower() == "correct")
                {
                    // A printed ticket "12345" becomes "Cx12345". Button_Save and the remark
                    // builders treat any pan ticket containing "cx" in any letter case as a
                    // correction, so the prefix keeps that test true after a reload.
                    newCert.PanTicketNumber = "Cx" + cert.PanTicketNumber;
                    newCert.PurposeCode = "Corrected";
                    // A correction is typed as an "Original" inspection but carries the purpose
                    // "Corrected". If no "Original" type is in the list, the type stays null here
                    // and Button_Save looks it up again.
                    newCert.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.Type == "Original").FirstOrDefault();
                }
                else
                {
                    // A reinspection gets the "Rx" prefix, which the reinspection remark builder
                    // also tests for, and the "Reinspection" inspection type.
                    newCert.PanTicketNumber = "Rx" + cert.PanTicketNumber;
                    newCert.PurposeCode = "Reinspected";
                    newCert.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.Type == "Reinspection").FirstOrDefault();
                }
                App.myGlobals.currentInspection = newCert;

                // The grain selection handlers stay off while Page_Loaded restores the grain; a
                // Clear turns the page into an original entry and attaches them again.
                CommodityComboBox.SelectionChanged -= CommodityComboBox_SelectionChanged;
                ClassComboBox.SelectionChanged -= ClassComboBox_SelectionChanged;
                SubclassComboBox.SelectionChanged -= SubclassComboBox_SelectionChanged;
            }
            // From here on, inspection is the clone for a correction or reinspection and the
            // opened inspection otherwise.
            Inspection inspection = App.myGlobals.currentInspection;

            // The applicant and location lists both show the full customer list sorted by name.
            // LocationListKeyUp later searches that same list by number and location.
            companyList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            locationList.ItemsSource = App.myGlobals.customerList.OrderBy(x => x.Name);
            consigneeList.ItemsSource = App.myGlobals.consigneeList.OrderBy(x => x.Name);
            inspectorList.ItemsSource = App.myGlobals.inspectorList.OrderBy(x => x.Name);
            // Service points are listed by the city of their address; carriers are listed by
            // carrier type.
            servicePointList.ItemsSource = App.myGlobals.servicePointList.OrderBy(x => x.FullAddress.City);
            carrierList.ItemsSource = App.myGlobals.carrierList.OrderBy(x => x.CarrierType);
            countryList.ItemsSource = App.myGlobals.ExportCountryList;
            // Runs after the inspection is current, so the grain combo boxes can be filled for it
            // before Page_Loaded restores the selection.
            PopulateGrainComboBoxes();

            // The constructor restores a saved Movement only when it is one of these four strings.
            // Any other value leaves the list unselected.
            movementList.Items.Add("Local");
            movementList.Items.Add("Export");
            movementList.Items.Add("In");
            movementList.Items.Add("Out");
            // CreateOdorPopup maps these names, lowercased, to the codes 0 to 3. Renaming an item
            // here breaks that mapping.
            OdorComboBox.Items.Add("None");
            OdorComboBox.Items.Add("Sour");
            OdorComboBox.Items.Add("Musty");
            OdorComboBox.Items.Add("Commercially Objectionable Foreign Odor");
            odorComboBoxYesNo.Items.Add("Yes");
            odorComboBoxYesNo.Items.Add("No");
            StarlinkComboBox.Items.Add("Single");
            StarlinkComboBox.Items.Add("Double");
            StarlinkComboBox.Items.Add("Triple");
            PosNegComboBox.Items.Add("Positive");
            PosNegComboBox.Items.Add("Negative");
            // Choices for the aflatoxin isomer popup and the units popup that goes with it.
            RadComboBoxIsomer.Items.Add("B1");
            RadComboBoxIsomer.Items.Add("B2");
            RadComboBoxIsomer.Items.Add("G1");
            RadComboBoxIsomer.Items.Add("G2");
            RadComboBoxMGKG.Items.Add("mg/kg");
            RadComboBoxMGKG.Items.Add("µg/kg");
            // RadWeightSelectionPopup_KeyDown picks these by index for F8, F9, F11 and F12.
            WeightComboBox.Items.Add("AMA Weights (F8)");
            WeightComboBox.Items.Add("Weights X (F9)");
            WeightComboBox.Items.Add("Weights Y (F11)");
            WeightComboBox.Items.Add("Weights 1 and 2 (F12)");
            // Kit names come from the aflatoxin remark list, with blank names dropped and each
            // name listed once, sorted. For example, kits "B", "A", "B" and "" give "A", "B".
            KitComboBox.ItemsSource = App.myGlobals.aflatoxinRemarksList.Where(x => !string.IsNullOrWhiteSpace(x.TestKit)).Select(x => x.TestKit).Distinct().OrderBy(x => x).ToList();

            // Both fee grids use the custom keyboard provider in place of the grid's default key
            // handling.
            UnofficialFeesGrid.KeyboardCommandProvider = new CustomKeyboardProvider(UnofficialFeesGrid);
            FeesGrid.KeyboardCommandProvider = new CustomKeyboardProvider(FeesGrid);

            // Unofficial certificates are goldenrod, carry an unofficial grade and take their fees
            // from the unofficial fee list.
            if (certType.Contains("Unofficial"))
            {
                certColorBar.Background = (Brush)new BrushConverter().ConvertFrom("#f5d22e");
                certColorLabel.Text = "Goldenrod Certificate";
                // Only fee definitions of type "Unofficial" can be picked in the unofficial fees
                // popup that this list feeds.
                unofficialFeeList = App.myGlobals.feeList.Where(x => x.Type == "Unofficial").ToList();
                PopulateUnofficialFeesGrid();
            }
            else
            {
                // Official certificates hide the unofficial fee button and the fee total.
                UnofficialFeesBtn.Visibility = Visibility.Collapsed;
                FeeTotalLbl.Visibility = Visibility.Collapsed;
            }
            // A type such as "Unofficial Submitted" gets the goldenrod bar and the fee button
            // above but not the unofficial grade box, because this test needs the exact name.
            if (certType != "Unofficial")
            {
                UnofficialGradeComboBox.Visibility = Visibility.Collapsed;
            }

            // Only a never-saved inspection in edit mode is treated as a fresh entry. Correction
            // and reinspection clones also have id 0 but go to the else branch, so their copied
            // fields show.
            if (inspection.InspectionId == 0 && mode.ToLower() == "edit")
            {
                // A new entry starts as an original inspection of one lot, serviced now.
                if (inspection.PurposeCode == null)
                {
                    inspection.PurposeCode = "Original";
                }
                if (inspection.InspectionType == null)
                {
                    inspection.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.Type == "Original").FirstOrDefault();
                }
                // A fresh entry defaults to serviced today, a quantity of 1 and the user fee
                // ticked.
                DateOfService.SelectedValue = DateTime.Now;
                Quantity.Text = "1";
                BoolUserFee.IsChecked = true;
            }
            else
            {
                // The fields that Page_Loaded does not restore are filled here. The carrier and the
                // sample method go first because their handlers set the sampling check boxes that
                // are then restored from the inspection.
                Identification.Text = inspection.Identification;
                DateOfSample.SelectedValue = inspection.DateOfSample;
                DateOfService.SelectedValue = inspection.DateOfService;
                consigneeList.SelectedValue = inspection.ConsigneeId;
                inspectorList.SelectedValue = inspection.InspectorId;
                servicePointList.SelectedValue = inspection.ServicePointId;
                // Without a company carrier sample method, the carrier and sample method lists
                // keep no selection.
                if (inspection.CompanyCarrierSampleMethod != null)
                {
                    carrierList.SelectedValue = inspection.CompanyCarrierSampleMethod.GrainCarrierId;
                    SampleMethodComboBox.SelectedValue = inspection.CompanyCarrierSampleMethod.SampleMethodId;
                }
                if (inspection.Movement != null && movementList.Items.Contains(inspection.Movement))
                {
                    movementList.SelectedItem = inspection.Movement;
                }
                BoolTop.IsChecked = inspection.BoolTop == true;
                // The click handler is run with null arguments so that whatever it sets from the
                // box state follows the restored value, as it would after a user click.
                BoolTop_Click(null, null);
                if (inspection.SampleDepth != null)
                {
                    SampleDepth.Text = inspection.SampleDepth.ToString();
                }
                BoolUserFee.IsChecked = inspection.BoolUserFee == true;
                BoolStowageExam.IsChecked = inspection.BoolStowageExam == true;
                BoolDelivery.IsChecked = inspection.BoolDelivery == true;
                BoolComposite.IsChecked = inspection.BoolComposite == true;
                FreeInspectionCheckbox.IsChecked = inspection.BoolFree;
                // A missing quantity shows as "1", the same default Button_Save uses when the box
                // does not parse.
                Quantity.Text = inspection.Quantity == null ? "1" : inspection.Quantity.ToString();
                Remarks.Text = inspection.Remarks;
                // Setting the box in code must not grade the still empty factor panel.
                ForceToSampleGradeCheckbox.Checked -= ForceToSampleGradeCheckbox_Checked;
                ForceToSampleGradeCheckbox.IsChecked = inspection.BoolForceToSampleGrade == true;
                ForceToSampleGradeCheckbox.Checked += ForceToSampleGradeCheckbox_Checked;
                // BoolBasis can be null, which leaves the basis radio button unchecked.
                BasisRadioBtn.IsChecked = inspection.BoolBasis;
                // The fee grid lists the line items of every invoice of the inspection as one flat
                // list.
                FeesGrid.ItemsSource = inspection.Invoices.SelectMany(x => x.InvoiceLineItems).ToList();
            }

            // Edit and delete start hidden. View mode shows Edit, and edit mode shows Delete only
            // for an inspection that already exists.
            EditBtn.Visibility = Visibility.Collapsed;
            deleteBtn.Visibility = Visibility.Collapsed;
            // Any mode other than view, correct or reinspect falls to the data entry banner,
            // including "edit" in any letter case.
            switch (mode.ToLower())
            {
                case "view":
                    TitleBanner.Text = "Proofing - " + certType + " Certificate";
                    EditBtn.Visibility = Visibility.Visible;
                    SaveBtn.Visibility = Visibility.Collapsed;
                    ClearBtn.Visibility = Visibility.Collapsed;
                    // Proofing shows the certificate read-only: save and clear are hidden and the
                    // fields are made uneditable.
                    ChangeEditable(false);
                    break;
                case "correct":
                    TitleBanner.Text = "Correct - " + certType + " Certificate";
                    break;
                case "reinspect":
                    TitleBanner.Text = "Reinspect - " + certType + " Certificate";
                    break;
                default:
                    TitleBanner.Text = "Data Entry - " + certType + " Certificate";
                    if (inspection.InspectionId != 0)
                    {
                        deleteBtn.Visibility = Visibility.Visible;
                    }
                    break;
            }
        }

        #region Page
        private void Page_Unloaded(object sender, RoutedEventArgs e)
        {
            // Page_Loaded attaches OnNavigating to the hosting frame every time the page loads,
            // so it is detached again when the page leaves the frame.
            NavigationService service = NavigationService ?? mainWindow.ContentFrame.NavigationService;
            if (service != null)
            {
                service.Navigating -= OnNavigating;
            }
            // Marks the page as not loaded, so the next load can be told apart from a page still
            // on screen.
            isLoaded = false;
        }
        #endregion

        #region Save
        /// <summary>
        /// Copies the entered certificate onto App.myGlobals.currentInspection and puts it on the
        /// upload thread's save queue. The upload thread then saves the inspection, its factors,
        /// its remarks and its invoice. Alt+S comes here too, so a hidden or disabled Save button
        /// (view mode, or a DON result still without its statement) saves nothing.
        /// </summary>
        private void Button_Save(object sender, RoutedEventArgs e)
        {
            // A hidden or disabled Save button means saving is not allowed now, and the Alt+S
            // shortcut must obey it too.
            if (SaveBtn.Visibility != Visibility.Visible || !SaveBtn.IsEnabled)
            {
                return;
            }

            Inspection ins = App.myGlobals.currentInspection;
            // The grain code is matched in upper case against the abbreviation list. An unknown
            // code gives null, which the check below reports as missing.
            ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == grainCode.Text.ToUpper()).FirstOrDefault();

            // Each missing field adds one line. A blank pan ticket plus no service point gives
            // "Please enter:\r\nPan Ticket Number\r\nService Point\r\n", and nothing is saved.
            string missing = "";
            if (string.IsNullOrWhiteSpace(PanTicketNum.Text))
                missing += "Pan Ticket Number\r\n";
            if (companyList.SelectedItem == null)
                missing += "Applicant\r\n";
            if (locationList.SelectedItem == null)
                missing += "Location\r\n";
            if (DateOfSample.SelectedDate == null)
                missing += "Date of Sample\r\n";
            if (acc == null)
                missing += "Grain Code\r\n";
            // The inspector is required only while the inspector list is shown.
            if (inspectorList.Visibility == Visibility.Visible && inspectorList.SelectedItem == null)
                missing += "Inspector\r\n";
            if (DateOfService.SelectedDate == null)
                missing += "Date of Service\r\n";
            if (servicePointList.SelectedItem == null)
                missing += "Service Point\r\n";
            if (missing != "")
            {
                RadWindow.Alert(new DialogParameters
                {
                    Header = "Certificate Not Saved",
                    Content = "Please enter:\r\n" + missing,
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
                return;
            }

            // A correction is either the "correct" mode or any pan ticket containing "cx" in any
            // case, such as "Cx12345" reopened in edit mode. Each correction must state its reason
            // before it is saved.
            bool isCorrection = mode.ToLower() == "correct" || PanTicketNum.Text.ToLower().Contains("cx");
            if (isCorrection && string.IsNullOrWhiteSpace(CorrectionDueToTxt.Text))
            {
                // The alert's Closed callback, correctionDueToAlertClosed, runs after the user
                // dismisses it.
                RadWindow.Alert(new DialogParameters
                {
                    Header = "Certificate Not Saved",
                    Content = "Please enter what the correction is due to.",
                    Closed = correctionDueToAlertClosed,
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
                return;
            }

            // The grade, the results and the remarks are brought up to date before they are read.
            try
            {
                // CalculateGrade rebuilds factorValues, the calculator results and the remarks
                // that the code below reads. A failure is logged and shown, and nothing is written
                // onto the inspection or queued.
                CalculateGrade();
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Certificate.Button_Save: grade calculation failed: " + ex.ToString());
                RadWindow.Alert(new DialogParameters
                {
                    Header = "Certificate Not Saved",
                    Content = "The grade could not be calculated: " + ex.Message,
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
                return;
            }

            // Applicant, location and service point were checked above, so these casts have a
            // selection. Inspector and consignee are optional, so `as` gives null and null ids.
            CustomerConfig customer = (CustomerConfig)companyList.SelectedItem;
            CustomerConfig location = (CustomerConfig)locationList.SelectedItem;
            ServicePoint servicePoint = (ServicePoint)servicePointList.SelectedItem;
            Inspector inspector = inspectorList.SelectedItem as Inspector;
            Consignee consignee = consigneeList.SelectedItem as Consignee;

            ins.PanTicketNumber = PanTicketNum.Text;
            ins.CustomerConfig = customer;
            ins.CustomerConfigId = customer.CustomerConfigId;
            ins.CustomerConfigLocation = location;
            ins.CustomerConfigLocationId = location.CustomerConfigId;
            ins.DateOfSample = DateOfSample.SelectedDate;
            ins.DateOfService = DateOfService.SelectedDate;
            ins.PermitNumber = PermitNumber.Text;
            ins.Identification = Identification.Text;
            ins.Consignee = consignee;
            ins.ConsigneeId = consignee == null ? (int?)null : consignee.ConsigneeId;
            ins.Inspector = inspector;
            ins.InspectorId = inspector == null ? (int?)null : inspector.InspectorId;
            ins.ServicePoint = servicePoint;
            ins.ServicePointId = servicePoint.ServicePointId;
            ins.ACCAbbreviation = acc;
            ins.ACCAbbreviationId = acc.ACCAbbreviationId;
            ins.InspectionCompanyConfig = App.myGlobals.currentCompanyConfig;
            ins.InspectionCompanyConfigId = App.myGlobals.currentCompanyConfig.InspectionCompanyConfigId;
            // The id is copied from the certificate type object the inspection already holds, so
            // the two stay in step.
            ins.CertificateTypeServiceTypeId = ins.CertificateTypeServiceType.CertificateTypeServiceTypeId;
            // Inspections that never got a type or purpose are saved as originals. An existing
            // EnteredBy is kept, so the user who first entered the inspection stays recorded.
            if (ins.InspectionType == null)
            {
                ins.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.Type == "Original").FirstOrDefault();
            }
            if (ins.InspectionType != null)
            {
                ins.InspectionTypeId = ins.InspectionType.InspectionTypeId;
            }
            if (ins.PurposeCode == null)
            {
                ins.PurposeCode = "Original";
            }
            if (ins.EnteredBy == null)
            {
                ins.EnteredBy = App.myGlobals.currentUser.UserName;
            }

            double bushels;
            // Bushels are stored only while the carrier input is shown and its text parses. For
            // example "1200.5" gives 1200.5, and "" or a hidden box gives null.
            ins.Bushels = CarrierInput.Visibility == Visibility.Visible && double.TryParse(CarrierInput.Text, out bushels) ? bushels : (double?)null;
            int depth;
            ins.BoolTop = BoolTop.IsChecked == true;
            // The depth is kept only for a top sample. Unticking top clears it to null even when
            // the depth box still has text.
            ins.SampleDepth = BoolTop.IsChecked == true && int.TryParse(SampleDepth.Text, out depth) ? depth : (int?)null;
            // Hidden boxes save as false, not as their leftover checked state.
            ins.BoolUserFee = BoolUserFee.Visibility == Visibility.Visible && BoolUserFee.IsChecked == true;
            // A hidden movement list means the carrier or sample method already set the movement.
            if (movementList.Visibility == Visibility.Visible)
            {
                ins.Movement = movementList.SelectedItem as string;
            }
            ins.BoolBottomNotSampled = BoolBottomSampled.Visibility == Visibility.Visible && BoolBottomSampled.IsChecked == true;
            // Stowage keeps three states: null while the box is hidden, otherwise the box's own
            // checked value.
            ins.BoolStowageExam = BoolStowageExam.Visibility == Visibility.Visible ? BoolStowageExam.IsChecked : null;
            ins.BoolDelivery = BoolDelivery.IsChecked == true;
            ins.BoolComposite = BoolComposite.IsChecked == true;
            ins.BoolFree = FreeInspectionCheckbox.IsChecked == true;
            ins.BoolForceToSampleGrade = ForceToSampleGradeCheckbox.IsChecked == true;
            ins.BoolSpecified = specifiedCheckBox.IsChecked == true;
            if (SyradexBlackLightLabel.Visibility == Visibility.Visible)
            {
                // Positive wins over negative. Neither box ticked gives null, so "not tested"
                // differs from "negative"; with the black light label hidden it is always null.
                ins.BoolBlackLight = SyradexBlackLightPositiveCheckbox.IsChecked == true ? true : SyradexBlackLightNegativeCheckbox.IsChecked == true ? false : (bool?)null;
            }
            else
            {
                ins.BoolBlackLight = null;
            }
            int quantity;
            // A quantity that does not parse, such as "" or "abc", is saved as 1.
            ins.Quantity = int.TryParse(Quantity.Text, out quantity) ? quantity : 1;
            // The export country is saved only while the country list is shown and has a
            // selection.
            ins.ExportCountryId = countryList.Visibility == Visibility.Visible && countryList.SelectedValue != null ? Convert.ToInt32(countryList.SelectedValue) : (int?)null;

            // The correction and reinspection fields are written only while their panel is shown.
            // Otherwise the values copied from the printed inspection stay.
            if (CorrectionReinspectionPanel.Visibility == Visibility.Visible)
            {
                ins.OldCertificateNumber = PreviousNumberTxt.Text;
                ins.DateOfOldCert = PreviousDatePicker.SelectedDate;
                ins.CorrectionDueTo = CorrectionDueToTxt.Text;
                ins.BoolCxCharge = CorrectionChargeCheckBox.IsChecked == true;
                ins.BoolRxAllOther = AllOtherResultsCheckBox.IsChecked == true;
                ins.BoolSurrendered = SurrenderedCheckBox.IsChecked == true;
                ins.BoolBasis = BasisRadioBtn.IsChecked == true;
            }

            // GrainGrade holds the grade that fees and the "or better" popup read; GradeText is the
            // grade and kind line printed on the certificate.
            if (certType == "Unofficial" && UnofficialGradeComboBox.SelectedValue != null)
            {
                ins.GrainGrade = UnofficialGradeComboBox.SelectedValue.ToString();
            }
            else if (isOrBetter && !string.IsNullOrWhiteSpace(gradeTextDesignation))
            {
                ins.GrainGrade = gradeTextDesignation;
            }
            else if (calculate != null && calculate.gradeData != null)
            {
                ins.GrainGrade = calculate.gradeData.Grade;
            }
            ins.GradeText = GrainGrade.Text;
            ins.Remarks = Remarks.Text;

            #region Factors
            // One factor row per filled box. Rows already saved for the inspection are updated in
            // place so they keep their ids; stones give two rows, one per unit.
            List<InspectionFactorData> factorDatas = new List<InspectionFactorData>();
            // Slots are numbered 1 to 18, matching the names TextBoxN and UnitLblN in the factor
            // panel.
            for (int i = 1; i <= 18; i++)
            {
                TextBox box = (TextBox)FactorsPanel.FindName("TextBox" + i);
                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + i);
                // Empty boxes and slots with no factor mapped give no row. A factor cleared by the
                // user therefore ends up removed further down.
                if (string.IsNullOrWhiteSpace(box.Text) || !factor_textbox_Dictionary.ContainsKey(i))
                {
                    continue;
                }
                long factorId = factor_textbox_Dictionary[i];
                // The calculator can return more than one row for a factor (stones gives one per
                // unit), so all of its rows for this factor are taken.
                List<InspectionFactorData> calculated = calculate == null ? new List<InspectionFactorData>() : calculate.FactorDataList.Where(x => x.FactorId == factorId).ToList();
                // A factor the calculator returned nothing for still gets one row from what was
                // entered. For example, box "12.5" with no factorValues entry saves Value 12.5 and
                // DisplayValue "12.5"; text that does not parse saves 0.
                if (calculated.Count == 0)
                {
                    double boxValue;
                    InspectionFactorData entered = new InspectionFactorData();
                    entered.Value = factorValues.ContainsKey(factorId) ? factorValues[factorId] : double.TryParse(box.Text, out boxValue) ? boxValue : 0;
                    entered.DisplayValue = box.Text;
                    entered.Units = unit.Text;
                    calculated.Add(entered);
                }
                foreach (InspectionFactorData result in calculated)
                {
                    // Stones rows keep the unit the calculator gave them; every other factor takes
                    // the unit shown beside its box.
                    string units = factorId == (long)FactorValueId.Stones && result.Units != null ? result.Units : unit.Text;
                    // An existing row of the same factor, and for stones the same unit, is reused
                    // so it keeps its id. Rows already taken in this pass are skipped, so two
                    // stones rows never land on the same saved row.
                    InspectionFactorData ifd = ins.InspectionFactorDatas.Where(x => x.FactorId == factorId && (factorId != (long)FactorValueId.Stones || x.Units == units) && !factorDatas.Contains(x)).FirstOrDefault();
                    if (ifd == null)
                    {
                        ifd = new InspectionFactorData();
                    }
                    ifd.Factor = App.myGlobals.factorList.Where(x => x.FactorId == factorId).FirstOrDefault();
                    ifd.FactorId = factorId;
                    ifd.DisplayOrder = i;
                    // Stones take the calculator's per-unit value; other factors prefer the graded
                    // value in factorValues over the calculator row.
                    ifd.Value = factorValues.ContainsKey(factorId) && factorId != (long)FactorValueId.Stones ? factorValues[factorId] : result.Value;
                    ifd.DisplayValue = factorId == (long)FactorValueId.Stones ? result.DisplayValue : box.Text;
                    ifd.Units = units;
                    ifd.Precision = result.Precision;
                    ifd.CertificateText = result.CertificateText;
                    // A slot marked for reinspection flags its row.
                    ifd.IsReinspected = reinspectedItems.Contains(i);
                    // The kind follows the commodity's required, optional and extra lists. A
                    // factor in none of them is saved as "UserDefined".
                    if (reqFactors != null && reqFactors.Contains(factorId))
                        ifd.DisplayType = "Required";
                    else if (optFactors != null && optFactors.Contains(factorId))
                        ifd.DisplayType = "Optional";
                    else if (xtraFactors != null && xtraFactors.Contains(factorId))
                        ifd.DisplayType = "Extra";
                    else
                        ifd.DisplayType = "UserDefined";

                    // Some factors replace the generic certificate text with the statement built
                    // in their own popup and add that popup's extra values.
                    switch (factorId)
                    {
                        case 10:    // aflatoxin
                            ifd.AflaFormatText = lastAflatoxinRemark;
                            ifd.IDWValue = IDWValueAFLA;
                            break;
                        case 159:   // DON
                            ifd.CertificateText = txtBoxDON;
                            ifd.IDWValue = IDWValueDON;
                            break;
                        case 216:   // fumonisin
                            ifd.CertificateText = ActualFUMRemarkTxtBlock.Text;
                            ifd.IDWValue = FumonisinIDWValue;
                            ifd.DisplayValue = FumonisinDisplayValue;
                            break;
                        case 255:   // insect-damaged kernels
                            decimal stage;
                            // Stage values, or grams, that do not parse are stored as null.
                            ifd.Stage1Value = decimal.TryParse(txtBoxStage1, out stage) ? stage : (decimal?)null;
                            ifd.Stage2Value = decimal.TryParse(txtBoxStage2, out stage) ? stage : (decimal?)null;
                            ifd.Grams = decimal.TryParse(txtBoxWeight, out stage) ? stage : (decimal?)null;
                            // A stage 2 text means the two-stage statement; without one, the
                            // single-stage statement is used.
                            ifd.CertificateText = string.IsNullOrEmpty(txtBoxStage2) ? txtBoxIDK1 : txtBoxIDK2;
                            break;
                        case 348:   // odor keeps its code, the box shows the odor name
                            ifd.DisplayValue = odorTextValue ?? box.Text;
                            break;
                        case 350:   // oil
                        case 390:   // protein
                        case 522:   // starch
                            decimal moisture;
                            ifd.CertificateText = factorId == 350 ? AsisOilCertText : factorId == 390 ? AsisProteinCertText : AsisStarchCertText;
                            // The specified moisture is stored only when the specified box is
                            // ticked and its text parses.
                            ifd.MoistureSpecified = specifiedCheckBox.IsChecked == true && decimal.TryParse(SpecifiedTextBox.Text, out moisture) ? moisture : (decimal?)null;
                            break;
                        case 614:   // zearalenone: the chosen statement, or the loaded one
                            // When all four zearalenone statements were built, the checked radio
                            // button picks one, and the fourth is used when none of the first
                            // three is checked. Otherwise the statement loaded with the inspection
                            // is kept.
                            if (txtBoxZEAR1 != "" && txtBoxZEAR2 != "" && txtBoxZEAR3 != "" && txtBoxZEAR4 != "")
                            {
                                ifd.CertificateText = ZEAR1RadioBtn.IsChecked == true ? txtBoxZEAR1 : ZEAR2RadioBtn.IsChecked == true ? txtBoxZEAR2 : ZEAR3RadioBtn.IsChecked == true ? txtBoxZEAR3 : txtBoxZEAR4;
                                ifd.IDWValue = ZEAR1RadioBtn.IsChecked == true ? IDWValueZEAR1 : ZEAR2RadioBtn.IsChecked == true ? IDWValueZEAR2 : ZEAR3RadioBtn.IsChecked == true ? IDWValueZEAR3 : IDWValueZEAR4;
                            }
                            else
                            {
                                ifd.CertificateText = txtBoxZearCertText;
                                ifd.IDWValue = ZearIDWValue;
                            }
                            break;
                    }
                    factorDatas.Add(ifd);
                }
            }
            // Saved rows not reused in this pass are removed from the inspection. ToList takes a
            // copy, so the collection can be changed while the loop runs.
            foreach (InspectionFactorData old in ins.InspectionFactorDatas.Where(x => !factorDatas.Contains(x)).ToList())
            {
                ins.InspectionFactorDatas.Remove(old);
            }
            // Each row gets its back reference to the inspection it is saved under.
            foreach (InspectionFactorData ifd in factorDatas)
            {
                ins.InspectionFactorDatas.Add(ifd);
                ifd.Inspection = ins;
            }
            #endregion

            #region Remarks
            // The statements of aflatoxin, DON, fumonisin, zearalenone and odor are kept under
            // their factor, which prints them with the results; everything else in the automatic
            // remarks is kept as one general remark.
            List<InspectionRemarksSpecialGrades> remarks = new List<InspectionRemarksSpecialGrades>();
            // One statement is kept for each of aflatoxin, DON, fumonisin and zearalenone: the
            // first row of each factor, so stones-style duplicates do not repeat the statement.
            foreach (InspectionFactorData ifd in factorDatas.Where(x => x.FactorId == 10 || x.FactorId == 159 || x.FactorId == 216 || x.FactorId == 614).GroupBy(x => x.FactorId).Select(x => x.First()))
            {
                // Aflatoxin keeps its statement in AflaFormatText; the other three keep it in
                // CertificateText.
                string statement = ifd.FactorId == 10 ? ifd.AflaFormatText : ifd.CertificateText;
                if (!string.IsNullOrWhiteSpace(statement))
                {
                    remarks.Add(new InspectionRemarksSpecialGrades { FactorId = ifd.FactorId, Remarks = statement.Trim(), Value = Convert.ToDecimal(ifd.Value) });
                }
            }
            // The odor remark is written only when an odor row exists. No odor name, or "None", is
            // saved as "ODOR - OK".
            if (factorDatas.Any(x => x.FactorId == (long)FactorValueId.Odor))
            {
                string odor = OdorComboBox.Text == null || OdorComboBox.Text == "None" ? "ODOR - OK" : OdorComboBox.Text;
                remarks.Add(new InspectionRemarksSpecialGrades { FactorId = (long)FactorValueId.Odor, Remarks = odor, OdorYesNo = odorComboBoxYesNoLblSelectedPublic });
            }
            // Every factor statement is cut out of the automatic remarks and the rest is trimmed.
            // For example, "A. B." with the statement "A." leaves "B.", saved as the general
            // remark.
            string generalRemarks = AutoRemarks.Text;
            foreach (InspectionRemarksSpecialGrades r in remarks)
            {
                generalRemarks = generalRemarks.Replace(r.Remarks, "");
            }
            if (!string.IsNullOrWhiteSpace(generalRemarks))
            {
                remarks.Add(new InspectionRemarksSpecialGrades { Remarks = generalRemarks.Trim(), SpecialGrades = SpecialGradeList.Count > 0 ? string.Join(", ", SpecialGradeList) : null });
            }
            // Remark rows are rebuilt each time rather than reused by id, unlike the factor rows
            // above.
            ins.InspectionRemarksSpecialGrades.Clear();
            foreach (InspectionRemarksSpecialGrades r in remarks)
            {
                ins.InspectionRemarksSpecialGrades.Add(r);
                r.Inspection = ins;
            }
            #endregion

            #region Unofficial fees
            // Fees picked in the unofficial fees popup become the inspection's invoice, which the
            // upload thread saves as it stands.
            if (selectedUnofficialFeesList.Count > 0)
            {
                // The invoice bills the selected applicant at the selected service point.
                Invoice invoice = new Invoice();
                invoice.CustomerId = customer.CustomerId;
                invoice.ServicePointId = servicePoint.ServicePointId;
                invoice.DateOfPost = DateTime.Now;
                decimal total = 0;
                foreach (UnofficialFees fee in selectedUnofficialFeesList)
                {
                    InvoiceLineItem lineItem = new InvoiceLineItem();
                    lineItem.ACCAbbreviationId = acc.ACCAbbreviationId;
                    lineItem.BoolUserFee = false;
                    lineItem.Date = DateTime.Now;
                    lineItem.Name = fee.feeDefinition.FeeName;
                    lineItem.Description = fee.feeDefinition.FeeName;
                    lineItem.FeeDefinitionId = fee.feeDefinition.FeeDefinitionId;
                    lineItem.Identification = ins.Identification;
                    lineItem.Price = (decimal)fee.feeDefinition.Amount;
                    lineItem.Quantity = fee.quantity;
                    // Each line's total is price times quantity; for example 25.00 × 3 gives
                    // 75.00. The invoice total is the sum of all lines.
                    lineItem.TotalAmount = lineItem.Price * lineItem.Quantity;
                    lineItem.Units = fee.feeDefinition.Units;
                    invoice.InvoiceLineItems.Add(lineItem);
                    lineItem.Invoice = invoice;
                    total += lineItem.TotalAmount;
                }
                invoice.InvoiceTotal = total;
                ins.Invoices = null;
                ins.Invoices.Add(invoice);
            }
            #endregion

            // The save happens later on the upload thread, which reads this same inspection
            // object. The page does not wait for it before going home.
            App.myGlobals.BRIROTORMainWindow.uploadData.saveQueue.Enqueue(ins);
            App.myGlobals.BRIROTORMainWindow.UpdateUploadStatus("Saving...");

            // Re-enables the data entry panel that OpenPrintedTicket disabled while a correction
            // or reinspection was open.
            App.myGlobals.BRIROTORMainWindow.DataEntryPanel.IsEnabled = true;
            App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
        }
        #endregion

        #region Correction and Reinspection
        private void CorrectBtn_Click(object sender, RoutedEventArgs e)
        {
            OpenPrintedTicket("correct", "corrected");
        }

        private void ReInspectBtn_Click(object sender, RoutedEventArgs e)
        {
            OpenPrintedTicket("reinspect", "reinspected");
        }

        /// <summary>
        /// Opens a correction or reinspection of the printed inspection under the entered pan ticket,
        /// letting the user pick one when the ticket is duplicated.
        /// </summary>
        private void OpenPrintedTicket(string copyMode, string verb)
        {
            // Any open correction or reinspection popup is closed before the lookup.
            if (rxcxPopup != null)
            {
                rxcxPopup.Close();
            }
            List<Inspection> inspectionByPanTicket = new List<Inspection>();
            try
            {
                // The search uses the pan ticket box, the company, the lowercased certificate type
                // and the session. Any exception from the call is reported as a lost connection
                // and nothing opens.
                inspectionByPanTicket = App.WCFClient.GetListOfInspectionsByPanTicket(PanTicketNum.Text, App.myGlobals.currentCompanyConfig.InspectionCompanyId, certType.ToLower(), App.myGlobals.session.ActiveSessionId);
            }
            catch
            {
                RadWindow.Alert(new DialogParameters
                {
                    Content = "Network connection was lost -- this Pan Ticket Number could not be " + verb + ".",
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner
                });
                return;
            }
            // The constructor reads the certificate type from each inspection, so inspections
            // returned without that object get it from the local list by id.
            foreach (Inspection insp in inspectionByPanTicket)
            {
                if (insp.CertificateTypeServiceType == null)
                {
                    insp.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == insp.CertificateTypeServiceTypeId).FirstOrDefault();
                }
            }
            Inspection inspToShow = null;
            // With several matches the user picks one in a modal grid. ShowDialog blocks until the
            // popup closes, after which the pick is read from selectedInspectionFromDuplicates.
            if (inspectionByPanTicket.Count > 1)
            {
                DuplicateGrid.ItemsSource = inspectionByPanTicket;
                duplicatepopupOpen = true;
                duplicatePopup = new RadWindow();
                duplicatePopup.SizeChanged += GridHeightHackDPTN;
                duplicatePopup.Height = 650;
                duplicatePopup.Header = "Duplicate Pan Ticket Numbers";
                RadDuplicatePopup.Visibility = Visibility.Visible;
                duplicatePopup.Content = RadDuplicatePopup;
                duplicatePopup.Owner = App.myGlobals.BRIROTORMainWindow;
                duplicatePopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
                duplicatePopup.Closed += duplicatePopup_Closed;
                duplicatePopup.ShowDialog();
                inspToShow = selectedInspectionFromDuplicates;
            }
            else
            {
                // One match is used directly. No match gives null, and the method ends with no
                // message.
                inspToShow = inspectionByPanTicket.FirstOrDefault();
            }
            if (inspToShow != null)
            {
                // Only a printed inspection can be corrected or reinspected; an unprinted one gets
                // an alert instead.
                if (inspToShow.BoolPrinted == true)
                {
                    Certificate copy = new Certificate(inspToShow, copyMode, mainWindow);
                    mainWindow.DataEntryCert = copy;
                    // The data entry panel stays disabled until Button_Save enables it again.
                    mainWindow.DataEntryPanel.IsEnabled = false;
                    mainWindow.ContentFrame.Navigate(copy);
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
        }

        private void duplicatePopup_Closed(object sender, WindowClosedEventArgs e)
        {
            // Frees the panel for the next duplicate popup.
            duplicatePopup.Content = null;
        }

        /// <summary>
        /// CalculateGrade calls the surrendered handlers with a null sender only to bring the
        /// message text up to date, and appends the message itself, so that call leaves the
        /// remarks as they are.
        /// </summary>
        private void SurrenderedCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            // The other branch covers every inspection that is not a correction, including a
            // reinspection.
            App.myGlobals.currentInspection.BoolSurrendered = true;
            string remarks = AutoRemarks.Text;
            if (mode.ToLower() == "correct" || PanTicketNum.Text.ToLower().Contains("cx"))
                CorrectionDueToTextChanged();
            else
                ReinspectionTextChanged();
            if (sender == null)
                AutoRemarks.Text = remarks;
        }

        private void SurrenderedCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            App.myGlobals.currentInspection.BoolSurrendered = false;
            string remarks = AutoRemarks.Text;
            if (mode.ToLower() == "correct" || PanTicketNum.Text.ToLower().Contains("cx"))
                CorrectionDueToTextChanged();
            else
                ReinspectionTextChanged();
            if (sender == null)
                AutoRemarks.Text = remarks;
        }

        private void AllOtherResultsCheckBox_Checked(object sender, RoutedEventArgs e)
        {
            // Each reinspection control stores its value on the inspection and rebuilds the
            // reinspection remark.
            App.myGlobals.currentInspection.BoolRxAllOther = true;
            ReinspectionTextChanged();
        }

        private void AllOtherResultsCheckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            App.myGlobals.currentInspection.BoolRxAllOther = false;
            ReinspectionTextChanged();
        }

        private void BasisRadioBtn_Checked(object sender, RoutedEventArgs e)
        {
            App.myGlobals.currentInspection.BoolBasis = true;
            ReinspectionTextChanged();
        }

        private void ReProbeRadioBtn_Checked(object sender, RoutedEventArgs e)
        {
            // BoolBasis false stands for a reprobe.
            App.myGlobals.currentInspection.BoolBasis = false;
            ReinspectionTextChanged();
        }

        /// <summary>
        /// Rebuilds the reinspection remark from the basis, the factors marked red for
        /// reinspection, the "all other results" box and the superseded certificate, and puts it
        /// in place of the previous one in the automatic remarks.
        /// </summary>
        private void ReinspectionTextChanged()
        {
            // The old message is kept so its text can be found in the automatic remarks and
            // replaced.
            string previousMessage = reinspectionMessage;
            List<string> factors = new List<string>();
            // Reinspected slots are listed once each, in slot order, by their label text. Slots 3
            // and 1 labelled "TW" and "M" give "Factors reinspected: M, TW."
            foreach (long slot in reinspectedItems.Distinct().OrderBy(x => x))
            {
                TextBlock label = (TextBlock)FactorsPanel.FindName("Label" + slot);
                if (!string.IsNullOrWhiteSpace(label.Text))
                {
                    factors.Add(label.Text);
                }
            }

            string message = "";
            if (BasisRadioBtn.IsChecked == true)
            {
                // Basis and reprobe exclude each other, and with neither checked no basis sentence
                // is added.
                message += "Reinspection on the basis of the original sample. ";
            }
            else if (ReProbeRadioBtn.IsChecked == true)
            {
                message += "Reinspection on a new sample. ";
            }
            if (factors.Count > 0)
            {
                message += "Factors reinspected: " + string.Join(", ", factors) + ". ";
            }
            if (AllOtherResultsCheckBox.IsChecked == true)
            {
                message += "All other results are from the original inspection. ";
            }
            // The supersedes sentence needs a previous certificate number. The date is added in
            // MM/dd/yyyy form only when one is picked, and the sentence ends with whether the old
            // certificate was surrendered.
            if (!string.IsNullOrWhiteSpace(PreviousNumberTxt.Text))
            {
                message += "This certificate supersedes certificate No. " + PreviousNumberTxt.Text;
                if (PreviousDatePicker.SelectedDate != null)
                {
                    message += " dated " + PreviousDatePicker.SelectedDate.Value.ToString("MM/dd/yyyy");
                }
                message += ", which was " + (SurrenderedCheckBox.IsChecked == true ? "" : "not ") + "surrendered. ";
            }
            // Nothing selected gives "", otherwise the trimmed text plus a line break.
            reinspectionMessage = message == "" ? "" : message.Trim() + "\r\n";

            // If the previous message is still in the remarks it is replaced, so an empty new
            // message removes it. If it is gone, the new one is appended, but only for a
            // reinspection or an "rx" ticket.
            if (!string.IsNullOrEmpty(previousMessage) && AutoRemarks.Text.Contains(previousMessage))
            {
                AutoRemarks.Text = AutoRemarks.Text.Replace(previousMessage, reinspectionMessage);
            }
            else if (mode.ToLower() == "reinspect" || PanTicketNum.Text.ToLower().Contains("rx"))
            {
                AutoRemarks.Text += reinspectionMessage;
            }
        }

        /// <summary>
        /// Rebuilds the correction remark from the superseded certificate and the reason entered
        /// in CorrectionDueToTxt, keeps the reason on the inspection and puts the remark in place
        /// of the previous one in the automatic remarks.
        /// </summary>
        private void CorrectionDueToTextChanged()
        {
            string previousMessage = correctionMessage;
            // The reason is stored on the inspection at each change, not only at save.
            App.myGlobals.currentInspection.CorrectionDueTo = CorrectionDueToTxt.Text;

            string message = "";
            if (!string.IsNullOrWhiteSpace(PreviousNumberTxt.Text))
            {
                message += "This certificate supersedes certificate No. " + PreviousNumberTxt.Text;
                if (PreviousDatePicker.SelectedDate != null)
                {
                    message += " dated " + PreviousDatePicker.SelectedDate.Value.ToString("MM/dd/yyyy");
                }
                message += ", which was " + (SurrenderedCheckBox.IsChecked == true ? "" : "not ") + "surrendered. ";
            }
            if (!string.IsNullOrWhiteSpace(CorrectionDueToTxt.Text))
            {
                // Trailing periods are trimmed off the reason and one is added back. For example,
                // "wrong weight.." gives "Corrected due to wrong weight."
                message += "Corrected due to " + CorrectionDueToTxt.Text.Trim().TrimEnd('.') + ".";
            }
            correctionMessage = message == "" ? "" : message.Trim() + "\r\n";

            // As with reinspection, the old message is replaced if found. Otherwise the new one is
            // appended, only for a correction or a "cx" ticket.
            if (!string.IsNullOrEmpty(previousMessage) && AutoRemarks.Text.Contains(previousMessage))
            {
                AutoRemarks.Text = AutoRemarks.Text.Replace(previousMessage, correctionMessage);
            }
            else if (mode.ToLower() == "correct" || PanTicketNum.Text.ToLower().Contains("cx"))
            {
                AutoRemarks.Text += correctionMessage;
            }
        }
        #endregion

        #region Remarks and Factors
        /// <summary>
        /// The stowage sentence for the automatic remarks: examined or not examined while the
        /// stowage exam box is shown, nothing while it is hidden.
        /// </summary>
        private string StowageStatus()
        {
            if (BoolStowageExam.Visibility != Visibility.Visible)
            {
                return "";
            }
            if (BoolStowageExam.IsChecked == true)
            {
                return "Stowage area examined.";
            }
            return "Stowage area not examined.";
        }

        /// <summary>
        /// Puts the remark of a remark shortcut into the remarks box at the caret.
        /// </summary>
        private void CreateRemark(Shortcuts shortcut)
        {
            string remark = shortcut.Action;
            // The keyword is taken from the shortcut, or looked up by its id. A keyword with a
            // non-blank Remark replaces the shortcut's Action text.
            RemarkKeyword keyword = shortcut.RemarkKeyword ?? App.myGlobals.remarksShortcutList.Where(x => x.RemarkKeywordId == shortcut.RemarkKeywordId).FirstOrDefault();
            if (keyword != null && !string.IsNullOrWhiteSpace(keyword.Remark))
            {
                remark = keyword.Remark;
            }
            int caret = Remarks.CaretIndex;
            // A space separates the insert from a preceding non-space character. For example, "OK"
            // with the caret at 2 and remark "DRY" gives "OK DRY", caret at 6.
            string separator = caret > 0 && !char.IsWhiteSpace(Remarks.Text[caret - 1]) ? " " : "";
            Remarks.Text = Remarks.Text.Insert(caret, separator + remark);
            Remarks.CaretIndex = caret + separator.Length + remark.Length;
        }

        /// <summary>
        /// After a factor shortcut has placed ODOR (factor 348) in a box, asks for the odor and puts
        /// its code in the box: none 0, sour 1, musty 2, commercially objectionable foreign odor 3.
        /// </summary>
        private void CreateOdorPopup(TextBox txt, Shortcuts shortcut)
        {
            if (shortcut.FactorId != 348)   // ODOR factor Id = 348
            {
                return;
            }
            // The popup opens on "None", with the odor box focused for keyboard choice.
            OdorComboBox.Text = "None";
            OdorComboBox.IsTabStop = true;
            OdorComboBox.Focus();
            OdorComboBox.IsHighlighted = true;
            odorPopup = new RadWindow();
            odorPopup.Height = 144;
            odorPopup.VerticalAlignment = VerticalAlignment.Center;
            odorPopup.HorizontalAlignment = HorizontalAlignment.Center;
            odorPopup.Header = "Odor Selection";
            odorPopup.Margin = new Thickness(0);
            odorPopup.Width = 283;
            RadOdorPopup.Visibility = Visibility.Visible;
            odorPopup.Content = RadOdorPopup;
            odorPopup.Closed += odorPopup_Closed;
            odorPopup.Owner = App.myGlobals.BRIROTORMainWindow;
            odorPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // Blocks until the popup's close button closes it.
            odorPopup.ShowDialog();
            // With no odor selected the factor box keeps its text. A name outside the four cases
            // also leaves the text, but the box is still enabled.
            if (OdorComboBox.SelectedValue != null)
            {
                switch (OdorComboBox.Text.ToLower())
                {
                    case "sour":
                        txt.Text = "1";
                        break;
                    case "musty":
                        txt.Text = "2";
                        break;
                    case "commercially objectionable foreign odor":
                        txt.Text = "3";
                        break;
                    case "none":
                        txt.Text = "0";
                        break;
                }
                txt.IsEnabled = true;
                // Button_Save saves this code as the odor row's DisplayValue.
                odorTextValue = txt.Text;
            }
        }

        private void RadOdorPopupCloseBtn_Click(object sender, RoutedEventArgs e)
        {
            // The yes/no answer decides whether the odor is reported; the odor name is kept for
            // F11 to show again.
            odorYesNo = odorComboBoxYesNo.Text;
            odorComboBoxYesNoLblSelected.Text = odorComboBoxYesNo.Text;
            // The public copy is kept non-null because it is saved as the odor remark's OdorYesNo.
            odorComboBoxYesNoLblSelectedPublic = odorComboBoxYesNo.Text ?? "";
            odorRemarks = OdorComboBox.Text;
            odorPopup.Close();
        }

        /// <summary>
        /// Lays out the commodity factors that an opened inspection has no saved value for, in the
        /// slots their DisplayOrder names, as PutFactorsInBoxes does for a new grain selection.
        /// Slots and factors already filled from the inspection are left as they are.
        /// </summary>
        private void PutRemainingFactorsInBoxes(Inspection inspection)
        {
            // Only active factors of the inspection's grain code are considered.
            List<CommodityAnalyticalFactor> cafs = App.myGlobals.cafList.Where(x => x.ACCAbbreviationId == inspection.ACCAbbreviationId && x.IsActive).ToList();

            // The required, optional and extra lists are rebuilt from these factors. Button_Save
            // uses them to set each row's DisplayType.
            reqFactors = new List<long>();
            optFactors = new List<long>();
            xtraFactors = new List<long>();
            foreach (CommodityAnalyticalFactor c in cafs)
            {
                // The type is trimmed before comparing. A blank or unknown type puts the factor in
                // no list, so its box gets no coloured border.
                if (!String.IsNullOrWhiteSpace(c.Type))
                {
                    if (c.Type.Trim() == "Required")
                    { reqFactors.Add(c.FactorId); }
                    else if (c.Type.Trim() == "Optional")
                    { optFactors.Add(c.FactorId); }
                    else if (c.Type.Trim() == "Extra")
                    { xtraFactors.Add(c.FactorId); }
                }
            }

            foreach (CommodityAnalyticalFactor c in cafs)
            {
                // Factors without a display slot, slots already taken and factors already shown
                // are skipped, so saved values are never overwritten.
                if (c.DisplayOrder == null || factor_textbox_Dictionary.ContainsKey(c.DisplayOrder.Value) || factor_textbox_Dictionary.ContainsValue(c.FactorId))
                {
                    continue;
                }
                TextBox tb = (TextBox)FactorsPanel.FindName("TextBox" + c.DisplayOrder);
                TextBlock label = (TextBlock)FactorsPanel.FindName("Label" + c.DisplayOrder);
                TextBlock unit = (TextBlock)FactorsPanel.FindName("UnitLbl" + c.DisplayOrder);

                tb.IsEnabled = true;
                tb.KeyDown -= new KeyEventHandler(Page_KeyDown);
                // Clicking a unit or a label runs units_MouseDown or FactorLbl_MouseDown for that
                // slot.
                unit.MouseDown += new MouseButtonEventHandler(units_MouseDown);
                label.MouseDown += new MouseButtonEventHandler(FactorLbl_MouseDown);
                // This slot-to-factor map is what Button_Save and the IDK handlers use to find a
                // factor's box.
                factor_textbox_Dictionary.Add(c.DisplayOrder.Value, c.FactorId);

                // Required, optional and extra factors each get a different border colour, two
                // pixels thick.
                if (reqFactors.Contains(c.FactorId))
                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FFFFEA00"); }
                else if (optFactors.Contains(c.FactorId))
                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF99CC66"); }
                else if (xtraFactors.Contains(c.FactorId))
                { tb.BorderBrush = (Brush)new BrushConverter().ConvertFrom("#FF3399CC"); }
                tb.BorderThickness = new Thickness(2);

                // The label shows the factor abbreviation with the full name as its tooltip, and
                // the unit label shows the commodity's unit.
                label.Text = c.Factor.Abbreviation;
                label.ToolTip = c.Factor.Name;
                unit.Text = c.UnitsAbbreviation;
            }
        }

        private void exemptionChckBox_Checked(object sender, RoutedEventArgs e)
        {
            // Values outside the validation limits are now accepted, so the grade takes them in.
            // As in Page_Loaded, a value the calculator cannot grade does not stop the page.
            try
            {
                CalculateGrade();
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Certificate.exemptionChckBox_Checked: " + ex.ToString());
            }
        }

        private void exemptionChckBox_Unchecked(object sender, RoutedEventArgs e)
        {
            // Without the exemption the grade is taken again from the values the limits accept.
            try
            {
                CalculateGrade();
            }
            catch (Exception ex)
            {
                App.myGlobals.logger.LogError("Certificate.exemptionChckBox_Unchecked: " + ex.ToString());
            }
        }
        #endregion

        #region Insect-damaged kernels
        /// <summary>
        /// Typing a value into the IDK factor box opens the insect-damaged kernels popup, whose
        /// stage counts give the value. Typing into the popup's own boxes clears their error mark.
        /// </summary>
        private void TextBox_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox box = (TextBox)sender;
            // The popup's own boxes share this handler; typing in them only clears the red border
            // set by IDKSaveBtn_Click.
            if (box == Stage1txtBox || box == Stage2txtBox || box == WeighttxtBox)
            {
                box.ClearValue(TextBox.BorderBrushProperty);
                return;
            }

            // The slot comes from the digits at the end of the box name. For example "TextBox7"
            // gives "7" and the label "Label7".
            Match match = Regex.Match(box.Name, @"(\d+)$");
            TextBlock label = (TextBlock)FactorsPanel.FindName("Label" + match.Value);
            if (label == null || label.Text != "IDK")
            {
                return;
            }
            // Clearing the IDK box resets isIDKComplete, so the next typed value opens the popup
            // again.
            if (string.IsNullOrWhiteSpace(box.Text))
            {
                isIDKComplete = false;
                return;
            }
            // A count already completed, or text set in code while the box lacks keyboard focus
            // (as IDKSaveBtn_Click does), does not open the popup.
            if (isIDKComplete || !box.IsKeyboardFocused)
            {
                return;
            }

            // A null sender makes the handler check the radio button of the current IDKStage
            // before the popup shows.
            Stage1RadioBtn_Checked(null, null);
            idkPopup = new RadWindow();
            idkPopup.VerticalAlignment = VerticalAlignment.Center;
            idkPopup.HorizontalAlignment = HorizontalAlignment.Center;
            idkPopup.Header = "Insect-Damaged Kernels";
            idkPopup.Margin = new Thickness(0);
            Rad_IDK_Popup.Visibility = Visibility.Visible;
            idkPopup.Content = Rad_IDK_Popup;
            idkPopup.Closed += (s, args) => { idkPopup.Content = null; };
            idkPopup.Owner = App.myGlobals.BRIROTORMainWindow;
            idkPopup.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // The window's own close is turned off, so only the save and cancel buttons close it.
            idkPopup.CanClose = false;
            idkPopup.ResizeMode = ResizeMode.NoResize;
            Stage1txtBox.Focus();
            idkPopup.ShowDialog();
        }

        /// <summary>
        /// The stage buttons of the IDK popup: stage 1 counts only (IDKStage 1), stage 2 and 3
        /// counts (IDKStage 2), or an applicant request, graded on the stage 2 limits (IDKStage
        /// 100). Called with a null sender, it first checks the button of the current IDKStage.
        /// </summary>
        private void Stage1RadioBtn_Checked(object sender, RoutedEventArgs e)
        {
            if (sender == null)
            {
                if (IDKStage == 2)
                    Stage2_3RadioBtn.IsChecked = true;
                else if (IDKStage == 100)
                    IDKApplicantRequestRadioBtn.IsChecked = true;
                else
                    Stage1RadioBtn.IsChecked = true;
            }

            // The checked button decides IDKStage. Stage 1 is the fallback when neither other
            // button is checked.
            if (Stage2_3RadioBtn.IsChecked == true)
                IDKStage = 2;
            else if (IDKApplicantRequestRadioBtn.IsChecked == true)
                IDKStage = 100;
            else
                IDKStage = 1;

            // The stage 2 box shows for stage 2 and for an applicant request, and is hidden for
            // stage 1.
            Visibility stage2 = IDKStage == 1 ? Visibility.Collapsed : Visibility.Visible;
            Stage2Label.Visibility = stage2;
            Stage2txtBox.Visibility = stage2;
        }

        private void IDKSaveBtn_Click(object sender, RoutedEventArgs e)
        {
            decimal stage1;
            decimal stage2 = 0;
            decimal weight;
            bool valid = true;
            // Each invalid box is marked red and all checks run before returning, so every fault
            // shows at once. The weight must parse and be above 0.
            if (!decimal.TryParse(Stage1txtBox.Text, out stage1))
            {
                valid = false;
                Stage1txtBox.BorderBrush = Brushes.Red;
            }
            if (!decimal.TryParse(WeighttxtBox.Text, out weight) || weight <= 0)
            {
                valid = false;
                WeighttxtBox.BorderBrush = Brushes.Red;
            }
            // Stage 2 and 3 need the second count; an applicant request takes it when entered.
            if (IDKStage != 1 && (IDKStage == 2 || !string.IsNullOrWhiteSpace(Stage2txtBox.Text)) && !decimal.TryParse(Stage2txtBox.Text, out stage2))
            {
                valid = false;
                Stage2txtBox.BorderBrush = Brushes.Red;
            }
            if (!valid)
            {
                return;
            }

            txtBoxStage1 = Stage1txtBox.Text;
            // Stage 1 drops any leftover stage 2 text, so the single-stage statement is built.
            txtBoxStage2 = IDKStage == 1 ? "" : Stage2txtBox.Text;
            txtBoxWeight = WeighttxtBox.Text;
            if (txtBoxStage2 == "")
            {
                // For example, stage 1 "3" and weight "100" give "3 insect-damaged kernels per 100
                // grams."
                txtBoxIDK1 = txtBoxStage1 + " insect-damaged kernels per " + txtBoxWeight + " grams.";
                txtBoxIDK2 = "";
            }
            else
            {
                txtBoxIDK2 = txtBoxStage1 + " insect-damaged kernels per " + txtBoxWeight + " grams (Stage 1) and " + Environment.NewLine + txtBoxStage2 + " insect-damaged kernels per " + txtBoxWeight + " grams (Stage 2).";
            }
            // The factor value is the sum of both counts; for example 3 and 2 give "5". A blank
            // applicant request stage 2 counts as 0.
            txtBoxIDKTotal = (stage1 + stage2).ToString();

            // The IDK factor box shows the kernel count of both stages.
            isIDKComplete = true;
            if (factor_textbox_Dictionary.ContainsValue((long)FactorValueId.IDK))
            {
                // The IDK slot is found by its factor id in the slot map.
                long slot = factor_textbox_Dictionary.Where(x => x.Value == (long)FactorValueId.IDK).First().Key;
                ((TextBox)FactorsPanel.FindName("TextBox" + slot)).Text = txtBoxIDKTotal;
            }
            idkPopup.Close();
        }

        private void IDKCancelBtn_Click(object sender, RoutedEventArgs e)
        {
            // The IDK box goes back to the last completed count.
            cancelIDK = true;
            if (factor_textbox_Dictionary.ContainsValue((long)FactorValueId.IDK))
            {
                long slot = factor_textbox_Dictionary.Where(x => x.Value == (long)FactorValueId.IDK).First().Key;
                ((TextBox)FactorsPanel.FindName("TextBox" + slot)).Text = txtBoxIDKTotal;
            }
            idkPopup.Close();
        }
        #endregion

        #region Popups
        private void specialStatementPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            // The panel leaves its ScrollViewer so the next F3 can wrap it again, and the focus
            // goes back where it was before F3.
            scroll.Content = null;
            specialStatementPopup.Content = null;
            if (oldFocus != null && oldFocus.IsEnabled)
            {
                oldFocus.Focus();
            }
        }

        private void GridHeightHackSpecial(object sender, EventArgs e)
        {
            // Height is NaN until the window has one. The grid is fixed to the window height minus
            // the list grid and 60; for example 650 − 200 − 60 gives 390.
            if (!Double.IsNaN(this.specialStatementPopup.Height))
            {
                this.SpecialGrid.MaxHeight = this.specialStatementPopup.Height - this.radSpecialStatementListGrid.ActualHeight - 60;
                this.SpecialGrid.MinHeight = this.SpecialGrid.MaxHeight;
            }
        }

        private void shortcutsPopup_Closed(object sender, WindowClosedEventArgs e)
        {
            // Frees the shortcuts panel for the next popup.
            shortcutsPopup.Content = null;
        }

        /// <summary>
        /// A double-clicked special statement is added to the remarks and the popup closes.
        /// </summary>
        private void RemarksGrid_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // The row is found from the clicked element, so double clicks on the header or on
            // empty space are ignored.
            UIElement source = e.OriginalSource as UIElement;
            if (source != null)
            {
                GridViewRow row = source.ParentOfType<GridViewRow>();
                if (row != null && row.Item != null)
                {
                    RemarkKeyword statement = (RemarkKeyword)row.Item;
                    // The statement fills empty remarks, or is added after one space once trailing
                    // whitespace is trimmed.
                    if (string.IsNullOrWhiteSpace(Remarks.Text))
                    {
                        Remarks.Text = statement.Remark;
                    }
                    else
                    {
                        Remarks.Text = Remarks.Text.TrimEnd() + " " + statement.Remark;
                    }
                    specialStatementPopup.Close();
                }
            }
        }

        private void SearchTxtBox_KeyDown(object sender, KeyEventArgs e)
        {
            // Enter in the search box runs the same search as the search button, and the key is
            // marked handled.
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                SearchBtn_Click(sender, e);
                e.Handled = true;
            }
        }
        #endregion

        #region Searching lists
        private void LocationListKeyUp(object sender, KeyEventArgs e)
        {
            // Keys that leave the list do not start a search.
            if (e.Key == Key.Tab || e.Key == Key.Return || e.Key == Key.Enter)
            {
                return;
            }
            TextBox textbox = e.OriginalSource as TextBox;
            if (textbox != null)
            {
                string searchText = locationList.Text;
                // A search runs from one character up, only when the text changed, and never on
                // the arrow keys, which move through the open list instead.
                if (searchText != null && searchText.Length >= 1 && searchText != previousLocationSearch && e.Key != Key.Down && e.Key != Key.Up)
                {
                    previousLocationSearch = searchText;
                    try
                    {
                        // Matches customers whose number starts with the text or whose location
                        // contains it, ignoring case. For example, "12" matches numbers 12 and
                        // 1234 and any location containing "12".
                        var source = from c in App.myGlobals.customerList
                                     where (c.Number != null && c.Number.ToString().ToUpper().StartsWith(searchText.ToUpper())) || (c.Location != null && c.Location.ToUpper().Contains(searchText.ToUpper()))
                                     select c;
                        if (source.Count() > 0)
                        {
                            // A customer whose number equals the text wins; otherwise the first
                            // match is selected.
                            CustomerConfig record = source.Where(x => x.Number.ToString().ToUpper().Equals(searchText.ToUpper())).FirstOrDefault();
                            locationList.SelectedValue = record == null ? source.First().CustomerConfigId : record.CustomerConfigId;
                        }
                        // Selecting an item changes the combo box text, so the typed text is put
                        // back with the caret at its end and the list left open.
                        locationList.Text = searchText;
                        locationList.IsDropDownOpen = true;
                        textbox.SelectionLength = 0;
                        textbox.CaretIndex = searchText.Length;
                    }
                    catch (NullReferenceException ex)
                    {
                        locationList.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                    }
                }
            }
        }

        private void ConsigneeListKeyUp(object sender, KeyEventArgs e)
        {
            TextBox textbox = e.OriginalSource as TextBox;
            if (textbox != null)
            {
                string searchText = consigneeList.Text;
                // Consignee searches need at least two characters and match the code or the name
                // anywhere, ignoring case; the first match is selected.
                if (searchText != null && searchText.Length >= 2 && searchText != previousSearchText && e.Key != Key.Down && e.Key != Key.Up)
                {
                    previousSearchText = searchText;
                    try
                    {
                        var source = from c in App.myGlobals.consigneeList
                                     where (c.Code != null && c.Code.ToUpper().Contains(searchText.ToUpper())) || (c.Name != null && c.Name.ToUpper().Contains(searchText.ToUpper()))
                                     select c;
                        if (source.Count() > 0)
                        {
                            consigneeList.SelectedItem = source.First();
                        }
                        consigneeList.Text = searchText;
                        consigneeList.IsDropDownOpen = true;
                        textbox.SelectionLength = 0;
                        textbox.CaretIndex = searchText.Length;
                    }
                    catch (NullReferenceException ex)
                    {
                        consigneeList.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                    }
                }
            }
        }

        private void InspectorListKeyUp(object sender, KeyEventArgs e)
        {
            // inspectorBool is set when the list loses focus, so the key that moved focus back
            // into it does not start a search.
            TextBox textbox = e.OriginalSource as TextBox;
            // A search runs only when focus did not just arrive through this key.
            if (inspectorBool == false && textbox != null)
            {
                string searchText = inspectorList.Text;
                if (searchText != null && searchText.Length >= 2 && searchText != previousInspectorSearch && e.Key != Key.Down && e.Key != Key.Up)
                {
                    try
                    {
                        // Initials are tried first, and the name only when no initials match. For
                        // example, "jd" selects the first inspector whose initials contain "JD".
                        Inspector found = App.myGlobals.inspectorList.Where(i => i.Initials != null && i.Initials.ToUpper().Contains(searchText.ToUpper())).FirstOrDefault();
                        if (found == null)
                        {
                            found = App.myGlobals.inspectorList.Where(i => i.Name != null && i.Name.ToUpper().Contains(searchText.ToUpper())).FirstOrDefault();
                        }
                        if (found != null)
                        {
                            inspectorList.SelectedItem = found;
                        }
                        inspectorList.Text = searchText;
                        inspectorList.IsDropDownOpen = true;
                        textbox.CaretIndex = searchText.Length;
                    }
                    catch (NullReferenceException ex)
                    {
                        inspectorList.ItemsSource = null;
                        App.myGlobals.logger.LogWarning("Certificate.xaml.cs: " + ex);
                    }
                }
                // The text is remembered even when no search ran, so the same text does not search
                // again on the next key.
                previousInspectorSearch = searchText;
            }
            inspectorBool = false;
        }

        private void Identification_LostFocus(object sender, RoutedEventArgs e)
        {
            // The identification is kept in upper case once the field is left.
            Identification.Text = Identification.Text.ToUpper();
        }
        #endregion

        #region Enter moves to the next field
        /// <summary>
        /// On Enter, focuses the first of the given fields that is visible (the last one when none
        /// of the others is) and marks the key handled.
        /// </summary>
        private static void MoveOnEnter(KeyEventArgs e, params UIElement[] next)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                (next.FirstOrDefault(x => x.Visibility == Visibility.Visible) ?? next.Last()).Focus();
                e.Handled = true;
            }
        }

        private void companyList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, locationList);
        }

        private void locationList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, DateOfSample);
        }

        private void DateOfSample_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, PermitNumber, Identification);
        }

        private void PermitNumber_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, Identification);
        }

        private void consigneeList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter || e.Key == Key.Return)
            {
                // The correction and reinspection panel comes next when shown, then the carrier
                // list, and otherwise the grain code.
                if (CorrectionReinspectionPanel.Visibility == Visibility.Visible)
                {
                    PreviousNumberTxt.Focus();
                }
                else if (carrierList.Visibility == Visibility.Visible)
                {
                    carrierList.Focus();
                }
                else
                {
                    grainCode.Focus();
                }
                e.Handled = true;
            }
        }

        private void carrierList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, SampleMethodComboBox);
        }

        private void SampleMethodComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Enter only closes an open drop-down here; SampleMethodComboBox_KeyDown then moves on
            // to the next sampling field.
            if ((e.Key == Key.Enter || e.Key == Key.Return) && SampleMethodComboBox.IsDropDownOpen)
            {
                SampleMethodComboBox.IsDropDownOpen = false;
            }
        }

        private void CarrierInput_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, BoolTop, movementList, grainCode);
        }

        private void BoolTop_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, SampleDepth, BoolUserFee, movementList, grainCode);
        }

        private void SampleDepth_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, BoolUserFee, movementList, grainCode);
        }

        private void BoolUserFee_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, movementList, BoolBottomSampled, grainCode);
        }

        private void movementList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, BoolBottomSampled, BoolStowageExam, grainCode);
        }

        private void BoolBottomSampled_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, BoolStowageExam, BoolDelivery, grainCode);
        }

        private void BoolStowageExam_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, BoolDelivery, grainCode);
        }

        private void BoolDelivery_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, grainCode);
        }

        private void CommodityComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, ClassComboBox, TextBox1);
        }

        private void ClassComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, SubclassComboBox, TextBox1);
        }

        private void SubclassComboBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, TextBox1);
        }

        private void Quantity_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, BoolComposite, countryList, Remarks);
        }

        private void BoolComposite_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, countryList, Remarks);
        }

        private void countryList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, Remarks);
        }

        private void Remarks_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Shift+F10 in the remarks is handled for the whole page in OnPreviewKeyDown.
            if (e.Key == Key.Enter || e.Key == Key.Return || e.Key == Key.Tab)
            {
                if (inspectorList.Visibility == Visibility.Visible)
                    inspectorList.Focus();
                else
                    DateOfService.Focus();
                e.Handled = true;
            }
        }

        private void inspectorList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, DateOfService);
        }

        private void DateOfService_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            MoveOnEnter(e, servicePointList);
        }

        private void servicePointList_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Enter on the service point moves to the free inspection box, or to Save when that
            // box is hidden.
            MoveOnEnter(e, FreeInspectionCheckbox, SaveBtn);
        }

        private void FreeInspectionCheckbox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // After the free inspection box comes the unofficial fees button, which is shown only
            // on unofficial certificates, and otherwise Save.
            MoveOnEnter(e, UnofficialFeesBtn, SaveBtn);
        }
        #endregion
    }
}
