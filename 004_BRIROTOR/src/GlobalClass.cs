/*
 * Holds application-wide state and a background licensing loop. EndOfMonthThreadData bundles the
 * dates, report lists and worker thread handle for an end-of-month run. GlobalDataContext keeps
 * configuration paths, the logger, cached reference lists, the current user, session and selected
 * records, and UI handles. Most of these are public fields or pass-through properties with no
 * locking. LicensingThread polls the licensing service from its own thread. It reads and replaces
 * the session in App.myGlobals and queues UI reactions through the main window's Dispatcher. It
 * stops once LicensingThreadData.isLicenseThreadAlive is false, and it clears that flag itself
 * when startTime is older than threadTimeout.
 */
using BitFactory.Logging;
using GradeCalculation;
using Nini.Config;
using BRIROTOR.ContentPages;
using POCO_Entities;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Controls;
using Telerik.Windows.Controls;

namespace BRIROTOR
{
   /// <summary>
   /// Plain data carrier for an end-of-month run: month and date bounds, tax, report and statement
   /// lists, the EndofMonth object, and the Thread with an isThreadAlive flag. Nothing here
   /// synchronizes access between threads.
   /// </summary>
   public class EndOfMonthThreadData
   {
      public List<EMTaxData> emTaxTable { get; set; }
      public DateTime currentMonth;
      public DateTime nextMonth;
      public List<endMonthReport> eomReport;
      public List<EMTaxData> taxReport;
      public EndofMonth eom;
      public DateTime start;
      public DateTime end;
      public List<Statement> statementReport;
      public DateTime statementDate;
      public DateTime statementStartMonth;
      public DateTime statementEndMonth;
      public List<endMonthReport> statementEOMReport;
      public bool isThreadAlive;
      public Thread eomThread;

      public EndOfMonthThreadData()
      {
      }
   }

   /// <summary>
   /// Shared holder for application state. Apart from LogException, every member is a plain field
   /// or pass-through property with no validation, change notification or locking. List properties
   /// therefore return null until something assigns them.
   /// </summary>
   public class GlobalDataContext
   {
      public IniConfigSource configSource;
      public DateTime? lastInspectionRefreshTime;
      public bool isTitleBarSet;
      public MainWindow BRIROTORMainWindow;
      public ActiveSession session;
      public RemarkKeyword currentRemark;
      public FeeDefinition lastWeightCertFee;
      public CommodityAnalyticalFactor lastIndexRadGrid;
      public Factor lastIndexRadGridUnofficial;

      /// <summary>
      /// Computed once when the object is built, giving GIPConfiguration.ini in the user's Personal
      /// (My Documents) folder. It is only a path; nothing here checks that the file exists.
      /// </summary>
      public string configFile = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\GIPConfiguration.ini";
      public double      contentHeight     = 710;

      /// <summary>
      /// Path.Combine appends the relative .\Templates\ segment without normalizing it. A base
      /// directory of C:\App\ gives C:\App\.\Templates\, with the dot segment and a trailing
      /// separator kept.
      /// </summary>
      public string templateFolder = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @".\Templates\");

      #region Properties

      public GrainFactorData grain_factor_definitions { get; set; }

      /* constants */
      private List<Product>                _productList;
      /// <summary>
      /// Backing fields for the cached reference lists. The properties return and replace these
      /// same List instances, not copies, so a caller that mutates a returned list changes the
      /// cache.
      /// </summary>
      private List<Commodity>              _commodityList;
      private List<Class>                  _classList;
      private List<Subclass>               _subclassList;
      private List<ACCAbbreviation>        _accAbbreviationList;
      private List<Grade>                  _gradeList;
      private List<CommodityAnalyticalFactor> _cafList;
      private List<Factor>                 _factorList;
      private List<Limit>                  _limitList;
      private List<FeeDefinition>          _feeList;
      private List<CertificateTypeServiceType> _certificateTypeList;
      /* constants */

      public List<Product> productList
      {
         get { return _productList; }
         set { _productList = value; }
      }

      public List<Commodity> commodityList
      {
         get { return _commodityList; }
         set { _commodityList = value; }
      }

      public List<Class> classList
      {
         get { return _classList; }
         set { _classList = value; }
      }

      public List<Subclass> subclassList
      {
         get { return _subclassList; }
         set { _subclassList = value; }
      }

      public List<ACCAbbreviation> accAbbreviationList
      {
         get { return _accAbbreviationList; }
         set { _accAbbreviationList = value; }
      }

      public List<Grade> gradeList
      {
         get { return _gradeList; }
         set { _gradeList = value; }
      }

      public List<CommodityAnalyticalFactor> cafList
      {
         get { return _cafList; }
         set { _cafList = value; }
      }

      public List<Factor> factorList
      {
         get { return _factorList; }
         set { _factorList = value; }
      }

      public List<Limit> limitList
      {
         get { return _limitList; }
         set { _limitList = value; }
      }
      public List<FeeDefinition> feeList
      {
         get { return _feeList; }
         set { _feeList = value; }
      }
      public List<CertificateTypeServiceType> certificateTypeList
      {
         get { return _certificateTypeList; }
         set { _certificateTypeList = value; }
      }

      /// <summary>
      /// customerList and custconfigListALL have separate backing fields of the same element type,
      /// so assigning one leaves the other unchanged.
      /// </summary>
      private List<Consignee>           _consigneeList;
      private List<ConsigneeConfig>     _consigneeConfigList;
      private List<CustomerConfig>      _customerList;
      private List<CustomerConfig>      _custconfigListALL;
      private List<Inspection>          _inspectionList;
      private List<InspectionType>      _inspectionTypeList;
      private List<Inspector>           _inspectorList;
      private List<ServicePoint>        _servicePointList;
      private List<GrainCarrier>        _carrierList;
      private List<SampleMethod>        _sampleMethodList;
      private List<CompanyCarrierSampleMethod> _companyCarrierSampleMethodList;
      private List<ExportCountry>       _ExportCountryList;
      private List<AflatoxinRemarks>    _aflatoxinRemarksList;
      private List<RightsDefinition>    _rightsDefinitionsList;
      private List<VomitoxinRemarks>    _vomitoxinRemarksList;
      private List<InspectionRemarksSpecialGrades> _inspectionRemarksSGrades;

      public List<Consignee> consigneeList
      {
         get { return _consigneeList; }
         set { _consigneeList = value; }
      }

      public List<ConsigneeConfig> consigneeConfigList
      {
         get { return _consigneeConfigList; }
         set { _consigneeConfigList = value; }
      }

      public List<CustomerConfig> customerList
      {
         get { return _customerList; }
         set { _customerList = value; }
      }

      public List<CustomerConfig> custconfigListALL
      {
         get { return _custconfigListALL; }
         set { _custconfigListALL = value; }
      }

      public List<Inspection> inspectionList
      {
         get { return _inspectionList; }
         set { _inspectionList = value; }
      }

      public List<InspectionType> inspectionTypeList
      {
         get { return _inspectionTypeList; }
         set { _inspectionTypeList = value; }
      }

      public List<Inspector> inspectorList
      {
         get { return _inspectorList; }
         set { _inspectorList = value; }
      }

      public List<ServicePoint> servicePointList
      {
         get { return _servicePointList; }
         set { _servicePointList = value; }
      }

      public List<GrainCarrier> carrierList
      {
         get { return _carrierList; }
         set { _carrierList = value; }
      }

      public List<SampleMethod> sampleMethodList
      {
         get { return _sampleMethodList; }
         set { _sampleMethodList = value; }
      }

      public List<CompanyCarrierSampleMethod> companyCarrierSampleMethodList
      {
         get { return _companyCarrierSampleMethodList; }
         set { _companyCarrierSampleMethodList = value; }
      }

      public List<ExportCountry> ExportCountryList
      {
         get { return _ExportCountryList; }
         set { _ExportCountryList = value; }
      }

      public List<AflatoxinRemarks> aflatoxinRemarksList
      {
         get { return _aflatoxinRemarksList; }
         set { _aflatoxinRemarksList = value; }
      }

      public List<RightsDefinition> rightsDefinitionsList
      {
         get { return _rightsDefinitionsList; }
         set { _rightsDefinitionsList = value; }
      }

      public List<VomitoxinRemarks> vomitoxinRemarksList
      {
         get { return _vomitoxinRemarksList; }
         set { _vomitoxinRemarksList = value; }
      }

      public List<InspectionRemarksSpecialGrades> inspectionRemarksSGrades
      {
         get { return _inspectionRemarksSGrades; }
         set { _inspectionRemarksSGrades = value; }
      }

      /* current payload section */
      public VomitoxinRemarks              currentVomitoxinRemarks { get; set; }
      /// <summary>
      /// Current-selection slots. Nothing here sets them, so they hold their type's default until
      /// other code assigns them.
      /// </summary>
      public InspectionRemarksSpecialGrades currentInspectionRemarksSG { get; set; }
      public AflatoxinRemarks              currentAflatoxinRemarks { get; set; }
      public InspectionCompanyConfig       currentCompanyConfig { get; set; }
      public CustomerConfig                currentCustomerConfig { get; set; }
      public ServicePoint                  currentServicePoint { get; set; }
      public Inspection                    currentInspection { get; set; }
      public Inspection                    currentWeightInspection { get; set; }
      public Inspector                     currentInspector { get; set; }
      public Consignee                     currentConsignee { get; set; }
      public User                          currentUser { get; set; }

      public bool IsUserLoggedIn { get; set; }

      /// <summary>
      /// username is its own public field, separate from _Username behind the Username property, so
      /// writing one does not change the other.
      /// </summary>
      public string username;
      public string password;

      private string _Username;

      public string Username
      {
         get { return _Username; }
         set { _Username = value; }
      }

      public App MainApp { get; set; }

      /// <summary>
      /// Walks the exception and each InnerException in turn, appending every ToString() plus a
      /// newline. It then logs one error line made of the "ERROR: " prefix, the message and that
      /// text. logger must be assigned first. A null ex skips the loop and logs only the message.
      /// </summary>
      public void LogException(string message, Exception ex)
      {
         string            fullException    = "";
         Exception         currentException = ex;
         while (currentException != null)
         {
            fullException += currentException.ToString() + Environment.NewLine;
            currentException = currentException.InnerException;
         }
         logger.LogError("ERROR: " + message + ": Full Exception: " + fullException);
      }

      public popupLoading LoadingPopup { get; set; }

      private Frame _ContentFrame;

      public Frame ContentFrame
      {
         // The getter is internal, so only this assembly can read the frame, while any code can
         // assign it.
         internal get { return _ContentFrame; }
         set { _ContentFrame = value; }
      }

      private bool _resourcesLoaded;

      public bool IsResourcesLoaded
      {
         get { return _resourcesLoaded; }
         set { _resourcesLoaded = value; }
      }

      public RadTreeViewItem inspectionItem { get; set; }
      public RadTreeViewItem batchItem { get; set; }
      public RadTreeViewItem custItem { get; set; }

      private List<RemarkKeyword> _remarksShortcutList;

      public List<RemarkKeyword> remarksShortcutList
      {
         get { return _remarksShortcutList; }
         set { _remarksShortcutList = value; }
      }

      private List<Shortcuts> _shortcutList;
      /// <summary>
      /// Used by LogException. It has no initializer here, so it stays null until assigned.
      /// </summary>
      public Logger logger;
      public bool isSignaturePadEnabled { get; set; }

      public List<Shortcuts> shortcutList
      {
         get { return _shortcutList; }
         set { _shortcutList = value; }
      }

      private List<ResultsEmailInspection> _resultsEmailInspectionList;

      public List<ResultsEmailInspection> resultsEmailInspectionList
      {
         get { return _resultsEmailInspectionList; }
         set { _resultsEmailInspectionList = value; }
      }

      #endregion
      
   /// <summary>
   /// Follows the same pass-through pattern as the lists in the Properties region above.
   /// </summary>
   private List<InspectionCompanyConfig> _inspectionCompanyConfigList;

   public List<InspectionCompanyConfig> inspectionCompanyConfigList
   {
      get { return _inspectionCompanyConfigList;  }
      set { _inspectionCompanyConfigList = value; }
   }
}


#region Thread Stuff

/// <summary>
/// Wraps the polling loop. LicensingThreadMain blocks in that loop, sleeping between passes, so it
/// needs a thread of its own. It reads and writes session state through App.myGlobals and uses
/// licenseData only for the alive flag and timing.
/// </summary>
public class LicensingThread
{
    public LicensingThreadData licenseData;

   public LicensingThread(LicensingThreadData data)
   {
      licenseData = data;
   }

   /// <summary>
   /// On a pass with no session, an empty ActiveSession is stored and the loop repeats at once
   /// without sleeping. Otherwise the session is checked, all license activity is refreshed, the
   /// age limit is tested, and the thread sleeps. As a do-while it makes at least one pass even if
   /// isLicenseThreadAlive starts false.
   /// </summary>
   public void LicensingThreadMain()
   {
      ActiveSession session;

      do
      {
         if (App.myGlobals.session != null)
         {
            try
            {
               // A null result from CheckActivity leads to a license count check. With 0 or fewer
               // licenses available the session is logged off; otherwise a new session is created
               // for the current user's company and id. If currentUser is null, the resulting
               // exception is caught and logged below.
               session = App.WCFLicensing.CheckActivity(App.myGlobals.session.ActiveSessionId);
               if (session == null)
               {
                  long licenses = App.WCFLicensing.CheckAvailableLicenses(App.myGlobals.currentUser.InspectionCompanyId);
                  if (licenses <= 0)
                  {
                     //logoff session
                     App.myGlobals.session = App.WCFLicensing.LogOffSession(App.myGlobals.currentUser.InspectionCompanyId, App.myGlobals.currentUser.UserId);

                     // When LogOffSession returns null, storing an empty ActiveSession keeps
                     // session non-null for the next pass. BeginInvoke then queues OutOfLicenses
                     // onto the window's UI thread without waiting for it to run.
                     if (App.myGlobals.session == null)
                     {
                        App.myGlobals.session = new ActiveSession();
                        App.myGlobals.BRIROTORMainWindow.Dispatcher.BeginInvoke(new Action(() => { App.myGlobals.BRIROTORMainWindow.OutOfLicenses(); }));
                     }
                  }
                  else
                     App.myGlobals.session = App.WCFLicensing.CreateNewSession(App.myGlobals.currentUser.InspectionCompanyId, App.myGlobals.currentUser.UserId);
               }

            }
            catch (Exception e)
            {
               App.myGlobals.logger.LogCritical("Error in Licensing Thread: WCFLicensing.CheckActivity" + Environment.NewLine + e.ToString());
            }
            // Each step has its own try block, so a failure is logged as critical and the later
            // steps still run in the same pass.
            try
            {
               App.WCFLicensing.CheckAllLicenseActivity();
            }
            catch (Exception e)
            {
               App.myGlobals.logger.LogCritical("Error in Licensing Thread: WCFLicensing.CheckAllLicenseActivity" + Environment.NewLine + e.ToString());
            }
            try
            {
               // startTime must be set before the loop runs. A default DateTime is far in the
               // past, so the one-day limit would be exceeded on the first pass. On timeout,
               // SessionTimeOut is queued to the UI thread and the flag is cleared, but the sleep
               // below still runs before the while test ends the loop.
               if (DateTime.Now - licenseData.startTime > licenseData.threadTimeout)
               {
                  App.myGlobals.BRIROTORMainWindow.Dispatcher.BeginInvoke(new Action(() => { App.myGlobals.BRIROTORMainWindow.SessionTimeOut(); }));
                  licenseData.isLicenseThreadAlive = false;
               }
            }
            catch (Exception e)
            {
               App.myGlobals.logger.LogCritical("Error in Licensing Thread: Session timeout" + Environment.NewLine + e.ToString());
            }
            // 180000 ms is 3 minutes. The flag is tested only after this sleep, so clearing it
            // from outside takes effect up to 3 minutes later.
            Thread.Sleep(180000);//wait 3 minutes
         }
         else
         {
            App.myGlobals.session = new ActiveSession();
         }
      } while (licenseData.isLicenseThreadAlive);
   }
}

/// <summary>
/// isLicenseThreadAlive is a plain bool, neither volatile nor locked. The loop reads it and also
/// clears it on timeout.
/// </summary>
public class LicensingThreadData
{
   public bool isLicenseThreadAlive;
   public System.Threading.Thread licensingThread;
   public DateTime startTime;
   /// <summary>
   /// TimeSpan(1, 0, 0, 0) means days, hours, minutes, seconds: a one-day limit.
   /// </summary>
   public TimeSpan threadTimeout = new TimeSpan(1, 0, 0, 0);
}

#endregion
}
