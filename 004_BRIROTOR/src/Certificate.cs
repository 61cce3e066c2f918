/*
 * Builds the grain inspection certificate page entirely in code and keeps each control it creates
 * in an internal field. InitializeComponent first gives the page a name scope and attaches its
 * key, load and unload handlers. It then lays out a vertically scrolling form inside
 * commodityCertGrid and hooks each control's events to the page's handlers. Overlay popups are
 * collapsed panels placed in the same grid as the form. The eighteen factor inputs come from
 * CreateFactor, which also registers them by name so they can be found by string. NewRow,
 * NewButton, NewGridView and AddTo reduce each control to a single construction-and-attach call.
 */
using System;
using System.Windows.Controls;
using Telerik.Windows.Controls;
using System.Windows;
using Telerik.Windows.Data;
using Telerik.Windows.Controls.GridView;
using Telerik.Windows.Controls.Data.Validation;
using System.Windows.Media;
using Label = System.Windows.Controls.Label;
using TextBox = System.Windows.Controls.TextBox;
using TextBlock = System.Windows.Controls.TextBlock;
using CheckBox = System.Windows.Controls.CheckBox;
using RadioButton = System.Windows.Controls.RadioButton;
using Grid = System.Windows.Controls.Grid;
using StackPanel = System.Windows.Controls.StackPanel;
using GroupBox = System.Windows.Controls.GroupBox;
using Frame = System.Windows.Controls.Frame;
using Panel = System.Windows.Controls.Panel;
using Orientation = System.Windows.Controls.Orientation;

namespace BRIROTOR
{
    /// <summary>
    /// Grain Inspection Certificate Class.
    /// </summary>
    public partial class Certificate : Page
    {
        /// <summary>
        /// Root grid of the page. The ScrollViewer holding the form is its first child, and every
        /// NewPopup panel is added after it in the same single cell. Later children draw above
        /// earlier ones, so a popup covers the form once it is made visible.
        /// </summary>
        internal Grid commodityCertGrid;
        internal TextBlock TitleBanner;
        internal RadButton EditBtn;
        internal RadButton deleteBtn;
        internal RadButton SaveBtn;
        internal RadButton ClearBtn;
        internal RadButton CloseBtn;
        internal Grid certColorBar;
        internal TextBlock certColorLabel;
        internal Label PanTicketNumLabel;
        internal Grid panTicketGrid;
        internal RadButton CorrectBtn;
        internal RadButton ReInspectBtn;
        internal TextBox PanTicketNum;
        /// <summary>
        /// companyList and locationList both use CustomerConfigId as SelectedValuePath, so their
        /// SelectedValue is the same kind of key even though one shows Name and the other shows
        /// Location.
        /// </summary>
        internal RadComboBox companyList;
        internal Label locationListLabel;
        internal RadComboBox locationList;
        internal Label DateOfSampleLabel;
        internal RadDatePicker DateOfSample;
        internal TextBox PermitNumber;
        internal TextBox Identification;
        internal RadComboBox consigneeList;
        internal Grid CorrectionReinspectionPanel;
        internal Label CorrectionReinspectionPanel_Header;
        internal CheckBox SurrenderedCheckBox;
        internal StackPanel CorrectedPanel;
        internal CheckBox CorrectionChargeCheckBox;
        internal CheckBox AllOtherResultsCheckBox;
        internal TextBox PreviousNumberTxt;
        internal RadDatePicker PreviousDatePicker;
        internal StackPanel CorrectionPanel;
        internal TextBox CorrectionDueToTxt;
        internal StackPanel ReinspectionPanel;
        internal RadioButton BasisRadioBtn;
        internal RadioButton ReProbeRadioBtn;
        internal Label carrierLabel;
        internal RadComboBox carrierList;
        internal Label sampleMethodLabel;
        internal RadComboBox SampleMethodComboBox;
        internal StackPanel bushelsStackGrid;
        internal Label CarrierLabel;
        internal TextBox CarrierInput;
        internal CheckBox BoolTop;
        internal Label SampleDepthLabel;
        internal TextBox SampleDepth;
        internal CheckBox BoolUserFee;
        internal StackPanel movementStackGrid;
        internal Label movementDefault;
        internal RadComboBox movementList;
        internal CheckBox BoolBottomSampled;
        internal CheckBox BoolStowageExam;
        internal CheckBox BoolDelivery;
        internal Grid accGrid;
        internal TextBox grainCode;
        internal Label TypeLbl;
        internal RadComboBox CommodityComboBox;
        /// <summary>
        /// Class and Subclass start Hidden rather than Collapsed. They still reserve their layout
        /// space, so the Type row does not shift when they are shown.
        /// </summary>
        internal Label ClassLbl;
        internal RadComboBox ClassComboBox;
        internal Label SubclassLbl;
        internal RadComboBox SubclassComboBox;
        /// <summary>
        /// Has seven auto-height rows and three columns. Row 0 holds the legend spanning all
        /// columns, and rows 1 to 6 hold the factors numbered down each column. Factor n goes to
        /// row ((n - 1) % 6) + 1 and column (n - 1) / 6; for example, factor 14 sits at row 2,
        /// column 2.
        /// </summary>
        internal Grid FactorsPanel;
        internal StackPanel legend;
        /// <summary>
        /// Label1 through UnitLbl18 are assigned by CreateFactor through out parameters and are
        /// also registered in the page's name scope under these same names.
        /// </summary>
        internal TextBlock Label1;
        internal TextBox TextBox1;
        internal TextBlock UnitLbl1;
        internal TextBlock Label2;
        internal TextBox TextBox2;
        internal TextBlock UnitLbl2;
        internal TextBlock Label3;
        internal TextBox TextBox3;
        internal TextBlock UnitLbl3;
        internal TextBlock Label4;
        internal TextBox TextBox4;
        internal TextBlock UnitLbl4;
        internal TextBlock Label5;
        internal TextBox TextBox5;
        internal TextBlock UnitLbl5;
        internal TextBlock Label6;
        internal TextBox TextBox6;
        internal TextBlock UnitLbl6;
        internal TextBlock Label7;
        internal TextBox TextBox7;
        internal TextBlock UnitLbl7;
        internal TextBlock Label8;
        internal TextBox TextBox8;
        internal TextBlock UnitLbl8;
        internal TextBlock Label9;
        internal TextBox TextBox9;
        internal TextBlock UnitLbl9;
        internal TextBlock Label10;
        internal TextBox TextBox10;
        internal TextBlock UnitLbl10;
        internal TextBlock Label11;
        internal TextBox TextBox11;
        internal TextBlock UnitLbl11;
        internal TextBlock Label12;
        internal TextBox TextBox12;
        internal TextBlock UnitLbl12;
        internal TextBlock Label13;
        internal TextBox TextBox13;
        internal TextBlock UnitLbl13;
        internal TextBlock Label14;
        internal TextBox TextBox14;
        internal TextBlock UnitLbl14;
        internal TextBlock Label15;
        internal TextBox TextBox15;
        internal TextBlock UnitLbl15;
        internal TextBlock Label16;
        internal TextBox TextBox16;
        internal TextBlock UnitLbl16;
        internal TextBlock Label17;
        internal TextBox TextBox17;
        internal TextBlock UnitLbl17;
        internal TextBlock Label18;
        internal TextBox TextBox18;
        internal TextBlock UnitLbl18;
        internal CheckBox exemptionChckBox;
        internal GroupBox asIsCheckBoxGroup;
        internal Label asIsLabel;
        internal CheckBox asIsCheckBox;
        internal CheckBox specifiedCheckBox;
        internal TextBox SpecifiedTextBox;
        internal Grid VomitoxinPanel;
        internal Grid HotkeyPanel;
        /// <summary>
        /// Both labels read F7 and sit side by side. F7Active starts collapsed, so only F7Deactive
        /// shows at first.
        /// </summary>
        internal Label F7Deactive;
        internal Label F7Active;
        internal Grid GradeDesignationPanel;
        internal RadComboBox UnofficialGradeComboBox;
        internal RadButton SpecialGrades;
        internal CheckBox ForceToSampleGradeCheckbox;
        internal TextBlock SyradexBlackLightLabel;
        internal CheckBox SyradexBlackLightPositiveCheckbox;
        internal CheckBox SyradexBlackLightNegativeCheckbox;
        internal TextBox GrainGrade;
        internal Label quantityLbl;
        internal TextBox Quantity;
        internal CheckBox BoolComposite;
        internal Label countryLabel;
        internal RadComboBox countryList;
        internal TextBox Remarks;
        internal TextBox AutoRemarks;
        internal TextBox Results;
        internal Grid inspectorSericePointGrid;
        internal RadComboBox inspectorList;
        internal RadDatePicker DateOfService;
        internal RadComboBox servicePointList;
        internal CheckBox FreeInspectionCheckbox;
        internal RadButton UnofficialFeesBtn;
        internal Label FeeValidation;
        internal Label FeeTotalLbl;
        /// <summary>
        /// This panel and the other popup panels created by NewPopup start collapsed and centered
        /// over the form.
        /// </summary>
        internal StackPanel RadUnofficialFeesPopup;
        internal RadButton ClearFeesBtn;
        internal RadButton closeUnofficialBtn;
        internal RadGridView UnofficialFeesGrid;
        internal RadGridView SelectedUnofficialFeesGrid;
        internal CheckBox SSPcheckbox;
        internal Grid FeesPanel;
        internal RadGridView FeesGrid;
        internal Label lbluserfees;
        internal StackPanel RadInvoicePopup;
        internal Frame ContentFrame;
        internal StackPanel RadRemarksPopup;
        internal StackPanel RadRemarkPanel;
        internal StackPanel RadShortcutsPopup;
        internal Grid RadShortcutsPopupGrid;
        internal RadButton closeRadShortcutsPopupBtn;
        internal Frame ShortcutContentFrame;
        internal StackPanel RadWeightCertPopup;
        internal Frame WeightCertContentFrame;
        internal RadButton Close;
        internal StackPanel RadSpecialStatementPopup;
        internal Grid radSpecialStatementListGrid;
        internal TextBox SearchTxtBox;
        internal RadButton SearchBtn;
        internal RadButton ClearBtn1;
        internal RadButton closeBtn;
        internal RadGridView SpecialGrid;
        internal StackPanel RadGradeorBetterPopup;
        internal StackPanel gradePanel;
        internal RadButton OrBetterSavebtn;
        internal StackPanel RadIsomerPopup;
        internal RadComboBox RadComboBoxIsomer;
        internal StackPanel RadMgKgGPopup;
        internal RadComboBox RadComboBoxMGKG;
        internal StackPanel RadDuplicatePopup;
        internal RadGridView DuplicateGrid;
        internal StackPanel Rad_IDK_Popup;
        /// <summary>
        /// Stage1RadioBtn is created without a group, and its GroupName "IDK" is set after the
        /// other two buttons exist. Since that happens before the page is shown, all three buttons
        /// are mutually exclusive. All three send their Checked event to Stage1RadioBtn_Checked.
        /// </summary>
        internal RadioButton Stage1RadioBtn;
        internal TextBlock txtBlock1;
        internal RadioButton Stage2_3RadioBtn;
        internal TextBlock txtBlock2;
        internal RadioButton IDKApplicantRequestRadioBtn;
        internal TextBlock txtBlock3;
        internal TextBlock Stage1Label;
        internal TextBlock Stage2Label;
        internal TextBlock WeightGramsLabel;
        internal TextBox Stage1txtBox;
        internal TextBox Stage2txtBox;
        internal TextBox WeighttxtBox;
        internal RadButton IDKSaveBtn;
        internal RadButton IDKCancelBtn;
        internal StackPanel RadStonesPopup;
        internal TextBlock StonesCtLbl;
        internal TextBox StonesCtTxt;
        internal TextBlock StonesUnitCtLbl;
        internal TextBlock StonesPctLbl;
        internal TextBox StonesPctTxt;
        internal TextBlock StonesUnitPctLbl;
        internal RadButton StonesSavebtn;
        internal StackPanel Rad_FUM_Popup;
        internal TextBox FumKitThresholdTxt;
        internal RadioButton QualFum1RadioBtn;
        internal TextBlock txtBlockQualFum1;
        internal RadioButton QualFum2RadioBtn;
        internal TextBlock txtBlockQualFum2;
        internal RadioButton QuanFum1RadioBtn;
        internal TextBlock txtBlockQuanFum1;
        internal RadioButton QuanFum2RadioBtn;
        internal TextBlock txtBlockQuanFum2;
        internal RadioButton QuanFum3RadioBtn;
        internal TextBlock txtBlockQuanFum3;
        internal TextBlock ActualFUMRemarkTxtBlock;
        internal RadButton FUMSaveBtn;
        internal RadButton FUMCancelBtn;
        internal StackPanel Rad_ZEAR_Popup;
        internal RadioButton ZEAR1RadioBtn;
        internal TextBlock txtBlockZear1;
        internal RadioButton ZEAR2RadioBtn;
        internal TextBlock txtBlockZear2;
        internal RadioButton ZEAR3RadioBtn;
        internal TextBlock txtBlockZear3;
        internal RadioButton ZEAR4RadioBtn;
        internal TextBlock txtBlockZear4;
        internal RadButton ZEARSaveBtn;
        internal RadButton ZEARCancelBtn;
        internal StackPanel Rad_RX_CX_Popup;
        /// <summary>
        /// RXBtn and CXBtn reuse the click handlers of ReInspectBtn and CorrectBtn. Choosing in
        /// this popup therefore runs the same code as the buttons in the pan ticket row.
        /// </summary>
        internal RadButton DuplicateOKBtn;
        internal RadButton RXBtn;
        internal RadButton CXBtn;
        internal StackPanel RadOdorPopup;
        internal RadComboBox OdorComboBox;
        internal RadComboBox odorComboBoxYesNo;
        internal TextBlock odorComboBoxYesNoLblSelected;
        internal RadButton RadOdorPopupCloseBtn;
        internal StackPanel RadUnitsPopup;
        internal RadGridView UnitsGrid;
        internal StackPanel RadFeeQtyPopup;
        internal TextBox txtFeeQty;
        internal StackPanel RadAflatoxinPopup;
        internal RadGridView AflatoxinGrid;
        internal StackPanel RadAflatoxinKitPopup;
        internal RadComboBox KitComboBox;
        internal StackPanel RadWeightSelectionPopup;
        internal RadComboBox WeightComboBox;
        internal StackPanel StarlinkPopupPanel;
        internal RadComboBox StarlinkComboBox;
        internal RadComboBox PosNegComboBox;
        internal StackPanel SpecialGradesStackPanel;
        internal RadGridView SpecialGradesGrid;

        /// <summary>
        /// Order matters here. The name scope is set first so that the RegisterName calls in
        /// CreateFactor have a scope to register into. commodityCertGrid is assigned before any
        /// NewPopup call, because NewPopup adds to it. Controls are added to the form in
        /// top-to-bottom visual order. The Enter button is kept only in a local variable because
        /// nothing but its click handler refers to it.
        /// </summary>
        private void InitializeComponent()
        {
            NameScope.SetNameScope(this, new NameScope());
            KeyDown += CertPage_KeyDown;
            Unloaded += Page_Unloaded;
            Loaded += Page_Loaded;

            commodityCertGrid = new Grid();
            Content = commodityCertGrid;

            var form = new StackPanel();
            commodityCertGrid.Children.Add(new ScrollViewer { VerticalScrollBarVisibility = ScrollBarVisibility.Auto, Content = form });

            // Title and command buttons
            var toolbar = NewRow(form);
            TitleBanner = AddTo(toolbar, new TextBlock { FontSize = 18, VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(0, 0, 10, 0) });
            EditBtn = AddTo(toolbar, NewButton("Edit"));
            EditBtn.Click += Button_Edit;
            deleteBtn = AddTo(toolbar, NewButton("Delete"));
            deleteBtn.Click += Button_Delete;
            SaveBtn = AddTo(toolbar, NewButton("Save"));
            SaveBtn.Click += Button_Save;
            ClearBtn = AddTo(toolbar, NewButton("Clear"));
            ClearBtn.Click += Button_Clear;
            var enterBtn = AddTo(toolbar, NewButton("Enter"));
            enterBtn.Click += Button_Enter;
            CloseBtn = AddTo(toolbar, NewButton("Close"));
            CloseBtn.Click += Button_Close;

            certColorBar = AddTo(form, new Grid { MinHeight = 20 });
            certColorLabel = AddTo(certColorBar, new TextBlock { HorizontalAlignment = HorizontalAlignment.Center });

            // Pan ticket
            var panTicketRow = NewRow(form);
            PanTicketNumLabel = AddTo(panTicketRow, new Label { Content = "Pan Ticket #" });
            panTicketGrid = AddTo(panTicketRow, new Grid());
            var panTicketPanel = AddTo(panTicketGrid, new StackPanel { Orientation = Orientation.Horizontal });
            CorrectBtn = AddTo(panTicketPanel, NewButton("Correct"));
            CorrectBtn.Click += CorrectBtn_Click;
            ReInspectBtn = AddTo(panTicketPanel, NewButton("Reinspect"));
            ReInspectBtn.Click += ReInspectBtn_Click;
            PanTicketNum = AddTo(panTicketPanel, new TextBox { Width = 120 });
            PanTicketNum.PreviewKeyDown += PanTicketNum_KeyDown;
            PanTicketNum.LostFocus += PanTicketNum_LostFocus;

            // Applicant, location and sample
            var applicantRow = NewRow(form);
            AddTo(applicantRow, new Label { Content = "Applicant" });
            companyList = AddTo(applicantRow, new RadComboBox { Width = 200, IsEditable = true, DisplayMemberPath = "Name", SelectedValuePath = "CustomerConfigId" });
            companyList.GotFocus += customerList_GotFocus;
            companyList.SelectionChanged += companyList_SelectionChanged;
            companyList.KeyUp += CustomerListKeyUp;
            companyList.PreviewKeyDown += companyList_PreviewKeyDown;
            companyList.LostFocus += companyList_LostFocus;
            companyList.DropDownOpened += companyList_DropDownOpened;
            locationListLabel = AddTo(applicantRow, new Label { Content = "Location" });
            locationList = AddTo(applicantRow, new RadComboBox { Width = 200, IsEditable = true, DisplayMemberPath = "Location", SelectedValuePath = "CustomerConfigId" });
            locationList.GotFocus += locationList_GotFocus;
            locationList.KeyUp += LocationListKeyUp;
            locationList.PreviewKeyDown += locationList_PreviewKeyDown;
            locationList.LostFocus += locationList_LostFocus;

            var sampleRow = NewRow(form);
            DateOfSampleLabel = AddTo(sampleRow, new Label { Content = "Date of Sample" });
            DateOfSample = AddTo(sampleRow, new RadDatePicker { Width = 120 });
            DateOfSample.LostFocus += DateOfSample_LostFocus;
            DateOfSample.PreviewKeyDown += DateOfSample_PreviewKeyDown;
            AddTo(sampleRow, new Label { Content = "Permit #" });
            PermitNumber = AddTo(sampleRow, new TextBox { Width = 100 });
            PermitNumber.PreviewKeyDown += PermitNumber_PreviewKeyDown;
            AddTo(sampleRow, new Label { Content = "Identification" });
            Identification = AddTo(sampleRow, new TextBox { Width = 150 });
            Identification.PreviewKeyDown += Identification_PreviewKeyDown;
            Identification.LostFocus += Identification_LostFocus;
            Identification.TextChanged += Identification_TextChanged;
            AddTo(sampleRow, new Label { Content = "Consignee" });
            consigneeList = AddTo(sampleRow, new RadComboBox { Width = 200, IsEditable = true, DisplayMemberPath = "Name", SelectedValuePath = "ConsigneeId" });
            consigneeList.KeyUp += ConsigneeListKeyUp;
            consigneeList.PreviewKeyDown += consigneeList_PreviewKeyDown;
            consigneeList.SelectionChanged += consigneeList_SelectionChanged;
            consigneeList.LostFocus += consigneeList_LostFocus;

            // Correction / reinspection
            CorrectionReinspectionPanel = AddTo(form, new Grid { Visibility = Visibility.Collapsed });
            var correctionStack = AddTo(CorrectionReinspectionPanel, new StackPanel());
            CorrectionReinspectionPanel_Header = AddTo(correctionStack, new Label { FontWeight = FontWeights.Bold });
            SurrenderedCheckBox = AddTo(correctionStack, new CheckBox { Content = "Surrendered" });
            SurrenderedCheckBox.Checked += SurrenderedCheckBox_Checked;
            SurrenderedCheckBox.Unchecked += SurrenderedCheckBox_Unchecked;
            CorrectedPanel = AddTo(correctionStack, new StackPanel { Orientation = Orientation.Horizontal });
            CorrectionChargeCheckBox = AddTo(CorrectedPanel, new CheckBox { Content = "Correction Charge" });
            AllOtherResultsCheckBox = AddTo(CorrectedPanel, new CheckBox { Content = "All Other Results" });
            AllOtherResultsCheckBox.Checked += AllOtherResultsCheckBox_Checked;
            AllOtherResultsCheckBox.Unchecked += AllOtherResultsCheckBox_Unchecked;
            PreviousNumberTxt = AddTo(CorrectedPanel, new TextBox { Width = 100 });
            PreviousDatePicker = AddTo(CorrectedPanel, new RadDatePicker { Width = 120 });
            PreviousDatePicker.PreviewKeyDown += PreviousDatePicker_PreviewKeyDown;
            CorrectionPanel = AddTo(correctionStack, new StackPanel { Orientation = Orientation.Horizontal });
            AddTo(CorrectionPanel, new Label { Content = "Correction Due To" });
            CorrectionDueToTxt = AddTo(CorrectionPanel, new TextBox { Width = 300 });
            CorrectionDueToTxt.LostFocus += CorrectionDueToTxt_LostFocus;
            ReinspectionPanel = AddTo(correctionStack, new StackPanel { Orientation = Orientation.Horizontal });
            BasisRadioBtn = AddTo(ReinspectionPanel, new RadioButton { Content = "Basis" });
            BasisRadioBtn.Checked += BasisRadioBtn_Checked;
            ReProbeRadioBtn = AddTo(ReinspectionPanel, new RadioButton { Content = "Reprobe" });
            ReProbeRadioBtn.Checked += ReProbeRadioBtn_Checked;

            // Carrier and sampling
            var carrierRow = NewRow(form);
            carrierLabel = AddTo(carrierRow, new Label { Content = "Carrier" });
            carrierList = AddTo(carrierRow, new RadComboBox { Width = 150, DisplayMemberPath = "CarrierType", SelectedValuePath = "GrainCarrierId" });
            carrierList.PreviewKeyDown += carrierList_PreviewKeyDown;
            carrierList.SelectionChanged += carrierList_SelectionChanged;
            carrierList.LostFocus += carrierList_LostFocus;
            sampleMethodLabel = AddTo(carrierRow, new Label { Content = "Sample Method" });
            SampleMethodComboBox = AddTo(carrierRow, new RadComboBox { Width = 150, DisplayMemberPath = "ProbeMethod", SelectedValuePath = "SampleMethodId" });
            SampleMethodComboBox.PreviewKeyDown += SampleMethodComboBox_PreviewKeyDown;
            SampleMethodComboBox.SelectionChanged += SampleMethodComboBox_SelectionChanged;
            SampleMethodComboBox.KeyDown += SampleMethodComboBox_KeyDown;
            SampleMethodComboBox.LostFocus += SampleMethodComboBox_LostFocus;

            bushelsStackGrid = AddTo(form, new StackPanel { Orientation = Orientation.Horizontal });
            CarrierLabel = AddTo(bushelsStackGrid, new Label { Content = "Carrier ID", Visibility = Visibility.Collapsed });
            CarrierInput = AddTo(bushelsStackGrid, new TextBox { Width = 100, Visibility = Visibility.Collapsed });
            CarrierInput.PreviewKeyDown += CarrierInput_PreviewKeyDown;
            BoolTop = AddTo(bushelsStackGrid, new CheckBox { Content = "Top" });
            BoolTop.Click += BoolTop_Click;
            BoolTop.PreviewKeyDown += BoolTop_PreviewKeyDown;
            SampleDepthLabel = AddTo(bushelsStackGrid, new Label { Content = "Sample Depth", Visibility = Visibility.Collapsed });
            SampleDepth = AddTo(bushelsStackGrid, new TextBox { Width = 60, Visibility = Visibility.Collapsed });
            SampleDepth.PreviewKeyDown += SampleDepth_PreviewKeyDown;
            BoolUserFee = AddTo(bushelsStackGrid, new CheckBox { Content = "User Fee" });
            BoolUserFee.PreviewKeyDown += BoolUserFee_PreviewKeyDown;
            BoolUserFee.Click += BoolUserFee_Click;

            movementStackGrid = AddTo(form, new StackPanel { Orientation = Orientation.Horizontal });
            movementDefault = AddTo(movementStackGrid, new Label { Content = "Movement" });
            movementList = AddTo(movementStackGrid, new RadComboBox { Width = 150 });
            movementList.PreviewKeyDown += movementList_PreviewKeyDown;
            movementList.SelectionChanged += movementList_SelectionChanged;
            BoolBottomSampled = AddTo(movementStackGrid, new CheckBox { Content = "Bottom Sampled" });
            BoolBottomSampled.PreviewKeyDown += BoolBottomSampled_PreviewKeyDown;
            BoolBottomSampled.Click += BoolBottomSampled_Click;
            BoolStowageExam = AddTo(movementStackGrid, new CheckBox { Content = "Stowage Exam" });
            BoolStowageExam.Click += BoolStowageExam_Click;
            BoolStowageExam.PreviewKeyDown += BoolStowageExam_PreviewKeyDown;
            BoolDelivery = AddTo(movementStackGrid, new CheckBox { Content = "Delivery" });
            BoolDelivery.PreviewKeyDown += BoolDelivery_PreviewKeyDown;
            BoolDelivery.Click += BoolDelivery_Click;

            // Commodity
            accGrid = AddTo(form, new Grid());
            var commodityRow = AddTo(accGrid, new StackPanel { Orientation = Orientation.Horizontal });
            AddTo(commodityRow, new Label { Content = "Grain Code" });
            grainCode = AddTo(commodityRow, new TextBox { Width = 60 });
            grainCode.LostFocus += grainCode_LostFocus;
            grainCode.PreviewKeyDown += grainCode_PreviewKeyDown;
            TypeLbl = AddTo(commodityRow, new Label { Content = "Type" });
            CommodityComboBox = AddTo(commodityRow, new RadComboBox { Width = 150, DisplayMemberPath = "Name", SelectedValuePath = "CommodityId" });
            CommodityComboBox.PreviewKeyDown += CommodityComboBox_PreviewKeyDown;
            CommodityComboBox.SelectionChanged += CommodityComboBox_SelectionChanged;
            ClassLbl = AddTo(commodityRow, new Label { Content = "Class", Visibility = Visibility.Hidden });
            ClassComboBox = AddTo(commodityRow, new RadComboBox { Width = 150, DisplayMemberPath = "Name", SelectedValuePath = "ClassId", Visibility = Visibility.Hidden });
            ClassComboBox.PreviewKeyDown += ClassComboBox_PreviewKeyDown;
            ClassComboBox.SelectionChanged += ClassComboBox_SelectionChanged;
            SubclassLbl = AddTo(commodityRow, new Label { Content = "Subclass", Visibility = Visibility.Hidden });
            SubclassComboBox = AddTo(commodityRow, new RadComboBox { Width = 150, DisplayMemberPath = "Name", SelectedValuePath = "SubclassId", Visibility = Visibility.Hidden });
            SubclassComboBox.SelectionChanged += SubclassComboBox_SelectionChanged;
            SubclassComboBox.PreviewKeyDown += SubclassComboBox_PreviewKeyDown;

            // Factors, six rows by three columns
            FactorsPanel = AddTo(form, new Grid());
            for (int i = 0; i < 7; i++)
            {
                FactorsPanel.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
            }
            for (int i = 0; i < 3; i++)
            {
                FactorsPanel.ColumnDefinitions.Add(new ColumnDefinition());
            }
            legend = AddTo(FactorsPanel, new StackPanel { Orientation = Orientation.Horizontal });
            Grid.SetColumnSpan(legend, 3);
            CreateFactor(1, 0, "1", out Label1, out TextBox1, out UnitLbl1);
            CreateFactor(1, 1, "7", out Label7, out TextBox7, out UnitLbl7);
            CreateFactor(1, 2, "13", out Label13, out TextBox13, out UnitLbl13);
            CreateFactor(2, 0, "2", out Label2, out TextBox2, out UnitLbl2);
            CreateFactor(2, 1, "8", out Label8, out TextBox8, out UnitLbl8);
            CreateFactor(2, 2, "14", out Label14, out TextBox14, out UnitLbl14);
            CreateFactor(3, 0, "3", out Label3, out TextBox3, out UnitLbl3);
            CreateFactor(3, 1, "9", out Label9, out TextBox9, out UnitLbl9);
            CreateFactor(3, 2, "15", out Label15, out TextBox15, out UnitLbl15);
            CreateFactor(4, 0, "4", out Label4, out TextBox4, out UnitLbl4);
            CreateFactor(4, 1, "10", out Label10, out TextBox10, out UnitLbl10);
            CreateFactor(4, 2, "16", out Label16, out TextBox16, out UnitLbl16);
            CreateFactor(5, 0, "5", out Label5, out TextBox5, out UnitLbl5);
            CreateFactor(5, 1, "11", out Label11, out TextBox11, out UnitLbl11);
            CreateFactor(5, 2, "17", out Label17, out TextBox17, out UnitLbl17);
            CreateFactor(6, 0, "6", out Label6, out TextBox6, out UnitLbl6);
            CreateFactor(6, 1, "12", out Label12, out TextBox12, out UnitLbl12);
            CreateFactor(6, 2, "18", out Label18, out TextBox18, out UnitLbl18);

            // Exemption and as-is
            var exemptionRow = NewRow(form);
            exemptionChckBox = AddTo(exemptionRow, new CheckBox { Content = "Exemption" });
            exemptionChckBox.Checked += exemptionChckBox_Checked;
            exemptionChckBox.Unchecked += exemptionChckBox_Unchecked;
            asIsCheckBoxGroup = AddTo(exemptionRow, new GroupBox { Visibility = Visibility.Collapsed });
            var asIsPanel = new StackPanel { Orientation = Orientation.Horizontal };
            asIsCheckBoxGroup.Content = asIsPanel;
            asIsLabel = AddTo(asIsPanel, new Label { Content = "As Is" });
            asIsCheckBox = AddTo(asIsPanel, new CheckBox { Content = "As Is" });
            asIsCheckBox.Checked += asIsCheckBox_Checked;
            asIsCheckBox.Unchecked += asIsCheckBox_Unchecked;
            specifiedCheckBox = AddTo(asIsPanel, new CheckBox { Content = "Specified" });
            specifiedCheckBox.Checked += specifiedCheckBox_Checked;
            specifiedCheckBox.Unchecked += specifiedCheckBox_Unchecked;
            SpecifiedTextBox = AddTo(asIsPanel, new TextBox { Width = 150, Visibility = Visibility.Collapsed });
            SpecifiedTextBox.TextChanged += SpecifiedTextBox_TextChanged;

            VomitoxinPanel = AddTo(form, new Grid { Visibility = Visibility.Collapsed });

            HotkeyPanel = AddTo(form, new Grid());
            var hotkeyStack = AddTo(HotkeyPanel, new StackPanel { Orientation = Orientation.Horizontal });
            F7Deactive = AddTo(hotkeyStack, new Label { Content = "F7" });
            F7Active = AddTo(hotkeyStack, new Label { Content = "F7", Visibility = Visibility.Collapsed });

            // Grade
            GradeDesignationPanel = AddTo(form, new Grid());
            var gradeStack = AddTo(GradeDesignationPanel, new StackPanel { Orientation = Orientation.Horizontal });
            UnofficialGradeComboBox = AddTo(gradeStack, new RadComboBox { Width = 150, DisplayMemberPath = "GradeValue", SelectedValuePath = "GradeValue" });
            UnofficialGradeComboBox.SelectionChanged += UnofficialGradeComboBox_SelectionChanged;
            SpecialGrades = AddTo(gradeStack, NewButton("Special Grades"));
            SpecialGrades.Click += SpecialGrades_Click;
            ForceToSampleGradeCheckbox = AddTo(gradeStack, new CheckBox { Content = "Force to Sample Grade" });
            ForceToSampleGradeCheckbox.Checked += ForceToSampleGradeCheckbox_Checked;
            ForceToSampleGradeCheckbox.Unchecked += ForceToSampleGradeCheckbox_Unchecked;
            SyradexBlackLightLabel = AddTo(gradeStack, new TextBlock { Text = "Black Light", VerticalAlignment = VerticalAlignment.Center, Visibility = Visibility.Collapsed });
            SyradexBlackLightPositiveCheckbox = AddTo(gradeStack, new CheckBox { Content = "Positive", Visibility = Visibility.Collapsed });
            SyradexBlackLightPositiveCheckbox.Click += SyradexBlackLightCheckbox_Click;
            SyradexBlackLightNegativeCheckbox = AddTo(gradeStack, new CheckBox { Content = "Negative", Visibility = Visibility.Collapsed });
            SyradexBlackLightNegativeCheckbox.Click += SyradexBlackLightCheckbox_Click;
            GrainGrade = AddTo(gradeStack, new TextBox { Width = 300, IsReadOnly = true });

            var quantityRow = NewRow(form);
            quantityLbl = AddTo(quantityRow, new Label { Content = "Quantity" });
            Quantity = AddTo(quantityRow, new TextBox { Width = 100 });
            Quantity.PreviewKeyDown += Quantity_PreviewKeyDown;
            BoolComposite = AddTo(quantityRow, new CheckBox { Content = "Composite" });
            BoolComposite.PreviewKeyDown += BoolComposite_PreviewKeyDown;
            BoolComposite.Click += BoolComposite_Click;
            countryLabel = AddTo(quantityRow, new Label { Content = "Country", Visibility = Visibility.Collapsed });
            countryList = AddTo(quantityRow, new RadComboBox { Width = 150, DisplayMemberPath = "Country", SelectedValuePath = "ExportCountryId", Visibility = Visibility.Collapsed });
            countryList.PreviewKeyDown += countryList_PreviewKeyDown;

            // Remarks and results
            AddTo(form, new Label { Content = "Remarks" });
            Remarks = AddTo(form, new TextBox { AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, MinHeight = 50 });
            Remarks.PreviewKeyDown += Remarks_PreviewKeyDown;
            AutoRemarks = AddTo(form, new TextBox { IsReadOnly = true, TextWrapping = TextWrapping.Wrap, MinHeight = 50 });
            Results = AddTo(form, new TextBox { IsReadOnly = true, TextWrapping = TextWrapping.Wrap, MinHeight = 50 });

            // Inspector and service point
            inspectorSericePointGrid = AddTo(form, new Grid());
            var inspectorStack = AddTo(inspectorSericePointGrid, new StackPanel { Orientation = Orientation.Horizontal });
            AddTo(inspectorStack, new Label { Content = "Inspector" });
            inspectorList = AddTo(inspectorStack, new RadComboBox { Width = 150, IsEditable = true, DisplayMemberPath = "Name", SelectedValuePath = "InspectorId" });
            inspectorList.KeyUp += InspectorListKeyUp;
            inspectorList.LostFocus += inspectorList_LostFocus;
            inspectorList.GotFocus += inspectorList_GotFocus;
            inspectorList.PreviewKeyDown += inspectorList_PreviewKeyDown;
            inspectorList.DropDownOpened += inspectorList_DropDownOpened;
            AddTo(inspectorStack, new Label { Content = "Date of Service" });
            DateOfService = AddTo(inspectorStack, new RadDatePicker { Width = 120 });
            DateOfService.LostFocus += DateOfService_LostFocus;
            DateOfService.PreviewKeyDown += DateOfService_PreviewKeyDown;
            AddTo(inspectorStack, new Label { Content = "Service Point" });
            servicePointList = AddTo(inspectorStack, new RadComboBox { Width = 150, IsEditable = true, DisplayMemberPath = "Name", SelectedValuePath = "ServicePointId" });
            servicePointList.PreviewKeyDown += servicePointList_PreviewKeyDown;
            servicePointList.GotFocus += servicepointList_GotFocus;
            servicePointList.LostFocus += servicePointList_LostFocus;
            servicePointList.KeyUp += servicePointList_KeyUp;
            FreeInspectionCheckbox = AddTo(inspectorStack, new CheckBox { Content = "Free Inspection" });
            FreeInspectionCheckbox.PreviewKeyDown += FreeInspectionCheckbox_PreviewKeyDown;
            UnofficialFeesBtn = AddTo(inspectorStack, NewButton("Unofficial Fees"));
            UnofficialFeesBtn.Click += UnofficialFeesBtn_Click;
            FeeValidation = AddTo(inspectorStack, new Label { Foreground = Brushes.Red });
            FeeTotalLbl = AddTo(inspectorStack, new Label());

            // Fees
            FeesPanel = AddTo(form, new Grid());
            var feesStack = AddTo(FeesPanel, new StackPanel());
            lbluserfees = AddTo(feesStack, new Label { Content = "User Fees" });
            FeesGrid = AddTo(feesStack, NewGridView());
            FeesGrid.MouseDoubleClick += FeeGrid_MouseDoubleClick;
            FeesGrid.CellEditEnded += FeeGrid_CellEditEnded;

            // Unofficial fees popup
            RadUnofficialFeesPopup = NewPopup();
            var unofficialButtons = NewRow(RadUnofficialFeesPopup);
            ClearFeesBtn = AddTo(unofficialButtons, NewButton("Clear"));
            ClearFeesBtn.Click += ClearFeesBtn_Click;
            closeUnofficialBtn = AddTo(unofficialButtons, NewButton("Close"));
            closeUnofficialBtn.Click += closeUnofficialBtn_Click;
            UnofficialFeesGrid = AddTo(RadUnofficialFeesPopup, NewGridView());
            UnofficialFeesGrid.KeyDown += Grid_KeyDown;
            UnofficialFeesGrid.GotFocus += UnofficialFeesGrid_GotFocus;
            UnofficialFeesGrid.MouseDoubleClick += UnofficialFeesGrid_MouseDoubleClick;
            SelectedUnofficialFeesGrid = AddTo(RadUnofficialFeesPopup, NewGridView());
            SelectedUnofficialFeesGrid.GotFocus += SelectedUnofficialFeesGrid_GotFocus;
            SelectedUnofficialFeesGrid.KeyDown += GridSelected_KeyDown;
            SSPcheckbox = AddTo(RadUnofficialFeesPopup, new CheckBox { Content = "SSP" });

            // Invoice popup
            RadInvoicePopup = NewPopup();
            ContentFrame = AddTo(RadInvoicePopup, new Frame { NavigationUIVisibility = System.Windows.Navigation.NavigationUIVisibility.Hidden });

            // Remarks popup
            RadRemarksPopup = NewPopup();
            RadRemarkPanel = AddTo(RadRemarksPopup, new StackPanel());

            // Shortcuts popup
            RadShortcutsPopup = NewPopup();
            RadShortcutsPopupGrid = AddTo(RadShortcutsPopup, new Grid());
            var shortcutsStack = AddTo(RadShortcutsPopupGrid, new StackPanel());
            closeRadShortcutsPopupBtn = AddTo(shortcutsStack, NewButton("Close"));
            closeRadShortcutsPopupBtn.Click += closeRadShortcutsPopupBtn_RadShortcutsPopup;
            ShortcutContentFrame = AddTo(shortcutsStack, new Frame { NavigationUIVisibility = System.Windows.Navigation.NavigationUIVisibility.Hidden });

            // Weight certificate popup
            RadWeightCertPopup = NewPopup();
            WeightCertContentFrame = AddTo(RadWeightCertPopup, new Frame { NavigationUIVisibility = System.Windows.Navigation.NavigationUIVisibility.Hidden });
            Close = AddTo(RadWeightCertPopup, NewButton("Close"));
            Close.Click += Close_Click;

            // Special statement popup
            RadSpecialStatementPopup = NewPopup();
            radSpecialStatementListGrid = AddTo(RadSpecialStatementPopup, new Grid());
            var searchStack = AddTo(radSpecialStatementListGrid, new StackPanel { Orientation = Orientation.Horizontal });
            SearchTxtBox = AddTo(searchStack, new TextBox { Width = 200 });
            SearchTxtBox.KeyDown += SearchTxtBox_KeyDown;
            SearchBtn = AddTo(searchStack, NewButton("Search"));
            SearchBtn.Click += SearchBtn_Click;
            ClearBtn1 = AddTo(searchStack, NewButton("Clear"));
            ClearBtn1.Click += ClearBtn1_Click;
            closeBtn = AddTo(searchStack, NewButton("Close"));
            closeBtn.Click += closeBtn_RadSpecialStatementPopup;
            SpecialGrid = AddTo(RadSpecialStatementPopup, NewGridView());
            SpecialGrid.MouseDoubleClick += RemarksGrid_MouseDoubleClick;

            // Grade or better popup
            RadGradeorBetterPopup = NewPopup();
            gradePanel = AddTo(RadGradeorBetterPopup, new StackPanel());
            OrBetterSavebtn = AddTo(RadGradeorBetterPopup, NewButton("Save"));
            OrBetterSavebtn.Click += orBetterSaveClose;

            // Isomer popup
            RadIsomerPopup = NewPopup();
            RadComboBoxIsomer = AddTo(RadIsomerPopup, new RadComboBox { Width = 150 });

            // mg/kg popup
            RadMgKgGPopup = NewPopup();
            RadComboBoxMGKG = AddTo(RadMgKgGPopup, new RadComboBox { Width = 150 });

            // Duplicate popup
            RadDuplicatePopup = NewPopup();
            DuplicateGrid = AddTo(RadDuplicatePopup, NewGridView());
            DuplicateGrid.MouseDoubleClick += RadDuplicatePopup_MouseDoubleClick;

            // Insect damaged kernels popup
            Rad_IDK_Popup = NewPopup();
            var idkStage1Row = NewRow(Rad_IDK_Popup);
            Stage1RadioBtn = AddTo(idkStage1Row, new RadioButton());
            Stage1RadioBtn.Checked += Stage1RadioBtn_Checked;
            txtBlock1 = AddTo(idkStage1Row, new TextBlock { Text = "Stage 1" });
            var idkStage2Row = NewRow(Rad_IDK_Popup);
            Stage2_3RadioBtn = AddTo(idkStage2Row, new RadioButton { GroupName = "IDK" });
            Stage2_3RadioBtn.Checked += Stage1RadioBtn_Checked;
            txtBlock2 = AddTo(idkStage2Row, new TextBlock { Text = "Stage 2 and 3" });
            var idkRequestRow = NewRow(Rad_IDK_Popup);
            IDKApplicantRequestRadioBtn = AddTo(idkRequestRow, new RadioButton { GroupName = "IDK" });
            IDKApplicantRequestRadioBtn.Checked += Stage1RadioBtn_Checked;
            txtBlock3 = AddTo(idkRequestRow, new TextBlock { Text = "Applicant Request" });
            Stage1RadioBtn.GroupName = "IDK";
            var idkStage1Input = NewRow(Rad_IDK_Popup);
            Stage1Label = AddTo(idkStage1Input, new TextBlock { Text = "Stage 1", Width = 100 });
            Stage1txtBox = AddTo(idkStage1Input, new TextBox { Width = 80 });
            Stage1txtBox.TextChanged += TextBox_TextChanged;
            var idkStage2Input = NewRow(Rad_IDK_Popup);
            Stage2Label = AddTo(idkStage2Input, new TextBlock { Text = "Stage 2", Width = 100 });
            Stage2txtBox = AddTo(idkStage2Input, new TextBox { Width = 80 });
            Stage2txtBox.TextChanged += TextBox_TextChanged;
            var idkWeightInput = NewRow(Rad_IDK_Popup);
            WeightGramsLabel = AddTo(idkWeightInput, new TextBlock { Text = "Weight (grams)", Width = 100 });
            WeighttxtBox = AddTo(idkWeightInput, new TextBox { Width = 80 });
            WeighttxtBox.TextChanged += TextBox_TextChanged;
            var idkButtons = NewRow(Rad_IDK_Popup);
            IDKSaveBtn = AddTo(idkButtons, NewButton("Save"));
            IDKSaveBtn.Click += IDKSaveBtn_Click;
            IDKCancelBtn = AddTo(idkButtons, NewButton("Cancel"));
            IDKCancelBtn.Click += IDKCancelBtn_Click;

            // Stones popup
            RadStonesPopup = NewPopup();
            var stonesCountRow = NewRow(RadStonesPopup);
            StonesCtLbl = AddTo(stonesCountRow, new TextBlock { Text = "Stones", Width = 80 });
            StonesCtTxt = AddTo(stonesCountRow, new TextBox { Width = 80 });
            StonesUnitCtLbl = AddTo(stonesCountRow, new TextBlock { Text = "ct" });
            var stonesPercentRow = NewRow(RadStonesPopup);
            StonesPctLbl = AddTo(stonesPercentRow, new TextBlock { Text = "Stones", Width = 80 });
            StonesPctTxt = AddTo(stonesPercentRow, new TextBox { Width = 80 });
            StonesUnitPctLbl = AddTo(stonesPercentRow, new TextBlock { Text = "%" });
            StonesSavebtn = AddTo(RadStonesPopup, NewButton("Save"));
            StonesSavebtn.Click += StonesSavebtn_Click;

            // Fumonisin popup
            Rad_FUM_Popup = NewPopup();
            var fumThresholdRow = NewRow(Rad_FUM_Popup);
            AddTo(fumThresholdRow, new TextBlock { Text = "Kit Threshold" });
            FumKitThresholdTxt = AddTo(fumThresholdRow, new TextBox { Width = 80 });
            FumKitThresholdTxt.TextChanged += FumKitThresholdTxt_TextChanged;
            var fumQual1Row = NewRow(Rad_FUM_Popup);
            QualFum1RadioBtn = AddTo(fumQual1Row, new RadioButton { GroupName = "FUM" });
            QualFum1RadioBtn.Checked += FUMRadioBtn_Checked;
            txtBlockQualFum1 = AddTo(fumQual1Row, new TextBlock());
            var fumQual2Row = NewRow(Rad_FUM_Popup);
            QualFum2RadioBtn = AddTo(fumQual2Row, new RadioButton { GroupName = "FUM" });
            QualFum2RadioBtn.Checked += FUMRadioBtn_Checked;
            txtBlockQualFum2 = AddTo(fumQual2Row, new TextBlock());
            var fumQuan1Row = NewRow(Rad_FUM_Popup);
            QuanFum1RadioBtn = AddTo(fumQuan1Row, new RadioButton { GroupName = "FUM" });
            QuanFum1RadioBtn.Checked += FUMRadioBtn_Checked;
            txtBlockQuanFum1 = AddTo(fumQuan1Row, new TextBlock());
            var fumQuan2Row = NewRow(Rad_FUM_Popup);
            QuanFum2RadioBtn = AddTo(fumQuan2Row, new RadioButton { GroupName = "FUM" });
            QuanFum2RadioBtn.Checked += FUMRadioBtn_Checked;
            txtBlockQuanFum2 = AddTo(fumQuan2Row, new TextBlock());
            var fumQuan3Row = NewRow(Rad_FUM_Popup);
            QuanFum3RadioBtn = AddTo(fumQuan3Row, new RadioButton { GroupName = "FUM" });
            QuanFum3RadioBtn.Checked += FUMRadioBtn_Checked;
            txtBlockQuanFum3 = AddTo(fumQuan3Row, new TextBlock());
            ActualFUMRemarkTxtBlock = AddTo(Rad_FUM_Popup, new TextBlock { TextWrapping = TextWrapping.Wrap });
            var fumButtons = NewRow(Rad_FUM_Popup);
            FUMSaveBtn = AddTo(fumButtons, NewButton("Save"));
            FUMSaveBtn.Click += FUMSaveBtn_Click;
            FUMCancelBtn = AddTo(fumButtons, NewButton("Cancel"));
            FUMCancelBtn.Click += FUMCancelBtn_Click;

            // Zearalenone popup
            Rad_ZEAR_Popup = NewPopup();
            var zear1Row = NewRow(Rad_ZEAR_Popup);
            ZEAR1RadioBtn = AddTo(zear1Row, new RadioButton { GroupName = "ZEAR" });
            ZEAR1RadioBtn.Checked += ZEARRadioBtn_Checked;
            txtBlockZear1 = AddTo(zear1Row, new TextBlock());
            var zear2Row = NewRow(Rad_ZEAR_Popup);
            ZEAR2RadioBtn = AddTo(zear2Row, new RadioButton { GroupName = "ZEAR" });
            ZEAR2RadioBtn.Checked += ZEARRadioBtn_Checked;
            txtBlockZear2 = AddTo(zear2Row, new TextBlock());
            var zear3Row = NewRow(Rad_ZEAR_Popup);
            ZEAR3RadioBtn = AddTo(zear3Row, new RadioButton { GroupName = "ZEAR" });
            ZEAR3RadioBtn.Checked += ZEARRadioBtn_Checked;
            txtBlockZear3 = AddTo(zear3Row, new TextBlock());
            var zear4Row = NewRow(Rad_ZEAR_Popup);
            ZEAR4RadioBtn = AddTo(zear4Row, new RadioButton { GroupName = "ZEAR" });
            ZEAR4RadioBtn.Checked += ZEARRadioBtn_Checked;
            txtBlockZear4 = AddTo(zear4Row, new TextBlock());
            var zearButtons = NewRow(Rad_ZEAR_Popup);
            ZEARSaveBtn = AddTo(zearButtons, NewButton("Save"));
            ZEARSaveBtn.Click += ZearSaveBtn_Click;
            ZEARCancelBtn = AddTo(zearButtons, NewButton("Cancel"));
            ZEARCancelBtn.Click += ZearCancelBtn_Click;

            // Reinspection / correction choice popup
            Rad_RX_CX_Popup = NewPopup();
            var rxCxButtons = NewRow(Rad_RX_CX_Popup);
            DuplicateOKBtn = AddTo(rxCxButtons, NewButton("OK"));
            DuplicateOKBtn.Click += myFocus;
            RXBtn = AddTo(rxCxButtons, NewButton("Reinspect"));
            RXBtn.Click += ReInspectBtn_Click;
            CXBtn = AddTo(rxCxButtons, NewButton("Correct"));
            CXBtn.Click += CorrectBtn_Click;

            // Odor popup
            RadOdorPopup = NewPopup();
            OdorComboBox = AddTo(RadOdorPopup, new RadComboBox { Width = 150 });
            odorComboBoxYesNo = AddTo(RadOdorPopup, new RadComboBox { Width = 150 });
            odorComboBoxYesNoLblSelected = AddTo(RadOdorPopup, new TextBlock());
            RadOdorPopupCloseBtn = AddTo(RadOdorPopup, NewButton("Close"));
            RadOdorPopupCloseBtn.Click += RadOdorPopupCloseBtn_Click;

            // Units popup
            RadUnitsPopup = NewPopup();
            UnitsGrid = AddTo(RadUnitsPopup, NewGridView());
            UnitsGrid.MouseDoubleClick += radGridView_MouseDoubleClick;

            // Fee quantity popup
            RadFeeQtyPopup = NewPopup();
            txtFeeQty = AddTo(RadFeeQtyPopup, new TextBox { Width = 80 });
            var closeFeeQtyBtn = AddTo(RadFeeQtyPopup, NewButton("OK"));
            closeFeeQtyBtn.Click += closeFeeQty_Click;

            // Aflatoxin popup
            RadAflatoxinPopup = NewPopup();
            AflatoxinGrid = AddTo(RadAflatoxinPopup, NewGridView());
            AflatoxinGrid.MouseDoubleClick += Aflatoxin_MouseDoubleClick;
            AflatoxinGrid.DataLoaded += AflatoxinGrid_DataLoaded;
            AflatoxinGrid.Loaded += AflatoxinGrid_Loaded;

            // Aflatoxin kit popup
            RadAflatoxinKitPopup = NewPopup();
            KitComboBox = AddTo(RadAflatoxinKitPopup, new RadComboBox { Width = 150 });
            var aflatoxinKitBtn = AddTo(RadAflatoxinKitPopup, NewButton("OK"));
            aflatoxinKitBtn.Click += AflatoxinKitButton_Click;

            // Weight selection popup
            RadWeightSelectionPopup = NewPopup();
            RadWeightSelectionPopup.KeyDown += RadWeightSelectionPopup_KeyDown;
            WeightComboBox = AddTo(RadWeightSelectionPopup, new RadComboBox { Width = 150 });
            var weightSelectionBtn = AddTo(RadWeightSelectionPopup, NewButton("OK"));
            weightSelectionBtn.Click += RadButton_Click;

            // Starlink popup
            StarlinkPopupPanel = NewPopup();
            StarlinkComboBox = AddTo(StarlinkPopupPanel, new RadComboBox { Width = 150 });
            PosNegComboBox = AddTo(StarlinkPopupPanel, new RadComboBox { Width = 150 });
            var starlinkBtn = AddTo(StarlinkPopupPanel, NewButton("OK"));
            starlinkBtn.Click += StarlinkButton_Click;

            // Special grades popup
            SpecialGradesStackPanel = NewPopup();
            SpecialGradesGrid = AddTo(SpecialGradesStackPanel, NewGridView());
            SpecialGradesGrid.DataLoaded += SpecialGradesGrid_DataLoaded;
            var specialGradesBtn = AddTo(SpecialGradesStackPanel, NewButton("OK"));
            specialGradesBtn.Click += SpecialGradesButton_Click;
        }

        /// <summary>
        /// Builds one factor cell: a caption, a 70-wide input and a unit text, laid out
        /// horizontally. It returns the three controls through out parameters and places the cell
        /// at the given row and column of FactorsPanel.
        /// </summary>
        private void CreateFactor(int row, int column, string number, out TextBlock label, out TextBox textBox, out TextBlock unit)
        {
            var cell = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(2) };
            // The number becomes part of each control's Name. For example, "7" yields Label7,
            // TextBox7 and UnitLbl7, which match the fields the caller passes in.
            label = AddTo(cell, new TextBlock { Name = "Label" + number, Width = 120, VerticalAlignment = VerticalAlignment.Center });
            textBox = AddTo(cell, new TextBox { Name = "TextBox" + number, Width = 70 });
            unit = AddTo(cell, new TextBlock { Name = "UnitLbl" + number, VerticalAlignment = VerticalAlignment.Center, Margin = new Thickness(2, 0, 0, 0) });
            // All eighteen factor boxes share these three handlers, so a handler can tell which
            // box raised the event only through its sender.
            textBox.TextChanged += TextBox_TextChanged;
            textBox.LostFocus += TextBox_LostFocus;
            textBox.PreviewKeyDown += TextBox_PreviewKeyDown;
            // RegisterName throws if the page has no name scope or if the name is already
            // registered. Each number must therefore be passed only once, after
            // InitializeComponent has set the scope. Once registered, FindName("TextBox7") returns
            // that box.
            RegisterName(label.Name, label);
            RegisterName(textBox.Name, textBox);
            RegisterName(unit.Name, unit);
            // Row and column are attached properties read by the parent Grid. They are set before
            // the cell joins FactorsPanel so it lands directly in place.
            Grid.SetRow(cell, row);
            Grid.SetColumn(cell, column);
            FactorsPanel.Children.Add(cell);
        }

        /// <summary>
        /// Creates an overlay panel that starts collapsed, taking no space or input. It is centered
        /// so it sizes to its content instead of stretching over the whole page, and it has a white
        /// background so the form does not show through it.
        /// </summary>
        private StackPanel NewPopup()
        {
            var popup = new StackPanel
            {
                Visibility = Visibility.Collapsed,
                HorizontalAlignment = HorizontalAlignment.Center,
                VerticalAlignment = VerticalAlignment.Center,
                Background = Brushes.White
            };
            // commodityCertGrid must already be assigned, or this line throws a
            // NullReferenceException.
            commodityCertGrid.Children.Add(popup);
            return popup;
        }

        /// <summary>
        /// Appends a horizontal, 2-margin StackPanel to the parent and returns it, so the caller
        /// can fill one row of controls.
        /// </summary>
        private static StackPanel NewRow(Panel parent)
        {
            var row = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(2) };
            parent.Children.Add(row);
            return row;
        }

        /// <summary>
        /// Gives every button the same margin and a minimum width of 60, so short captions such as
        /// OK stay clickable.
        /// </summary>
        private static RadButton NewButton(string content)
        {
            return new RadButton { Content = content, Margin = new Thickness(2), MinWidth = 60 };
        }

        /// <summary>
        /// Columns are generated from the bound item's properties. IsReadOnly is false so cells can
        /// be edited, which lets events such as CellEditEnded on FeesGrid fire. MaxHeight caps the
        /// grid at 300 so long lists scroll inside it.
        /// </summary>
        private static RadGridView NewGridView()
        {
            return new RadGridView { AutoGenerateColumns = true, IsReadOnly = false, MaxHeight = 300 };
        }

        /// <summary>
        /// Adds the child to the panel and returns it with its own static type. This lets one
        /// statement both attach a control and store it in a typed field for event wiring. The
        /// UIElement constraint matches what Panel.Children accepts.
        /// </summary>
        private static T AddTo<T>(Panel parent, T child) where T : UIElement
        {
            parent.Children.Add(child);
            return child;
        }
    }
}
