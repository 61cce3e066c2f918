using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using POCO_Entities;
using Telerik.Windows.Controls;
using Label = System.Windows.Controls.Label;
using TextBox = System.Windows.Controls.TextBox;
using TextBlock = System.Windows.Controls.TextBlock;
using RadioButton = System.Windows.Controls.RadioButton;
using Grid = System.Windows.Controls.Grid;
using StackPanel = System.Windows.Controls.StackPanel;
using Frame = System.Windows.Controls.Frame;
using Panel = System.Windows.Controls.Panel;
using Orientation = System.Windows.Controls.Orientation;

namespace BRIROTOR
{
    /// <summary>
    /// Weight certificate window, save and remark shortcut.
    /// </summary>
    public partial class WeightCertificate : Page
    {
        /// <summary>
        /// The controls below are built in code by InitializeComponent, so each field is null until
        /// that method has run.
        /// </summary>
        internal Grid commodityCertGrid;
        internal StackPanel StackPanel0;
        internal TextBlock TitleBanner;
        internal RadButton EditBtn;
        internal RadButton deleteBtn;
        internal RadButton SaveBtn;
        internal RadButton ClearBtn;
        internal RadButton CloseBtn;
        internal Grid certColorBar;
        internal TextBlock certColorLabel;
        internal TextBox PanTicketNum;
        internal Label PanTicketNumLabel;
        internal RadComboBox companyList;
        internal RadComboBox locationList;
        internal Label PermitLbl;
        internal TextBox PermitNumber;
        internal TextBox Identification;
        internal RadComboBox consigneeList;
        internal Label movementDefault;
        internal RadComboBox movementList;
        internal Label countryLabel;
        internal RadComboBox countryList;
        internal Label carrierLabel;
        internal RadComboBox carrierList;
        internal TextBox grainCode;
        internal RadComboBox CommodityComboBox;
        internal Label ClassLbl;
        internal RadComboBox ClassComboBox;
        internal Label SubclassLbl;
        internal RadComboBox SubclassComboBox;
        internal TextBox Quantity;
        internal StackPanel ClassifiedWeightPanel;
        internal RadioButton ClassIBtn;
        internal RadioButton ClassIIBtn;
        internal StackPanel NetWeightPanel;
        internal TextBox NetWeightTxt;
        internal StackPanel DateTimePanel;
        internal Label StartDateTimeLbl;
        internal RadDateTimePicker StartDateTimePicker;
        internal RadDateTimePicker FinishTimePicker;
        internal TextBox Remarks;
        internal RadGridView FeeGrid;
        internal Label FeeTotalLabel;
        internal Label InspectorLbl;
        internal RadComboBox inspectorList;
        internal Label WeighMasterLbl;
        internal TextBox WeighMasterTxt;
        internal RadDatePicker DateOfService;
        internal RadComboBox servicePointList;
        /// <summary>
        /// Every field typed as a popup StackPanel is made by NewPopup, so it starts collapsed.
        /// The constructor takes the popups out of the page; the handlers then show them as the
        /// content of a RadWindow.
        /// </summary>
        internal StackPanel RadInvoicePopup;
        internal Frame ContentFrame;
        internal StackPanel Rad_RX_CX_Popup;
        internal StackPanel RadSpecialStatementPopup;
        internal StackPanel RadDuplicatePopup;
        internal RadGridView DuplicateGrid;
        internal StackPanel RadRemarksPopup;
        internal StackPanel RadRemarkPanel;

        /// <summary>
        /// The three-argument form used to view, correct or reinspect a saved weight certificate:
        /// no fee to preselect, no F12 shortcut, no focus to give back and nothing pulled in.
        /// </summary>
        public WeightCertificate(Inspection cert, string _mode, MainWindow main_window)
            : this(cert, _mode, main_window, null, false, null, false)
        {
        }

        /// <summary>
        /// The text, list and date fields are bound to App.myGlobals.currentWeightInspection through
        /// the DataContext the constructor sets on commodityCertGrid. The customer, location,
        /// consignee, inspector, service point, carrier and grain lists are not bound: the
        /// constructor and Page_Loaded select them, and Button_Save reads them.
        /// </summary>
        private void InitializeComponent()
        {
            // GlobalDataContext raises no change notification, so the bound fields are read again
            // when the page loads: the constructor replaces currentWeightInspection with a copy
            // after setting the DataContext when a certificate is corrected. This runs before
            // Page_Loaded, which reads the quantity box.
            Loaded += (sender, e) => App.RecurseBindingUpdateTarget(commodityCertGrid);
            Loaded += Page_Loaded;

            commodityCertGrid = new Grid();
            Content = commodityCertGrid;
            StackPanel0 = AddTo(commodityCertGrid, new StackPanel());

            // Title and command buttons
            var toolbar = NewRow(StackPanel0);
            TitleBanner = AddTo(toolbar, new TextBlock { FontSize = 18, VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 10, 0) });
            EditBtn = AddTo(toolbar, NewButton("Edit"));
            EditBtn.Visibility = Visibility.Collapsed;
            EditBtn.Click += Button_Edit;
            deleteBtn = AddTo(toolbar, NewButton("Delete"));
            deleteBtn.Visibility = Visibility.Collapsed;
            deleteBtn.Click += Button_Delete;
            SaveBtn = AddTo(toolbar, NewButton("Save"));
            SaveBtn.Click += Button_Save;
            ClearBtn = AddTo(toolbar, NewButton("Clear"));
            ClearBtn.Click += Button_Clear;
            var enterBtn = AddTo(toolbar, NewButton("Enter"));
            enterBtn.Click += Button_Enter;
            CloseBtn = AddTo(toolbar, NewButton("Close"));
            CloseBtn.Click += Button_Close;

            certColorBar = AddTo(StackPanel0, new Grid { MinHeight = 20 });
            certColorLabel = AddTo(certColorBar, new TextBlock { HorizontalAlignment = HorizontalAlignment.Center });

            // Pan ticket; the label beside it only shows duplicate ticket notices.
            var panTicketRow = NewRow(StackPanel0);
            AddTo(panTicketRow, new Label { Content = "Pan Ticket #" });
            PanTicketNum = AddTo(panTicketRow, new TextBox { Width = 120 });
            Bind(PanTicketNum, TextBox.TextProperty, "PanTicketNumber");
            PanTicketNum.PreviewKeyDown += PanTicketNum_PreviewKeyDown;
            PanTicketNum.LostFocus += PanTicketNum_LostFocus;
            PanTicketNumLabel = AddTo(panTicketRow, new Label { Visibility = Visibility.Collapsed });

            // Applicant and location come from the same customer list: the applicant shows the
            // name, the location shows the location.
            var applicantRow = NewRow(StackPanel0);
            AddTo(applicantRow, new Label { Content = "Applicant" });
            companyList = AddTo(applicantRow, new RadComboBox { Width = 200, IsEditable = true, DisplayMemberPath = "Name", SelectedValuePath = "CustomerConfigId" });
            companyList.GotFocus += customerList_GotFocus;
            companyList.SelectionChanged += companyList_SelectionChanged;
            companyList.KeyUp += CustomerListKeyUp;
            companyList.PreviewKeyDown += companyList_PreviewKeyDown;
            companyList.LostFocus += companyList_LostFocus;
            AddTo(applicantRow, new Label { Content = "Location" });
            locationList = AddTo(applicantRow, new RadComboBox { Width = 200, IsEditable = true, DisplayMemberPath = "Location", SelectedValuePath = "CustomerConfigId" });
            locationList.GotFocus += locationList_GotFocus;
            locationList.KeyUp += LocationListKeyUp;
            locationList.PreviewKeyDown += locationList_PreviewKeyDown;
            locationList.LostFocus += locationList_LostFocus;

            var permitRow = NewRow(StackPanel0);
            PermitLbl = AddTo(permitRow, new Label { Content = "Permit #" });
            PermitNumber = AddTo(permitRow, new TextBox { Width = 100 });
            Bind(PermitNumber, TextBox.TextProperty, "PermitNumber");
            PermitNumber.PreviewKeyDown += PermitNumber_PreviewKeyDown;
            AddTo(permitRow, new Label { Content = "Identification" });
            Identification = AddTo(permitRow, new TextBox { Width = 150 });
            Bind(Identification, TextBox.TextProperty, "Identification");
            Identification.PreviewKeyDown += Identification_PreviewKeyDown;
            Identification.LostFocus += Identification_LostFocus;
            AddTo(permitRow, new Label { Content = "Consignee" });
            consigneeList = AddTo(permitRow, new RadComboBox { Width = 200, IsEditable = true, DisplayMemberPath = "Name", SelectedValuePath = "ConsigneeId" });
            consigneeList.KeyUp += ConsigneeListKeyUp;
            consigneeList.PreviewKeyDown += consigneeList_PreviewKeyDown;
            consigneeList.LostFocus += consigneeList_LostFocus;

            // Movement, export country and carrier. The constructor fills the movement items and
            // shows the carrier for the types that use one; movementList_SelectionChanged shows the
            // country for an export.
            var movementRow = NewRow(StackPanel0);
            movementDefault = AddTo(movementRow, new Label { Content = "Movement", Margin = new Thickness(10, 0, 0, 0) });
            movementList = AddTo(movementRow, new RadComboBox { Width = 100 });
            Bind(movementList, Selector.SelectedValueProperty, "Movement");
            movementList.SelectionChanged += movementList_SelectionChanged;
            movementList.PreviewKeyDown += movementList_PreviewKeyDown;
            countryLabel = AddTo(movementRow, new Label { Content = "Country", Visibility = Visibility.Collapsed });
            countryList = AddTo(movementRow, new RadComboBox { Width = 150, DisplayMemberPath = "Country", SelectedValuePath = "ExportCountryId", Visibility = Visibility.Collapsed });
            countryList.SetBinding(ItemsControl.ItemsSourceProperty, new Binding("ExportCountryList"));
            Bind(countryList, Selector.SelectedValueProperty, "ExportCountryId");
            carrierLabel = AddTo(movementRow, new Label { Content = "Carrier", Visibility = Visibility.Collapsed });
            carrierList = AddTo(movementRow, new RadComboBox { Width = 150, DisplayMemberPath = "CarrierType", SelectedValuePath = "GrainCarrierId", Visibility = Visibility.Collapsed });

            // Grain code with its commodity, class and subclass, and the quantity
            var grainRow = NewRow(StackPanel0);
            AddTo(grainRow, new Label { Content = "Grain Code" });
            grainCode = AddTo(grainRow, new TextBox { Width = 60 });
            grainCode.LostFocus += grainCode_LostFocus;
            grainCode.PreviewKeyDown += grainCode_PreviewKeyDown;
            AddTo(grainRow, new Label { Content = "Commodity" });
            CommodityComboBox = AddTo(grainRow, new RadComboBox { Width = 150, DisplayMemberPath = "Name", SelectedValuePath = "CommodityId" });
            CommodityComboBox.SelectionChanged += CommodityComboBox_SelectionChanged;
            CommodityComboBox.PreviewKeyDown += CommodityComboBox_PreviewKeyDown;
            ClassLbl = AddTo(grainRow, new Label { Content = "Class", Visibility = Visibility.Collapsed });
            ClassComboBox = AddTo(grainRow, new RadComboBox { Width = 150, DisplayMemberPath = "Name", SelectedValuePath = "ClassId", Visibility = Visibility.Collapsed });
            ClassComboBox.SelectionChanged += ClassComboBox_SelectionChanged;
            ClassComboBox.PreviewKeyDown += ClassComboBox_PreviewKeyDown;
            SubclassLbl = AddTo(grainRow, new Label { Content = "Subclass", Visibility = Visibility.Collapsed });
            SubclassComboBox = AddTo(grainRow, new RadComboBox { Width = 150, DisplayMemberPath = "Name", SelectedValuePath = "SubclassId", Visibility = Visibility.Collapsed });
            SubclassComboBox.SelectionChanged += SubclassComboBox_SelectionChanged;
            SubclassComboBox.PreviewKeyDown += SubclassComboBox_PreviewKeyDown;
            AddTo(grainRow, new Label { Content = "Quantity" });
            Quantity = AddTo(grainRow, new TextBox { Width = 60 });
            Bind(Quantity, TextBox.TextProperty, "Quantity");
            Quantity.PreviewKeyDown += Quantity_PreviewKeyDown;

            // Weight class, shown only for classified weights
            ClassifiedWeightPanel = NewRow(StackPanel0);
            ClassifiedWeightPanel.Visibility = Visibility.Collapsed;
            ClassIBtn = AddTo(ClassifiedWeightPanel, new RadioButton { Content = "Class I", GroupName = "WeightClass", Margin = new Thickness(2) });
            ClassIBtn.PreviewKeyDown += ClassIBtn_PreviewKeyDown;
            ClassIIBtn = AddTo(ClassifiedWeightPanel, new RadioButton { Content = "Class II", GroupName = "WeightClass", Margin = new Thickness(2) });
            ClassIIBtn.PreviewKeyDown += ClassIIBtn_PreviewKeyDown;

            NetWeightPanel = NewRow(StackPanel0);
            AddTo(NetWeightPanel, new Label { Content = "Net Weight" });
            NetWeightTxt = AddTo(NetWeightPanel, new TextBox { Width = 100 });
            Bind(NetWeightTxt, TextBox.TextProperty, "NetWeight");
            NetWeightTxt.PreviewKeyDown += NetWeightTxt_PreviewKeyDown;

            // Start and finish times; the constructor and Page_Loaded fill them and Button_Save
            // reads them back.
            DateTimePanel = NewRow(StackPanel0);
            StartDateTimeLbl = AddTo(DateTimePanel, new Label { Content = "Start" });
            StartDateTimePicker = AddTo(DateTimePanel, new RadDateTimePicker { Width = 170 });
            StartDateTimePicker.PreviewKeyDown += StartDateTimePicker_PreviewKeyDown;
            AddTo(DateTimePanel, new Label { Content = "Finish" });
            FinishTimePicker = AddTo(DateTimePanel, new RadDateTimePicker { Width = 170 });
            FinishTimePicker.PreviewKeyDown += FinishTimePicker_PreviewKeyDown;

            var remarksRow = NewRow(StackPanel0);
            AddTo(remarksRow, new Label { Content = "Remarks" });
            Remarks = AddTo(remarksRow, new TextBox { Width = 500, MinHeight = 60, TextWrapping = TextWrapping.Wrap, VerticalScrollBarVisibility = ScrollBarVisibility.Auto });
            Bind(Remarks, TextBox.TextProperty, "Remarks");
            Remarks.PreviewKeyDown += Remarks_PreviewKeyDown;

            // Fees of the certificate type; the constructor sets the items.
            FeeGrid = AddTo(StackPanel0, new RadGridView { AutoGenerateColumns = false, IsReadOnly = true, MaxHeight = 200, Margin = new Thickness(2) });
            FeeGrid.Columns.Add(new GridViewDataColumn { Header = "Fee", DataMemberBinding = new Binding("FeeName") });
            FeeGrid.Columns.Add(new GridViewDataColumn { Header = "Amount", DataMemberBinding = new Binding("Amount"), DataFormatString = "{0:C}" });
            FeeGrid.Columns.Add(new GridViewDataColumn { Header = "Units", DataMemberBinding = new Binding("Units") });
            FeeGrid.PreviewKeyDown += radGridView_KeyDown_1;
            FeeGrid.KeyDown += FeeGrid_KeyDown;
            FeeGrid.GotFocus += FeeGrid_GotFocus;
            FeeTotalLabel = AddTo(StackPanel0, new Label());

            // Inspector (or weigh master), date of service and service point
            var inspectorRow = NewRow(StackPanel0);
            InspectorLbl = AddTo(inspectorRow, new Label { Content = "Inspector" });
            inspectorList = AddTo(inspectorRow, new RadComboBox { Width = 200, IsEditable = true, DisplayMemberPath = "Name", SelectedValuePath = "InspectorId" });
            inspectorList.GotFocus += inspectorList_GotFocus;
            inspectorList.KeyUp += InspectorListKeyUp;
            inspectorList.PreviewKeyDown += inspectorList_PreviewKeyDown;
            inspectorList.LostFocus += inspectorList_LostFocus;
            WeighMasterLbl = AddTo(inspectorRow, new Label { Content = "Weigh Master", Visibility = Visibility.Collapsed });
            WeighMasterTxt = AddTo(inspectorRow, new TextBox { Width = 150, Visibility = Visibility.Collapsed });
            Bind(WeighMasterTxt, TextBox.TextProperty, "WeighMaster");
            WeighMasterTxt.PreviewKeyDown += WeighMasterTxt_PreviewKeyDown;
            AddTo(inspectorRow, new Label { Content = "Date of Service" });
            DateOfService = AddTo(inspectorRow, new RadDatePicker { Width = 120 });
            Bind(DateOfService, RadDateTimePicker.SelectedDateProperty, "DateOfService");
            DateOfService.SelectionChanged += DateOfService_Alert;
            DateOfService.PreviewKeyDown += DateOfService_PreviewKeyDown;
            AddTo(inspectorRow, new Label { Content = "Service Point" });
            servicePointList = AddTo(inspectorRow, new RadComboBox { Width = 200, IsEditable = true, DisplayMemberPath = "Name", SelectedValuePath = "ServicePointId" });
            servicePointList.GotFocus += servicepointList_GotFocus;
            servicePointList.KeyUp += servicePointList_KeyUp;
            servicePointList.PreviewKeyDown += servicePointList_PreviewKeyDown;
            servicePointList.LostFocus += servicePointList_LostFocus;

            // Invoice entry, shown by Button_Enter
            RadInvoicePopup = AddTo(StackPanel0, new StackPanel { Visibility = Visibility.Collapsed });
            ContentFrame = AddTo(RadInvoicePopup, new Frame { NavigationUIVisibility = System.Windows.Navigation.NavigationUIVisibility.Hidden });

            // Duplicate pan ticket: the ticket can be corrected from here.
            Rad_RX_CX_Popup = NewPopup();
            AddTo(Rad_RX_CX_Popup, new TextBlock { Text = "A certificate was already entered with this Pan Ticket Number.", TextWrapping = TextWrapping.Wrap, Margin = new Thickness(4) });
            var correctBtn = AddTo(Rad_RX_CX_Popup, NewButton("Correct"));
            correctBtn.Click += CorrectBtn_Click;

            RadSpecialStatementPopup = NewPopup();

            // Several certificates with the same pan ticket: a double click picks one.
            RadDuplicatePopup = NewPopup();
            DuplicateGrid = AddTo(RadDuplicatePopup, new RadGridView { AutoGenerateColumns = false, IsReadOnly = true, MaxHeight = 500 });
            DuplicateGrid.Columns.Add(new GridViewDataColumn { Header = "Pan Ticket #", DataMemberBinding = new Binding("PanTicketNumber") });
            DuplicateGrid.Columns.Add(new GridViewDataColumn { Header = "Certificate #", DataMemberBinding = new Binding("CertificateNumber") });
            DuplicateGrid.Columns.Add(new GridViewDataColumn { Header = "Certificate", DataMemberBinding = new Binding("CertificateTypeServiceType.SelectedCertificate") });
            DuplicateGrid.Columns.Add(new GridViewDataColumn { Header = "Entered", DataMemberBinding = new Binding("DateOfEntry") });
            DuplicateGrid.MouseDoubleClick += RadDuplicatePopup_MouseDoubleClick;

            RadRemarksPopup = NewPopup();
            RadRemarkPanel = AddTo(RadRemarksPopup, new StackPanel());
        }

        /// <summary>
        /// Puts the entered inspection on the upload thread's save queue. The bound fields are
        /// pushed into App.myGlobals.currentWeightInspection first; the lists, times and weight
        /// class are copied from their controls, and the selected fee becomes the inspection's one
        /// invoice, which UploadThread saves as it is for the weight certificate types.
        /// </summary>
        private void Button_Save(object sender, RoutedEventArgs e)
        {
            App.RecurseBindingUpdateSource(commodityCertGrid);
            Inspection ins = App.myGlobals.currentWeightInspection;

            CustomerConfig company = companyList.SelectedItem as CustomerConfig;
            CustomerConfig location = locationList.SelectedItem as CustomerConfig;
            ServicePoint servicePoint = servicePointList.SelectedItem as ServicePoint;
            ACCAbbreviation acc = App.myGlobals.accAbbreviationList.Where(x => x.Abbreviation == grainCode.Text.ToUpper()).FirstOrDefault();
            FeeDefinition fee = FeeGrid.SelectedItem as FeeDefinition;

            // These are what the upload and invoice need: the keys of the saved row and the fee.
            List<string> missing = new List<string>();
            if (String.IsNullOrWhiteSpace(PanTicketNum.Text))
                missing.Add("Pan Ticket Number");
            if (company == null)
                missing.Add("Applicant");
            if (location == null)
                missing.Add("Location");
            if (acc == null)
                missing.Add("Grain Code");
            if (servicePoint == null)
                missing.Add("Service Point");
            if (fee == null)
                missing.Add("Fee");
            if (missing.Count > 0)
            {
                RadWindow.Alert(new DialogParameters
                {
                    Header = "Missing Information",
                    Content = "Please enter: " + String.Join(", ", missing),
                    Owner = App.myGlobals.BRIROTORMainWindow,
                    DialogStartupLocation = WindowStartupLocation.CenterOwner,
                    Closed = OnConfirmClosedPopupValidation
                });
                return;
            }

            // Setting each object also sets its id on the inspection.
            ins.CustomerConfig = company;
            ins.CustomerConfigLocation = location;
            ins.ServicePoint = servicePoint;
            ins.ACCAbbreviation = acc;
            ins.Consignee = consigneeList.SelectedItem as Consignee;
            ins.Inspector = inspectorList.SelectedItem as Inspector;
            ins.CompanyCarrierSampleMethod = carrierList.SelectedItem as CompanyCarrierSampleMethod;
            ins.StartDateTime = StartDateTimePicker.SelectedValue;
            ins.EndDateTime = FinishTimePicker.SelectedValue;
            if (ClassIBtn.IsChecked == true)
                ins.WeightClass = "I";
            else if (ClassIIBtn.IsChecked == true)
                ins.WeightClass = "II";
            // An inspection started from the data entry bar carries no company config yet.
            if (ins.InspectionCompanyConfigId == 0)
                ins.InspectionCompanyConfig = App.myGlobals.currentCompanyConfig;

            // One line for the selected fee, priced per unit of quantity as the fee total shows it.
            Invoice invoice = new Invoice();
            invoice.CustomerId = company.CustomerId;
            invoice.DateOfPost = DateTime.Now;
            invoice.ServicePointId = servicePoint.ServicePointId;
            InvoiceLineItem lineItem = new InvoiceLineItem();
            lineItem.ACCAbbreviationId = acc.ACCAbbreviationId;
            lineItem.BoolUserFee = false;
            lineItem.Date = DateTime.Now;
            lineItem.Description = fee.FeeName;
            lineItem.FeeDefinitionId = fee.FeeDefinitionId;
            lineItem.Identification = ins.Identification;
            lineItem.Name = fee.FeeName;
            lineItem.Price = Convert.ToDecimal(fee.Amount);
            lineItem.Quantity = Convert.ToDecimal(ins.Quantity);
            lineItem.TotalAmount = lineItem.Price * lineItem.Quantity;
            lineItem.Units = fee.Units;
            invoice.InvoiceLineItems.Add(lineItem);
            invoice.InvoiceTotal = lineItem.TotalAmount;
            invoice.SalesTaxTotal = 0;
            ins.Invoices.Clear();
            ins.Invoices.Add(invoice);

            App.myGlobals.lastWeightCertFee = fee;
            App.myGlobals.BRIROTORMainWindow.uploadData.saveQueue.Enqueue(ins);

            // Opened with F12 from a grade certificate, the page sits in that certificate's weight
            // window, which is closed; otherwise the page closes as Button_Close does.
            if (isF12Pressed)
            {
                RadWindow host = this.ParentOfType<RadWindow>();
                if (host != null)
                    host.Close();
            }
            else
            {
                App.myGlobals.BRIROTORMainWindow.DataEntryPanel.IsEnabled = true;
                App.myGlobals.BRIROTORMainWindow.ContentFrame.Source = new Uri("/ContentPages/Home.xaml", UriKind.Relative);
            }
        }

        /// <summary>
        /// Adds the remark of a remark shortcut (its Action holds the remark text) as a line of the
        /// remarks and leaves the caret after it.
        /// </summary>
        private void CreateRemark(Shortcuts shortcut)
        {
            string text = Remarks.Text ?? "";
            if (text.Length > 0 && !text.EndsWith("\n"))
                text = text + "\r\n";
            Remarks.Text = text + shortcut.Action;
            Remarks.CaretIndex = Remarks.Text.Length;
        }

        /// <summary>
        /// Binds a property to the named field of App.myGlobals.currentWeightInspection, both ways.
        /// </summary>
        private static void Bind(FrameworkElement element, DependencyProperty property, string inspectionField)
        {
            element.SetBinding(property, new Binding("currentWeightInspection." + inspectionField) { Mode = BindingMode.TwoWay });
        }

        /// <summary>
        /// Builds a hidden panel on commodityCertGrid, in the same cell as the form.
        /// </summary>
        private StackPanel NewPopup()
        {
            return AddTo(commodityCertGrid, new StackPanel
            {
                Visibility = Visibility.Collapsed,
                HorizontalAlignment = HorizontalAlignment.Center,
                VerticalAlignment = VerticalAlignment.Center
            });
        }

        private static StackPanel NewRow(Panel parent)
        {
            return AddTo(parent, new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(2) });
        }

        private static RadButton NewButton(string content)
        {
            return new RadButton { Content = content, Margin = new Thickness(2), MinWidth = 60 };
        }

        private static T AddTo<T>(Panel parent, T child) where T : UIElement
        {
            parent.Children.Add(child);
            return child;
        }
    }
}
