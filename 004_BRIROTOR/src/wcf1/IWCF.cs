namespace BRIROTOR.wcf1 {

    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="wcf1.IWCF")]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public interface IWCF {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountGrades", ReplyAction="http://tempuri.org/IWCF/CountGradesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountGrades(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getUnofficialGrades", ReplyAction="http://tempuri.org/IWCF/getUnofficialGradesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Grade> getUnofficialGrades(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountUnofficialGrades", ReplyAction="http://tempuri.org/IWCF/CountUnofficialGradesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountUnofficialGrades(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCAFs", ReplyAction="http://tempuri.org/IWCF/getAllCAFsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.CommodityAnalyticalFactor> getAllCAFs(int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getCAFCount", ReplyAction="http://tempuri.org/IWCF/getCAFCountResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long getCAFCount(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllFactors", ReplyAction="http://tempuri.org/IWCF/getAllFactorsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Factor> getAllFactors(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountFactors", ReplyAction="http://tempuri.org/IWCF/CountFactorsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountFactors(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllLimits", ReplyAction="http://tempuri.org/IWCF/getAllLimitsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Limit> getAllLimits(int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountLimits", ReplyAction="http://tempuri.org/IWCF/CountLimitsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountLimits(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/SaveFeeDefinition", ReplyAction="http://tempuri.org/IWCF/SaveFeeDefinitionResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long SaveFeeDefinition(POCO_Entities.FeeDefinition fee, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllFeeDefinitions", ReplyAction="http://tempuri.org/IWCF/getAllFeeDefinitionsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.FeeDefinition> getAllFeeDefinitions(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getFeeDefinitionsByCompany", ReplyAction="http://tempuri.org/IWCF/getFeeDefinitionsByCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.FeeDefinition> getFeeDefinitionsByCompany(long InspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountFeeDefinitionsForCompany", ReplyAction="http://tempuri.org/IWCF/CountFeeDefinitionsForCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountFeeDefinitionsForCompany(long InspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountAllFeeDefinitions", ReplyAction="http://tempuri.org/IWCF/CountAllFeeDefinitionsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountAllFeeDefinitions(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetInvoice", ReplyAction="http://tempuri.org/IWCF/GetInvoiceResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Invoice GetInvoice(long invoiceID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllInvoicesbyCustomerandDateRange", ReplyAction="http://tempuri.org/IWCF/getAllInvoicesbyCustomerandDateRangeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Invoice> getAllInvoicesbyCustomerandDateRange(int CustomerNum, System.DateTime start, System.DateTime end, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllInvoicesbyCompanyandDateRange", ReplyAction="http://tempuri.org/IWCF/getAllInvoicesbyCompanyandDateRangeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Invoice> getAllInvoicesbyCompanyandDateRange(int CompanyNum, System.DateTime start, System.DateTime end, int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetInvoiceLineItem", ReplyAction="http://tempuri.org/IWCF/GetInvoiceLineItemResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.InvoiceLineItem GetInvoiceLineItem(long invoiceID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/DeleteInvoiceByInspection", ReplyAction="http://tempuri.org/IWCF/DeleteInvoiceByInspectionResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void DeleteInvoiceByInspection(int myInspectionId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/DeleteInvoiceLineItem", ReplyAction="http://tempuri.org/IWCF/DeleteInvoiceLineItemResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void DeleteInvoiceLineItem(long invoiceLineItemID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInvoiceLineItem", ReplyAction="http://tempuri.org/IWCF/saveInvoiceLineItemResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long saveInvoiceLineItem(POCO_Entities.InvoiceLineItem i, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInvoice", ReplyAction="http://tempuri.org/IWCF/saveInvoiceResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long saveInvoice(POCO_Entities.Invoice i, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetTaxRate", ReplyAction="http://tempuri.org/IWCF/GetTaxRateResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<decimal> GetTaxRate(string state, string city, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getRemarksShortcuts", ReplyAction="http://tempuri.org/IWCF/getRemarksShortcutsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.RemarkKeyword> getRemarksShortcuts(long InspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountRemarkShortcuts", ReplyAction="http://tempuri.org/IWCF/CountRemarkShortcutsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountRemarkShortcuts(long InspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getRemarksByInspectionCompanyId", ReplyAction="http://tempuri.org/IWCF/getRemarksByInspectionCompanyIdResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.RemarkKeyword> getRemarksByInspectionCompanyId(long inspectioncompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteRemark", ReplyAction="http://tempuri.org/IWCF/deleteRemarkResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteRemark(POCO_Entities.RemarkKeyword myRemark, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveRemark", ReplyAction="http://tempuri.org/IWCF/saveRemarkResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveRemark(POCO_Entities.RemarkKeyword myRemark, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getShortcutsForUser", ReplyAction="http://tempuri.org/IWCF/getShortcutsForUserResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Shortcuts> getShortcutsForUser(long userId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountShortcuts", ReplyAction="http://tempuri.org/IWCF/CountShortcutsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountShortcuts(long userId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetUser", ReplyAction="http://tempuri.org/IWCF/GetUserResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.User GetUser(string username, string password);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/SaveShortcuts", ReplyAction="http://tempuri.org/IWCF/SaveShortcutsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long SaveShortcuts(POCO_Entities.Shortcuts s, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/SendEmailInspectionList", ReplyAction="http://tempuri.org/IWCF/SendEmailInspectionListResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        string SendEmailInspectionList(System.Collections.Generic.List<int> inspectionIdList, string type, int id, bool isEmail, bool isFax, bool isMarkedDeleted, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/SendEmailDataList", ReplyAction="http://tempuri.org/IWCF/SendEmailDataListResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        string SendEmailDataList(System.Collections.Generic.List<POCO_Entities.EmailData> dataList, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CreateCertificateNotification", ReplyAction="http://tempuri.org/IWCF/CreateCertificateNotificationResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void CreateCertificateNotification(System.Collections.Generic.Dictionary<string, System.Collections.Generic.Dictionary<int, System.Collections.Generic.List<int>>> dictionary, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetResultSentLogs", ReplyAction="http://tempuri.org/IWCF/GetResultSentLogsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ResultSentLog> GetResultSentLogs(long inspectionCompanyId, long activeSessionId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetConsigneeResultSentLogs", ReplyAction="http://tempuri.org/IWCF/GetConsigneeResultSentLogsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ConsigneeResultSentLog> GetConsigneeResultSentLogs(long inspectionCompanyId, long activeSessionId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/ResendEmailsAndFaxes", ReplyAction="http://tempuri.org/IWCF/ResendEmailsAndFaxesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void ResendEmailsAndFaxes(System.Collections.Generic.List<POCO_Entities.ResultSentLog> resultsList, System.Collections.Generic.List<POCO_Entities.ConsigneeResultSentLog> consigneeResultsList, long activeSessionId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getStatement", ReplyAction="http://tempuri.org/IWCF/getStatementResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Statement getStatement(int StatementNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getEOMTaxTable", ReplyAction="http://tempuri.org/IWCF/getEOMTaxTableResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.EMTaxData> getEOMTaxTable(int inspectionCompanyID, System.DateTime start, System.DateTime end, int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllStatementsbyCustomers", ReplyAction="http://tempuri.org/IWCF/getAllStatementsbyCustomersResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Statement> getAllStatementsbyCustomers(System.DateTime start, System.DateTime end, System.Collections.Generic.List<int> myCusts, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveStatement", ReplyAction="http://tempuri.org/IWCF/saveStatementResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveStatement(POCO_Entities.Statement myStatement, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveEmailStatement", ReplyAction="http://tempuri.org/IWCF/saveEmailStatementResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveEmailStatement(int customerConfigId, System.DateTime startDate, System.DateTime endDate, System.DateTime statementDate, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveUser", ReplyAction="http://tempuri.org/IWCF/saveUserResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveUser(POCO_Entities.User user, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetAllNewsItems", ReplyAction="http://tempuri.org/IWCF/GetAllNewsItemsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.News> GetAllNewsItems(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllAfalatoxinRemarks", ReplyAction="http://tempuri.org/IWCF/getAllAfalatoxinRemarksResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.AflatoxinRemarks> getAllAfalatoxinRemarks(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountAflatoxinRemarks", ReplyAction="http://tempuri.org/IWCF/CountAflatoxinRemarksResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountAflatoxinRemarks(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllRightDefinitions", ReplyAction="http://tempuri.org/IWCF/getAllRightDefinitionsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.RightsDefinition> getAllRightDefinitions(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountRightsDefinitions", ReplyAction="http://tempuri.org/IWCF/CountRightsDefinitionsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountRightsDefinitions(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getUserRightbyUserId", ReplyAction="http://tempuri.org/IWCF/getUserRightbyUserIdResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.UserRight> getUserRightbyUserId(int userId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllVomitoxinRemarks", ReplyAction="http://tempuri.org/IWCF/getAllVomitoxinRemarksResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.VomitoxinRemarks> getAllVomitoxinRemarks(long activeseesionId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountVomitoxinRemarks", ReplyAction="http://tempuri.org/IWCF/CountVomitoxinRemarksResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountVomitoxinRemarks(long activeSessionId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/Get922AdditionalItems", ReplyAction="http://tempuri.org/IWCF/Get922AdditionalItemsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.CALLENIX922AdditionalItem> Get922AdditionalItems(long inspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/Update922AdditionalItems", ReplyAction="http://tempuri.org/IWCF/Update922AdditionalItemsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        bool Update922AdditionalItems(System.Collections.Generic.List<POCO_Entities.CALLENIX922AdditionalItem> itemsList, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/Get922ReportData", ReplyAction="http://tempuri.org/IWCF/Get922ReportDataResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.CALLENIX922Report.CALLENIX922Report Get922ReportData(long inspectionCompanyId, System.DateTime startDate, System.DateTime endDate, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getEndOfMonthReport", ReplyAction="http://tempuri.org/IWCF/getEndOfMonthReportResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.endMonthReport> getEndOfMonthReport(int inspectionCompanyID, System.DateTime start, System.DateTime end, int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/ChangeCommissionCompany", ReplyAction="http://tempuri.org/IWCF/ChangeCommissionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void ChangeCommissionCompany(int InspectionId, int newConsigneeId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/UpdateUserFeeOnInspection", ReplyAction="http://tempuri.org/IWCF/UpdateUserFeeOnInspectionResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void UpdateUserFeeOnInspection(int inspectionId, bool chargeUserFee, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInvoiceLineItemEditTrans", ReplyAction="http://tempuri.org/IWCF/saveInvoiceLineItemEditTransResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long saveInvoiceLineItemEditTrans(POCO_Entities.InvoiceLineItem i, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveCustomerByInt", ReplyAction="http://tempuri.org/IWCF/saveCustomerByIntResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        decimal saveCustomerByInt(int CustomerId, decimal startbalance, System.DateTime startDate, System.DateTime endDate, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getRefreshInspections", ReplyAction="http://tempuri.org/IWCF/getRefreshInspectionsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspection> getRefreshInspections(System.Collections.Generic.List<int> IDList, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspectionCompanyStatementDate", ReplyAction="http://tempuri.org/IWCF/saveInspectionCompanyStatementDateResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveInspectionCompanyStatementDate(long myInspectionCompanyId, System.DateTime StatementDate, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInspectionCompanyConfigByInspectionCompanyId", ReplyAction="http://tempuri.org/IWCF/getInspectionCompanyConfigByInspectionCompanyIdResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.InspectionCompanyConfig getInspectionCompanyConfigByInspectionCompanyId(int InspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllVoidedCertificatesByDateRange", ReplyAction="http://tempuri.org/IWCF/getAllVoidedCertificatesByDateRangeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspection> getAllVoidedCertificatesByDateRange(int companyId, System.DateTime StartDate, System.DateTime EndDate, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInspectionRefreshDictionary", ReplyAction="http://tempuri.org/IWCF/getInspectionRefreshDictionaryResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.Dictionary<int, System.DateTime> getInspectionRefreshDictionary(int inspectionCompanyId, System.DateTime lastRefreshTime, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetInvoiceLineItemByInspectionCompany", ReplyAction="http://tempuri.org/IWCF/GetInvoiceLineItemByInspectionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.InvoiceLineItem GetInvoiceLineItemByInspectionCompany(long invoiceID, long InspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getDailyActivityInspectionData", ReplyAction="http://tempuri.org/IWCF/getDailyActivityInspectionDataResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        string getDailyActivityInspectionData(int inspectionId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInvoiceCount", ReplyAction="http://tempuri.org/IWCF/getInvoiceCountResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        int getInvoiceCount(int CompanyNum, System.DateTime start, System.DateTime end, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetInvoicesByInspection", ReplyAction="http://tempuri.org/IWCF/GetInvoicesByInspectionResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Invoice> GetInvoicesByInspection(long InspectionId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getCertificateType", ReplyAction="http://tempuri.org/IWCF/getCertificateTypeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.CertificateType getCertificateType(int CertificateTypeNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCertificateTypes", ReplyAction="http://tempuri.org/IWCF/getAllCertificateTypesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.CertificateType> getAllCertificateTypes(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountCertificateTypes", ReplyAction="http://tempuri.org/IWCF/CountCertificateTypesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountCertificateTypes(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getCertificateTypeServiceType", ReplyAction="http://tempuri.org/IWCF/getCertificateTypeServiceTypeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.CertificateTypeServiceType getCertificateTypeServiceType(int CertificateTypeServiceTypeNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCertificateTypeServiceTypes", ReplyAction="http://tempuri.org/IWCF/getAllCertificateTypeServiceTypesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.CertificateTypeServiceType> getAllCertificateTypeServiceTypes(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountCertificateTypeServiceTypes", ReplyAction="http://tempuri.org/IWCF/CountCertificateTypeServiceTypesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountCertificateTypeServiceTypes(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getConsignee", ReplyAction="http://tempuri.org/IWCF/getConsigneeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Consignee getConsignee(int ConsigneeNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllConsignees", ReplyAction="http://tempuri.org/IWCF/getAllConsigneesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Consignee> getAllConsignees(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetGlobalConsignees", ReplyAction="http://tempuri.org/IWCF/GetGlobalConsigneesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Consignee> GetGlobalConsignees(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetConsigneeConfigsByCompany", ReplyAction="http://tempuri.org/IWCF/GetConsigneeConfigsByCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ConsigneeConfig> GetConsigneeConfigsByCompany(int InspectionCompanyId, long ActiveSessionId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/SaveConsigneeConfig", ReplyAction="http://tempuri.org/IWCF/SaveConsigneeConfigResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long SaveConsigneeConfig(POCO_Entities.ConsigneeConfig consigneeConfig, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveConsignee", ReplyAction="http://tempuri.org/IWCF/saveConsigneeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Consignee saveConsignee(POCO_Entities.Consignee myConsignee, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/RemoveConsigneeFromAgency", ReplyAction="http://tempuri.org/IWCF/RemoveConsigneeFromAgencyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void RemoveConsigneeFromAgency(int inspectionCompanyId, int consigneeId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountConsignees", ReplyAction="http://tempuri.org/IWCF/CountConsigneesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountConsignees(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getCustomer", ReplyAction="http://tempuri.org/IWCF/getCustomerResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Customer getCustomer(int CustomerNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCustomersbyCompany", ReplyAction="http://tempuri.org/IWCF/getAllCustomersbyCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Customer> getAllCustomersbyCompany(int inspectionCompanyID, int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCustomers", ReplyAction="http://tempuri.org/IWCF/getAllCustomersResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Customer> getAllCustomers(int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountCustomerByInspectionCompany", ReplyAction="http://tempuri.org/IWCF/CountCustomerByInspectionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountCustomerByInspectionCompany(long inspectionCompanyID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountALLCustomerConfigsByInspectionCompany", ReplyAction="http://tempuri.org/IWCF/CountALLCustomerConfigsByInspectionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountALLCustomerConfigsByInspectionCompany(long inspectionCompanyID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveCustomer", ReplyAction="http://tempuri.org/IWCF/saveCustomerResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        int saveCustomer(POCO_Entities.Customer myCustomer, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteCustomer", ReplyAction="http://tempuri.org/IWCF/deleteCustomerResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteCustomer(int customerId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getCustomerConfig", ReplyAction="http://tempuri.org/IWCF/getCustomerConfigResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.CustomerConfig getCustomerConfig(int CustomerConfigNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCustomerConfigsbyCompany", ReplyAction="http://tempuri.org/IWCF/getAllCustomerConfigsbyCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.CustomerConfig> getAllCustomerConfigsbyCompany(int inspectionCompanyID, int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCustomerConfigsbyCompanyALL", ReplyAction="http://tempuri.org/IWCF/getAllCustomerConfigsbyCompanyALLResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.CustomerConfig> getAllCustomerConfigsbyCompanyALL(int inspectionCompanyID, int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountCustomerConfigbyInspectionCompany", ReplyAction="http://tempuri.org/IWCF/CountCustomerConfigbyInspectionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountCustomerConfigbyInspectionCompany(long inspectionCompanyID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveCustomerConfig", ReplyAction="http://tempuri.org/IWCF/saveCustomerConfigResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.CustomerConfig saveCustomerConfig(POCO_Entities.CustomerConfig myCustomerConfig, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getExportCountry", ReplyAction="http://tempuri.org/IWCF/getExportCountryResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.ExportCountry getExportCountry(int ConsigneeExportCountry, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllExportCountries", ReplyAction="http://tempuri.org/IWCF/getAllExportCountriesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ExportCountry> getAllExportCountries(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountExportCountries", ReplyAction="http://tempuri.org/IWCF/CountExportCountriesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountExportCountries(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getGrainCarrier", ReplyAction="http://tempuri.org/IWCF/getGrainCarrierResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.GrainCarrier getGrainCarrier(int GrainCarrierNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllGrainCarriers", ReplyAction="http://tempuri.org/IWCF/getAllGrainCarriersResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.GrainCarrier> getAllGrainCarriers(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveGrainCarrier", ReplyAction="http://tempuri.org/IWCF/saveGrainCarrierResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveGrainCarrier(POCO_Entities.GrainCarrier myGrainCarrier, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteGrainCarrier", ReplyAction="http://tempuri.org/IWCF/deleteGrainCarrierResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteGrainCarrier(POCO_Entities.GrainCarrier myGrainCarrier, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountGrainCarriers", ReplyAction="http://tempuri.org/IWCF/CountGrainCarriersResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountGrainCarriers(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllSampleMethods", ReplyAction="http://tempuri.org/IWCF/getAllSampleMethodsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.SampleMethod> getAllSampleMethods(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountSampleMethods", ReplyAction="http://tempuri.org/IWCF/CountSampleMethodsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountSampleMethods(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCompanyCarrierSampleMethods", ReplyAction="http://tempuri.org/IWCF/getAllCompanyCarrierSampleMethodsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.CompanyCarrierSampleMethod> getAllCompanyCarrierSampleMethods(int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountCompanyCarrierSampleMethods", ReplyAction="http://tempuri.org/IWCF/CountCompanyCarrierSampleMethodsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountCompanyCarrierSampleMethods(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCompanyCarrierSampleMethodsByInspectionCompany", ReplyAction="http://tempuri.org/IWCF/getAllCompanyCarrierSampleMethodsByInspectionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.CompanyCarrierSampleMethod> getAllCompanyCarrierSampleMethodsByInspectionCompany(long inspectionCompanyID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountCompanyCarrierSampleMethodsByCompany", ReplyAction="http://tempuri.org/IWCF/CountCompanyCarrierSampleMethodsByCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountCompanyCarrierSampleMethodsByCompany(long inspectionCompanyID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInspection", ReplyAction="http://tempuri.org/IWCF/getInspectionResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Inspection getInspection(string InspectionNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInspectionById", ReplyAction="http://tempuri.org/IWCF/getInspectionByIdResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Inspection getInspectionById(int InspectionID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/voidCertificateBatchById", ReplyAction="http://tempuri.org/IWCF/voidCertificateBatchByIdResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void voidCertificateBatchById(System.Collections.Generic.List<int> certIdList, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetInspectionByPanTicket", ReplyAction="http://tempuri.org/IWCF/GetInspectionByPanTicketResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Inspection GetInspectionByPanTicket(string PanTicketNum, long InspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInspectionsByIdRange", ReplyAction="http://tempuri.org/IWCF/getInspectionsByIdRangeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspection> getInspectionsByIdRange(int inspectionCompanyId, long startId, long endId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetListOfInspectionsByPanTicket", ReplyAction="http://tempuri.org/IWCF/GetListOfInspectionsByPanTicketResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspection> GetListOfInspectionsByPanTicket(string PanTicketNum, long InspectionCompanyId, string certtype, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllInspectionsNotPrintedbyCompany", ReplyAction="http://tempuri.org/IWCF/getAllInspectionsNotPrintedbyCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspection> getAllInspectionsNotPrintedbyCompany(int companyId, int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetInspectionFactorData", ReplyAction="http://tempuri.org/IWCF/GetInspectionFactorDataResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.InspectionFactorData> GetInspectionFactorData(int inspectionID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetInspectionRemarksSpecialGrades", ReplyAction="http://tempuri.org/IWCF/GetInspectionRemarksSpecialGradesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.InspectionRemarksSpecialGrades> GetInspectionRemarksSpecialGrades(int inspectionID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/RefreshInspectionList", ReplyAction="http://tempuri.org/IWCF/RefreshInspectionListResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspection> RefreshInspectionList(int inspectionCompanyId, System.DateTime lastRefreshTime, int startPoint, int endPoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/RefreshInspectionListCount", ReplyAction="http://tempuri.org/IWCF/RefreshInspectionListCountResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long RefreshInspectionListCount(int inspectionCompanyId, System.DateTime lastRefreshTime, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/RefreshInspectionListForPrintedCerts", ReplyAction="http://tempuri.org/IWCF/RefreshInspectionListForPrintedCertsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<int> RefreshInspectionListForPrintedCerts(int inspectionCompanyId, System.DateTime lastRefreshTime, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountInspectionsNotPrintedbyCompany", ReplyAction="http://tempuri.org/IWCF/CountInspectionsNotPrintedbyCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountInspectionsNotPrintedbyCompany(long inspectionCompanyID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspection", ReplyAction="http://tempuri.org/IWCF/saveInspectionResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        int saveInspection(POCO_Entities.Inspection myInspection, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/UpdateInspectionsToBePrinted", ReplyAction="http://tempuri.org/IWCF/UpdateInspectionsToBePrintedResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void UpdateInspectionsToBePrinted(System.Collections.Generic.List<long> inspectionIdList, string PrintedAt, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetCertificateNumber", ReplyAction="http://tempuri.org/IWCF/GetCertificateNumberResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long GetCertificateNumber(int inspectionId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/UpdateInspectionsToBeProofed", ReplyAction="http://tempuri.org/IWCF/UpdateInspectionsToBeProofedResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void UpdateInspectionsToBeProofed(System.Collections.Generic.List<long> inspectionIdList, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspectionFactorData", ReplyAction="http://tempuri.org/IWCF/saveInspectionFactorDataResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long saveInspectionFactorData(POCO_Entities.InspectionFactorData inspData, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspectionRemarks", ReplyAction="http://tempuri.org/IWCF/saveInspectionRemarksResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long saveInspectionRemarks(POCO_Entities.InspectionRemarksSpecialGrades inspData, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteInspection", ReplyAction="http://tempuri.org/IWCF/deleteInspectionResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteInspection(POCO_Entities.Inspection myInspection, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CheckInspectionPanTixs", ReplyAction="http://tempuri.org/IWCF/CheckInspectionPanTixsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Inspection CheckInspectionPanTixs(long inspectionCompanyId, string panTicketNumber, string certType, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/SearchInspections", ReplyAction="http://tempuri.org/IWCF/SearchInspectionsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspection> SearchInspections(long inspectionCompanyId, string identification, string panTicketNumber, string certNumber, POCO_Entities.ServicePoint servicePoint, POCO_Entities.CustomerConfig customerConfig, POCO_Entities.CertificateTypeServiceType certType, System.Nullable<bool> isProofed, System.Nullable<bool> isPrinted, System.Nullable<System.DateTime> startDate, System.Nullable<System.DateTime> endDate, int startpoint, int endpoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/SearchInspectionsCount", ReplyAction="http://tempuri.org/IWCF/SearchInspectionsCountResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        int SearchInspectionsCount(int inspectionCompanyId, string identification, string panTicketNumber, string certNumber, POCO_Entities.ServicePoint servicePoint, POCO_Entities.CustomerConfig customerConfig, POCO_Entities.CertificateTypeServiceType certType, System.Nullable<bool> isProofed, System.Nullable<bool> isPrinted, System.Nullable<System.DateTime> startDate, System.Nullable<System.DateTime> endDate, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetInspectionTypes", ReplyAction="http://tempuri.org/IWCF/GetInspectionTypesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.InspectionType> GetInspectionTypes(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountInspectionTypes", ReplyAction="http://tempuri.org/IWCF/CountInspectionTypesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountInspectionTypes(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetMetricTons", ReplyAction="http://tempuri.org/IWCF/GetMetricTonsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        string GetMetricTons(System.Nullable<int> inspectionCompanyID, System.Nullable<int> customerID, System.DateTime startDate, System.DateTime endDate, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/GetPrintedInspectionsThatHaveNoResultsSent", ReplyAction="http://tempuri.org/IWCF/GetPrintedInspectionsThatHaveNoResultsSentResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ResultsEmailInspection> GetPrintedInspectionsThatHaveNoResultsSent(int InspectionCompanyId, long ActiveSessionId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getCompanyByUsername", ReplyAction="http://tempuri.org/IWCF/getCompanyByUsernameResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.InspectionCompany getCompanyByUsername(string username, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/moveImportToProof", ReplyAction="http://tempuri.org/IWCF/moveImportToProofResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void moveImportToProof(int InspectionID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspectionCompanyAfla", ReplyAction="http://tempuri.org/IWCF/saveInspectionCompanyAflaResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveInspectionCompanyAfla(long CompanyId, string AflaKit, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspectionCompanyFumThreshold", ReplyAction="http://tempuri.org/IWCF/saveInspectionCompanyFumThresholdResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveInspectionCompanyFumThreshold(long InspectionCompanyId, long FumKitThreshold, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInspectionCompany", ReplyAction="http://tempuri.org/IWCF/getInspectionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.InspectionCompany getInspectionCompany(int InspectionCompanyNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllInspectionCompanies", ReplyAction="http://tempuri.org/IWCF/getAllInspectionCompaniesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.InspectionCompany> getAllInspectionCompanies(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspectionCompany", ReplyAction="http://tempuri.org/IWCF/saveInspectionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveInspectionCompany(POCO_Entities.InspectionCompany myInspectionCompany, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteInspectionCompany", ReplyAction="http://tempuri.org/IWCF/deleteInspectionCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteInspectionCompany(POCO_Entities.InspectionCompany myInspectionCompany, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteInspectionFactorData", ReplyAction="http://tempuri.org/IWCF/deleteInspectionFactorDataResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteInspectionFactorData(int myInspectionId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteSingleInspectionFactorData", ReplyAction="http://tempuri.org/IWCF/deleteSingleInspectionFactorDataResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteSingleInspectionFactorData(long inspectionFactorDataId, long inspectionId, long factorId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteInspectionRemarks", ReplyAction="http://tempuri.org/IWCF/deleteInspectionRemarksResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteInspectionRemarks(int myInspectionId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getCompanyConfigByUsername", ReplyAction="http://tempuri.org/IWCF/getCompanyConfigByUsernameResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.InspectionCompanyConfig getCompanyConfigByUsername(string username, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInspectionCompanyConfig", ReplyAction="http://tempuri.org/IWCF/getInspectionCompanyConfigResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.InspectionCompanyConfig getInspectionCompanyConfig(int InspectionCompanyConfigNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllInspectionCompanyConfigs", ReplyAction="http://tempuri.org/IWCF/getAllInspectionCompanyConfigsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.InspectionCompanyConfig> getAllInspectionCompanyConfigs(long inspectionCompanyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspectionCompanyConfig", ReplyAction="http://tempuri.org/IWCF/saveInspectionCompanyConfigResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.InspectionCompanyConfig saveInspectionCompanyConfig(POCO_Entities.InspectionCompanyConfig myInspectionCompanyConfig, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getInspector", ReplyAction="http://tempuri.org/IWCF/getInspectorResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Inspector getInspector(int InspectorNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllInspectors", ReplyAction="http://tempuri.org/IWCF/getAllInspectorsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspector> getAllInspectors(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllInspectorsbyCompany", ReplyAction="http://tempuri.org/IWCF/getAllInspectorsbyCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Inspector> getAllInspectorsbyCompany(int companyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveInspector", ReplyAction="http://tempuri.org/IWCF/saveInspectorResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        int saveInspector(POCO_Entities.Inspector myInspector, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteInspector", ReplyAction="http://tempuri.org/IWCF/deleteInspectorResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteInspector(POCO_Entities.Inspector myInspector, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountInspectorsbyCompany", ReplyAction="http://tempuri.org/IWCF/CountInspectorsbyCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountInspectorsbyCompany(long inspectionCompanyID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getPayment", ReplyAction="http://tempuri.org/IWCF/getPaymentResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.Payment getPayment(int PaymentNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllPaymentsbyCustomerandDateRange", ReplyAction="http://tempuri.org/IWCF/getAllPaymentsbyCustomerandDateRangeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Payment> getAllPaymentsbyCustomerandDateRange(int CustomerId, System.DateTime start, System.DateTime end, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllPaymentsbyCompanyandDateRange", ReplyAction="http://tempuri.org/IWCF/getAllPaymentsbyCompanyandDateRangeResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Payment> getAllPaymentsbyCompanyandDateRange(int CompanyId, System.DateTime start, System.DateTime end, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/savePayment", ReplyAction="http://tempuri.org/IWCF/savePaymentResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void savePayment(POCO_Entities.Payment myPayment, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deletePayment", ReplyAction="http://tempuri.org/IWCF/deletePaymentResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deletePayment(POCO_Entities.Payment myPayment, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getServicePoint", ReplyAction="http://tempuri.org/IWCF/getServicePointResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        POCO_Entities.ServicePoint getServicePoint(int ServicePointNum, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllServicePoints", ReplyAction="http://tempuri.org/IWCF/getAllServicePointsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ServicePoint> getAllServicePoints(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllServicePointsbyCompany", ReplyAction="http://tempuri.org/IWCF/getAllServicePointsbyCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ServicePoint> getAllServicePointsbyCompany(int companyId, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/saveServicePoint", ReplyAction="http://tempuri.org/IWCF/saveServicePointResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void saveServicePoint(POCO_Entities.ServicePoint myServicePoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/deleteServicePoint", ReplyAction="http://tempuri.org/IWCF/deleteServicePointResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        void deleteServicePoint(POCO_Entities.ServicePoint myServicePoint, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountServicePointsbyCompany", ReplyAction="http://tempuri.org/IWCF/CountServicePointsbyCompanyResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountServicePointsbyCompany(long inspectionCompanyID, long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllProducts", ReplyAction="http://tempuri.org/IWCF/getAllProductsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Product> getAllProducts(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountProducts", ReplyAction="http://tempuri.org/IWCF/CountProductsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountProducts(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllCommodities", ReplyAction="http://tempuri.org/IWCF/getAllCommoditiesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Commodity> getAllCommodities(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountCommodities", ReplyAction="http://tempuri.org/IWCF/CountCommoditiesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountCommodities(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getUnofficialCommodities", ReplyAction="http://tempuri.org/IWCF/getUnofficialCommoditiesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Commodity> getUnofficialCommodities(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountUnofficialCommodities", ReplyAction="http://tempuri.org/IWCF/CountUnofficialCommoditiesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountUnofficialCommodities(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllClasses", ReplyAction="http://tempuri.org/IWCF/getAllClassesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Class> getAllClasses(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountClasses", ReplyAction="http://tempuri.org/IWCF/CountClassesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountClasses(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllSubclasses", ReplyAction="http://tempuri.org/IWCF/getAllSubclassesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Subclass> getAllSubclasses(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountSubclasses", ReplyAction="http://tempuri.org/IWCF/CountSubclassesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountSubclasses(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllACCAbbreviations", ReplyAction="http://tempuri.org/IWCF/getAllACCAbbreviationsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ACCAbbreviation> getAllACCAbbreviations(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountACCAbbreviations", ReplyAction="http://tempuri.org/IWCF/CountACCAbbreviationsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountACCAbbreviations(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getUnofficialACCAbbreviations", ReplyAction="http://tempuri.org/IWCF/getUnofficialACCAbbreviationsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.ACCAbbreviation> getUnofficialACCAbbreviations(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/CountUnofficialACCAbbreviations", ReplyAction="http://tempuri.org/IWCF/CountUnofficialACCAbbreviationsResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        long CountUnofficialACCAbbreviations(long activeSessionID);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IWCF/getAllGrades", ReplyAction="http://tempuri.org/IWCF/getAllGradesResponse")]
        [WCFCommon.CyclicReferencesAwareAttribute(true)]
        System.Collections.Generic.List<POCO_Entities.Grade> getAllGrades(long activeSessionID);
    }
}
