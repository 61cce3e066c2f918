namespace BRIROTOR.wcf1 {
    [System.Diagnostics.DebuggerStepThrough()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class WCFClient : System.ServiceModel.ClientBase<BRIROTOR.wcf1.IWCF>, BRIROTOR.wcf1.IWCF {
        public WCFClient() {
        }
        
        public WCFClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public WCFClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public WCFClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public WCFClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public long CountGrades(long activeSessionID) {
            return base.Channel.CountGrades(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Grade> getUnofficialGrades(long activeSessionID) {
            return base.Channel.getUnofficialGrades(activeSessionID);
        }
        
        public long CountUnofficialGrades(long activeSessionID) {
            return base.Channel.CountUnofficialGrades(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.CommodityAnalyticalFactor> getAllCAFs(int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllCAFs(startPoint, endPoint, activeSessionID);
        }
        
        public long getCAFCount(long activeSessionID) {
            return base.Channel.getCAFCount(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Factor> getAllFactors(long activeSessionID) {
            return base.Channel.getAllFactors(activeSessionID);
        }
        
        public long CountFactors(long activeSessionID) {
            return base.Channel.CountFactors(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Limit> getAllLimits(int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllLimits(startPoint, endPoint, activeSessionID);
        }
        
        public long CountLimits(long activeSessionID) {
            return base.Channel.CountLimits(activeSessionID);
        }
        
        public long SaveFeeDefinition(POCO_Entities.FeeDefinition fee, long activeSessionID) {
            return base.Channel.SaveFeeDefinition(fee, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.FeeDefinition> getAllFeeDefinitions(long activeSessionID) {
            return base.Channel.getAllFeeDefinitions(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.FeeDefinition> getFeeDefinitionsByCompany(long InspectionCompanyId, long activeSessionID) {
            return base.Channel.getFeeDefinitionsByCompany(InspectionCompanyId, activeSessionID);
        }
        
        public long CountFeeDefinitionsForCompany(long InspectionCompanyId, long activeSessionID) {
            return base.Channel.CountFeeDefinitionsForCompany(InspectionCompanyId, activeSessionID);
        }
        
        public long CountAllFeeDefinitions(long activeSessionID) {
            return base.Channel.CountAllFeeDefinitions(activeSessionID);
        }
        
        public POCO_Entities.Invoice GetInvoice(long invoiceID, long activeSessionID) {
            return base.Channel.GetInvoice(invoiceID, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Invoice> getAllInvoicesbyCustomerandDateRange(int CustomerNum, System.DateTime start, System.DateTime end, long activeSessionID) {
            return base.Channel.getAllInvoicesbyCustomerandDateRange(CustomerNum, start, end, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Invoice> getAllInvoicesbyCompanyandDateRange(int CompanyNum, System.DateTime start, System.DateTime end, int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllInvoicesbyCompanyandDateRange(CompanyNum, start, end, startPoint, endPoint, activeSessionID);
        }
        
        public POCO_Entities.InvoiceLineItem GetInvoiceLineItem(long invoiceID, long activeSessionID) {
            return base.Channel.GetInvoiceLineItem(invoiceID, activeSessionID);
        }
        
        public void DeleteInvoiceByInspection(int myInspectionId, long activeSessionID) {
            base.Channel.DeleteInvoiceByInspection(myInspectionId, activeSessionID);
        }
        
        public void DeleteInvoiceLineItem(long invoiceLineItemID, long activeSessionID) {
            base.Channel.DeleteInvoiceLineItem(invoiceLineItemID, activeSessionID);
        }
        
        public long saveInvoiceLineItem(POCO_Entities.InvoiceLineItem i, long activeSessionID) {
            return base.Channel.saveInvoiceLineItem(i, activeSessionID);
        }
        
        public long saveInvoice(POCO_Entities.Invoice i, long activeSessionID) {
            return base.Channel.saveInvoice(i, activeSessionID);
        }
        
        public System.Collections.Generic.List<decimal> GetTaxRate(string state, string city, long activeSessionID) {
            return base.Channel.GetTaxRate(state, city, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.RemarkKeyword> getRemarksShortcuts(long InspectionCompanyId, long activeSessionID) {
            return base.Channel.getRemarksShortcuts(InspectionCompanyId, activeSessionID);
        }
        
        public long CountRemarkShortcuts(long InspectionCompanyId, long activeSessionID) {
            return base.Channel.CountRemarkShortcuts(InspectionCompanyId, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.RemarkKeyword> getRemarksByInspectionCompanyId(long inspectioncompanyId, long activeSessionID) {
            return base.Channel.getRemarksByInspectionCompanyId(inspectioncompanyId, activeSessionID);
        }
        
        public void deleteRemark(POCO_Entities.RemarkKeyword myRemark, long activeSessionID) {
            base.Channel.deleteRemark(myRemark, activeSessionID);
        }
        
        public void saveRemark(POCO_Entities.RemarkKeyword myRemark, long activeSessionID) {
            base.Channel.saveRemark(myRemark, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Shortcuts> getShortcutsForUser(long userId, long activeSessionID) {
            return base.Channel.getShortcutsForUser(userId, activeSessionID);
        }
        
        public long CountShortcuts(long userId, long activeSessionID) {
            return base.Channel.CountShortcuts(userId, activeSessionID);
        }
        
        public POCO_Entities.User GetUser(string username, string password) {
            return base.Channel.GetUser(username, password);
        }
        
        public long SaveShortcuts(POCO_Entities.Shortcuts s, long activeSessionID) {
            return base.Channel.SaveShortcuts(s, activeSessionID);
        }
        
        public string SendEmailInspectionList(System.Collections.Generic.List<int> inspectionIdList, string type, int id, bool isEmail, bool isFax, bool isMarkedDeleted, long activeSessionID) {
            return base.Channel.SendEmailInspectionList(inspectionIdList, type, id, isEmail, isFax, isMarkedDeleted, activeSessionID);
        }
        
        public string SendEmailDataList(System.Collections.Generic.List<POCO_Entities.EmailData> dataList, long activeSessionID) {
            return base.Channel.SendEmailDataList(dataList, activeSessionID);
        }
        
        public void CreateCertificateNotification(System.Collections.Generic.Dictionary<string, System.Collections.Generic.Dictionary<int, System.Collections.Generic.List<int>>> dictionary, long activeSessionID) {
            base.Channel.CreateCertificateNotification(dictionary, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ResultSentLog> GetResultSentLogs(long inspectionCompanyId, long activeSessionId) {
            return base.Channel.GetResultSentLogs(inspectionCompanyId, activeSessionId);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ConsigneeResultSentLog> GetConsigneeResultSentLogs(long inspectionCompanyId, long activeSessionId) {
            return base.Channel.GetConsigneeResultSentLogs(inspectionCompanyId, activeSessionId);
        }
        
        public void ResendEmailsAndFaxes(System.Collections.Generic.List<POCO_Entities.ResultSentLog> resultsList, System.Collections.Generic.List<POCO_Entities.ConsigneeResultSentLog> consigneeResultsList, long activeSessionId) {
            base.Channel.ResendEmailsAndFaxes(resultsList, consigneeResultsList, activeSessionId);
        }
        
        public POCO_Entities.Statement getStatement(int StatementNum, long activeSessionID) {
            return base.Channel.getStatement(StatementNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.EMTaxData> getEOMTaxTable(int inspectionCompanyID, System.DateTime start, System.DateTime end, int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getEOMTaxTable(inspectionCompanyID, start, end, startPoint, endPoint, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Statement> getAllStatementsbyCustomers(System.DateTime start, System.DateTime end, System.Collections.Generic.List<int> myCusts, long activeSessionID) {
            return base.Channel.getAllStatementsbyCustomers(start, end, myCusts, activeSessionID);
        }
        
        public void saveStatement(POCO_Entities.Statement myStatement, long activeSessionID) {
            base.Channel.saveStatement(myStatement, activeSessionID);
        }
        
        public void saveEmailStatement(int customerConfigId, System.DateTime startDate, System.DateTime endDate, System.DateTime statementDate, long activeSessionID) {
            base.Channel.saveEmailStatement(customerConfigId, startDate, endDate, statementDate, activeSessionID);
        }
        
        public void saveUser(POCO_Entities.User user, long activeSessionID) {
            base.Channel.saveUser(user, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.News> GetAllNewsItems(long activeSessionID) {
            return base.Channel.GetAllNewsItems(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.AflatoxinRemarks> getAllAfalatoxinRemarks(long activeSessionID) {
            return base.Channel.getAllAfalatoxinRemarks(activeSessionID);
        }
        
        public long CountAflatoxinRemarks(long activeSessionID) {
            return base.Channel.CountAflatoxinRemarks(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.RightsDefinition> getAllRightDefinitions(long activeSessionID) {
            return base.Channel.getAllRightDefinitions(activeSessionID);
        }
        
        public long CountRightsDefinitions(long activeSessionID) {
            return base.Channel.CountRightsDefinitions(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.UserRight> getUserRightbyUserId(int userId, long activeSessionID) {
            return base.Channel.getUserRightbyUserId(userId, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.VomitoxinRemarks> getAllVomitoxinRemarks(long activeseesionId) {
            return base.Channel.getAllVomitoxinRemarks(activeseesionId);
        }
        
        public long CountVomitoxinRemarks(long activeSessionId) {
            return base.Channel.CountVomitoxinRemarks(activeSessionId);
        }
        
        public System.Collections.Generic.List<POCO_Entities.CALLENIX922AdditionalItem> Get922AdditionalItems(long inspectionCompanyId, long activeSessionID) {
            return base.Channel.Get922AdditionalItems(inspectionCompanyId, activeSessionID);
        }
        
        public bool Update922AdditionalItems(System.Collections.Generic.List<POCO_Entities.CALLENIX922AdditionalItem> itemsList, long activeSessionID) {
            return base.Channel.Update922AdditionalItems(itemsList, activeSessionID);
        }
        
        public POCO_Entities.CALLENIX922Report.CALLENIX922Report Get922ReportData(long inspectionCompanyId, System.DateTime startDate, System.DateTime endDate, long activeSessionID) {
            return base.Channel.Get922ReportData(inspectionCompanyId, startDate, endDate, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.endMonthReport> getEndOfMonthReport(int inspectionCompanyID, System.DateTime start, System.DateTime end, int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getEndOfMonthReport(inspectionCompanyID, start, end, startPoint, endPoint, activeSessionID);
        }
        
        public void ChangeCommissionCompany(int InspectionId, int newConsigneeId, long activeSessionID) {
            base.Channel.ChangeCommissionCompany(InspectionId, newConsigneeId, activeSessionID);
        }
        
        public void UpdateUserFeeOnInspection(int inspectionId, bool chargeUserFee, long activeSessionID) {
            base.Channel.UpdateUserFeeOnInspection(inspectionId, chargeUserFee, activeSessionID);
        }
        
        public long saveInvoiceLineItemEditTrans(POCO_Entities.InvoiceLineItem i, long activeSessionID) {
            return base.Channel.saveInvoiceLineItemEditTrans(i, activeSessionID);
        }
        
        public decimal saveCustomerByInt(int CustomerId, decimal startbalance, System.DateTime startDate, System.DateTime endDate, long activeSessionID) {
            return base.Channel.saveCustomerByInt(CustomerId, startbalance, startDate, endDate, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspection> getRefreshInspections(System.Collections.Generic.List<int> IDList, long activeSessionID) {
            return base.Channel.getRefreshInspections(IDList, activeSessionID);
        }
        
        public void saveInspectionCompanyStatementDate(long myInspectionCompanyId, System.DateTime StatementDate, long activeSessionID) {
            base.Channel.saveInspectionCompanyStatementDate(myInspectionCompanyId, StatementDate, activeSessionID);
        }
        
        public POCO_Entities.InspectionCompanyConfig getInspectionCompanyConfigByInspectionCompanyId(int InspectionCompanyId, long activeSessionID) {
            return base.Channel.getInspectionCompanyConfigByInspectionCompanyId(InspectionCompanyId, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspection> getAllVoidedCertificatesByDateRange(int companyId, System.DateTime StartDate, System.DateTime EndDate, long activeSessionID) {
            return base.Channel.getAllVoidedCertificatesByDateRange(companyId, StartDate, EndDate, activeSessionID);
        }
        
        public System.Collections.Generic.Dictionary<int, System.DateTime> getInspectionRefreshDictionary(int inspectionCompanyId, System.DateTime lastRefreshTime, long activeSessionID) {
            return base.Channel.getInspectionRefreshDictionary(inspectionCompanyId, lastRefreshTime, activeSessionID);
        }
        
        public POCO_Entities.InvoiceLineItem GetInvoiceLineItemByInspectionCompany(long invoiceID, long InspectionCompanyId, long activeSessionID) {
            return base.Channel.GetInvoiceLineItemByInspectionCompany(invoiceID, InspectionCompanyId, activeSessionID);
        }
        
        public string getDailyActivityInspectionData(int inspectionId, long activeSessionID) {
            return base.Channel.getDailyActivityInspectionData(inspectionId, activeSessionID);
        }
        
        public int getInvoiceCount(int CompanyNum, System.DateTime start, System.DateTime end, long activeSessionID) {
            return base.Channel.getInvoiceCount(CompanyNum, start, end, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Invoice> GetInvoicesByInspection(long InspectionId, long activeSessionID) {
            return base.Channel.GetInvoicesByInspection(InspectionId, activeSessionID);
        }
        
        public POCO_Entities.CertificateType getCertificateType(int CertificateTypeNum, long activeSessionID) {
            return base.Channel.getCertificateType(CertificateTypeNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.CertificateType> getAllCertificateTypes(long activeSessionID) {
            return base.Channel.getAllCertificateTypes(activeSessionID);
        }
        
        public long CountCertificateTypes(long activeSessionID) {
            return base.Channel.CountCertificateTypes(activeSessionID);
        }
        
        public POCO_Entities.CertificateTypeServiceType getCertificateTypeServiceType(int CertificateTypeServiceTypeNum, long activeSessionID) {
            return base.Channel.getCertificateTypeServiceType(CertificateTypeServiceTypeNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.CertificateTypeServiceType> getAllCertificateTypeServiceTypes(long activeSessionID) {
            return base.Channel.getAllCertificateTypeServiceTypes(activeSessionID);
        }
        
        public long CountCertificateTypeServiceTypes(long activeSessionID) {
            return base.Channel.CountCertificateTypeServiceTypes(activeSessionID);
        }
        
        public POCO_Entities.Consignee getConsignee(int ConsigneeNum, long activeSessionID) {
            return base.Channel.getConsignee(ConsigneeNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Consignee> getAllConsignees(long activeSessionID) {
            return base.Channel.getAllConsignees(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Consignee> GetGlobalConsignees(long activeSessionID) {
            return base.Channel.GetGlobalConsignees(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ConsigneeConfig> GetConsigneeConfigsByCompany(int InspectionCompanyId, long ActiveSessionId) {
            return base.Channel.GetConsigneeConfigsByCompany(InspectionCompanyId, ActiveSessionId);
        }
        
        public long SaveConsigneeConfig(POCO_Entities.ConsigneeConfig consigneeConfig, long activeSessionID) {
            return base.Channel.SaveConsigneeConfig(consigneeConfig, activeSessionID);
        }
        
        public POCO_Entities.Consignee saveConsignee(POCO_Entities.Consignee myConsignee, long activeSessionID) {
            return base.Channel.saveConsignee(myConsignee, activeSessionID);
        }
        
        public void RemoveConsigneeFromAgency(int inspectionCompanyId, int consigneeId, long activeSessionID) {
            base.Channel.RemoveConsigneeFromAgency(inspectionCompanyId, consigneeId, activeSessionID);
        }
        
        public long CountConsignees(long activeSessionID) {
            return base.Channel.CountConsignees(activeSessionID);
        }
        
        public POCO_Entities.Customer getCustomer(int CustomerNum, long activeSessionID) {
            return base.Channel.getCustomer(CustomerNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Customer> getAllCustomersbyCompany(int inspectionCompanyID, int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllCustomersbyCompany(inspectionCompanyID, startPoint, endPoint, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Customer> getAllCustomers(int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllCustomers(startPoint, endPoint, activeSessionID);
        }
        
        public long CountCustomerByInspectionCompany(long inspectionCompanyID, long activeSessionID) {
            return base.Channel.CountCustomerByInspectionCompany(inspectionCompanyID, activeSessionID);
        }
        
        public long CountALLCustomerConfigsByInspectionCompany(long inspectionCompanyID, long activeSessionID) {
            return base.Channel.CountALLCustomerConfigsByInspectionCompany(inspectionCompanyID, activeSessionID);
        }
        
        public int saveCustomer(POCO_Entities.Customer myCustomer, long activeSessionID) {
            return base.Channel.saveCustomer(myCustomer, activeSessionID);
        }
        
        public void deleteCustomer(int customerId, long activeSessionID) {
            base.Channel.deleteCustomer(customerId, activeSessionID);
        }
        
        public POCO_Entities.CustomerConfig getCustomerConfig(int CustomerConfigNum, long activeSessionID) {
            return base.Channel.getCustomerConfig(CustomerConfigNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.CustomerConfig> getAllCustomerConfigsbyCompany(int inspectionCompanyID, int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllCustomerConfigsbyCompany(inspectionCompanyID, startPoint, endPoint, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.CustomerConfig> getAllCustomerConfigsbyCompanyALL(int inspectionCompanyID, int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllCustomerConfigsbyCompanyALL(inspectionCompanyID, startPoint, endPoint, activeSessionID);
        }
        
        public long CountCustomerConfigbyInspectionCompany(long inspectionCompanyID, long activeSessionID) {
            return base.Channel.CountCustomerConfigbyInspectionCompany(inspectionCompanyID, activeSessionID);
        }
        
        public POCO_Entities.CustomerConfig saveCustomerConfig(POCO_Entities.CustomerConfig myCustomerConfig, long activeSessionID) {
            return base.Channel.saveCustomerConfig(myCustomerConfig, activeSessionID);
        }
        
        public POCO_Entities.ExportCountry getExportCountry(int ConsigneeExportCountry, long activeSessionID) {
            return base.Channel.getExportCountry(ConsigneeExportCountry, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ExportCountry> getAllExportCountries(long activeSessionID) {
            return base.Channel.getAllExportCountries(activeSessionID);
        }
        
        public long CountExportCountries(long activeSessionID) {
            return base.Channel.CountExportCountries(activeSessionID);
        }
        
        public POCO_Entities.GrainCarrier getGrainCarrier(int GrainCarrierNum, long activeSessionID) {
            return base.Channel.getGrainCarrier(GrainCarrierNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.GrainCarrier> getAllGrainCarriers(long activeSessionID) {
            return base.Channel.getAllGrainCarriers(activeSessionID);
        }
        
        public void saveGrainCarrier(POCO_Entities.GrainCarrier myGrainCarrier, long activeSessionID) {
            base.Channel.saveGrainCarrier(myGrainCarrier, activeSessionID);
        }
        
        public void deleteGrainCarrier(POCO_Entities.GrainCarrier myGrainCarrier, long activeSessionID) {
            base.Channel.deleteGrainCarrier(myGrainCarrier, activeSessionID);
        }
        
        public long CountGrainCarriers(long activeSessionID) {
            return base.Channel.CountGrainCarriers(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.SampleMethod> getAllSampleMethods(long activeSessionID) {
            return base.Channel.getAllSampleMethods(activeSessionID);
        }
        
        public long CountSampleMethods(long activeSessionID) {
            return base.Channel.CountSampleMethods(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.CompanyCarrierSampleMethod> getAllCompanyCarrierSampleMethods(int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllCompanyCarrierSampleMethods(startPoint, endPoint, activeSessionID);
        }
        
        public long CountCompanyCarrierSampleMethods(long activeSessionID) {
            return base.Channel.CountCompanyCarrierSampleMethods(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.CompanyCarrierSampleMethod> getAllCompanyCarrierSampleMethodsByInspectionCompany(long inspectionCompanyID, long activeSessionID) {
            return base.Channel.getAllCompanyCarrierSampleMethodsByInspectionCompany(inspectionCompanyID, activeSessionID);
        }
        
        public long CountCompanyCarrierSampleMethodsByCompany(long inspectionCompanyID, long activeSessionID) {
            return base.Channel.CountCompanyCarrierSampleMethodsByCompany(inspectionCompanyID, activeSessionID);
        }
        
        public POCO_Entities.Inspection getInspection(string InspectionNum, long activeSessionID) {
            return base.Channel.getInspection(InspectionNum, activeSessionID);
        }
        
        public POCO_Entities.Inspection getInspectionById(int InspectionID, long activeSessionID) {
            return base.Channel.getInspectionById(InspectionID, activeSessionID);
        }
        
        public void voidCertificateBatchById(System.Collections.Generic.List<int> certIdList, long activeSessionID) {
            base.Channel.voidCertificateBatchById(certIdList, activeSessionID);
        }
        
        public POCO_Entities.Inspection GetInspectionByPanTicket(string PanTicketNum, long InspectionCompanyId, long activeSessionID) {
            return base.Channel.GetInspectionByPanTicket(PanTicketNum, InspectionCompanyId, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspection> getInspectionsByIdRange(int inspectionCompanyId, long startId, long endId, long activeSessionID) {
            return base.Channel.getInspectionsByIdRange(inspectionCompanyId, startId, endId, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspection> GetListOfInspectionsByPanTicket(string PanTicketNum, long InspectionCompanyId, string certtype, long activeSessionID) {
            return base.Channel.GetListOfInspectionsByPanTicket(PanTicketNum, InspectionCompanyId, certtype, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspection> getAllInspectionsNotPrintedbyCompany(int companyId, int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.getAllInspectionsNotPrintedbyCompany(companyId, startPoint, endPoint, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.InspectionFactorData> GetInspectionFactorData(int inspectionID, long activeSessionID) {
            return base.Channel.GetInspectionFactorData(inspectionID, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.InspectionRemarksSpecialGrades> GetInspectionRemarksSpecialGrades(int inspectionID, long activeSessionID) {
            return base.Channel.GetInspectionRemarksSpecialGrades(inspectionID, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspection> RefreshInspectionList(int inspectionCompanyId, System.DateTime lastRefreshTime, int startPoint, int endPoint, long activeSessionID) {
            return base.Channel.RefreshInspectionList(inspectionCompanyId, lastRefreshTime, startPoint, endPoint, activeSessionID);
        }
        
        public long RefreshInspectionListCount(int inspectionCompanyId, System.DateTime lastRefreshTime, long activeSessionID) {
            return base.Channel.RefreshInspectionListCount(inspectionCompanyId, lastRefreshTime, activeSessionID);
        }
        
        public System.Collections.Generic.List<int> RefreshInspectionListForPrintedCerts(int inspectionCompanyId, System.DateTime lastRefreshTime, long activeSessionID) {
            return base.Channel.RefreshInspectionListForPrintedCerts(inspectionCompanyId, lastRefreshTime, activeSessionID);
        }
        
        public long CountInspectionsNotPrintedbyCompany(long inspectionCompanyID, long activeSessionID) {
            return base.Channel.CountInspectionsNotPrintedbyCompany(inspectionCompanyID, activeSessionID);
        }
        
        public int saveInspection(POCO_Entities.Inspection myInspection, long activeSessionID) {
            return base.Channel.saveInspection(myInspection, activeSessionID);
        }
        
        public void UpdateInspectionsToBePrinted(System.Collections.Generic.List<long> inspectionIdList, string PrintedAt, long activeSessionID) {
            base.Channel.UpdateInspectionsToBePrinted(inspectionIdList, PrintedAt, activeSessionID);
        }
        
        public long GetCertificateNumber(int inspectionId) {
            return base.Channel.GetCertificateNumber(inspectionId);
        }
        
        public void UpdateInspectionsToBeProofed(System.Collections.Generic.List<long> inspectionIdList, long activeSessionID) {
            base.Channel.UpdateInspectionsToBeProofed(inspectionIdList, activeSessionID);
        }
        
        public long saveInspectionFactorData(POCO_Entities.InspectionFactorData inspData, long activeSessionID) {
            return base.Channel.saveInspectionFactorData(inspData, activeSessionID);
        }
        
        public long saveInspectionRemarks(POCO_Entities.InspectionRemarksSpecialGrades inspData, long activeSessionID) {
            return base.Channel.saveInspectionRemarks(inspData, activeSessionID);
        }
        
        public void deleteInspection(POCO_Entities.Inspection myInspection, long activeSessionID) {
            base.Channel.deleteInspection(myInspection, activeSessionID);
        }
        
        public POCO_Entities.Inspection CheckInspectionPanTixs(long inspectionCompanyId, string panTicketNumber, string certType, long activeSessionID) {
            return base.Channel.CheckInspectionPanTixs(inspectionCompanyId, panTicketNumber, certType, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspection> SearchInspections(long inspectionCompanyId, string identification, string panTicketNumber, string certNumber, POCO_Entities.ServicePoint servicePoint, POCO_Entities.CustomerConfig customerConfig, POCO_Entities.CertificateTypeServiceType certType, System.Nullable<bool> isProofed, System.Nullable<bool> isPrinted, System.Nullable<System.DateTime> startDate, System.Nullable<System.DateTime> endDate, int startpoint, int endpoint, long activeSessionID) {
            return base.Channel.SearchInspections(inspectionCompanyId, identification, panTicketNumber, certNumber, servicePoint, customerConfig, certType, isProofed, isPrinted, startDate, endDate, startpoint, endpoint, activeSessionID);
        }
        
        public int SearchInspectionsCount(int inspectionCompanyId, string identification, string panTicketNumber, string certNumber, POCO_Entities.ServicePoint servicePoint, POCO_Entities.CustomerConfig customerConfig, POCO_Entities.CertificateTypeServiceType certType, System.Nullable<bool> isProofed, System.Nullable<bool> isPrinted, System.Nullable<System.DateTime> startDate, System.Nullable<System.DateTime> endDate, long activeSessionID) {
            return base.Channel.SearchInspectionsCount(inspectionCompanyId, identification, panTicketNumber, certNumber, servicePoint, customerConfig, certType, isProofed, isPrinted, startDate, endDate, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.InspectionType> GetInspectionTypes(long activeSessionID) {
            return base.Channel.GetInspectionTypes(activeSessionID);
        }
        
        public long CountInspectionTypes(long activeSessionID) {
            return base.Channel.CountInspectionTypes(activeSessionID);
        }
        
        public string GetMetricTons(System.Nullable<int> inspectionCompanyID, System.Nullable<int> customerID, System.DateTime startDate, System.DateTime endDate, long activeSessionID) {
            return base.Channel.GetMetricTons(inspectionCompanyID, customerID, startDate, endDate, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ResultsEmailInspection> GetPrintedInspectionsThatHaveNoResultsSent(int InspectionCompanyId, long ActiveSessionId) {
            return base.Channel.GetPrintedInspectionsThatHaveNoResultsSent(InspectionCompanyId, ActiveSessionId);
        }
        
        public POCO_Entities.InspectionCompany getCompanyByUsername(string username, long activeSessionID) {
            return base.Channel.getCompanyByUsername(username, activeSessionID);
        }
        
        public void moveImportToProof(int InspectionID, long activeSessionID) {
            base.Channel.moveImportToProof(InspectionID, activeSessionID);
        }
        
        public void saveInspectionCompanyAfla(long CompanyId, string AflaKit, long activeSessionID) {
            base.Channel.saveInspectionCompanyAfla(CompanyId, AflaKit, activeSessionID);
        }
        
        public void saveInspectionCompanyFumThreshold(long InspectionCompanyId, long FumKitThreshold, long activeSessionID) {
            base.Channel.saveInspectionCompanyFumThreshold(InspectionCompanyId, FumKitThreshold, activeSessionID);
        }
        
        public POCO_Entities.InspectionCompany getInspectionCompany(int InspectionCompanyNum, long activeSessionID) {
            return base.Channel.getInspectionCompany(InspectionCompanyNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.InspectionCompany> getAllInspectionCompanies(long activeSessionID) {
            return base.Channel.getAllInspectionCompanies(activeSessionID);
        }
        
        public void saveInspectionCompany(POCO_Entities.InspectionCompany myInspectionCompany, long activeSessionID) {
            base.Channel.saveInspectionCompany(myInspectionCompany, activeSessionID);
        }
        
        public void deleteInspectionCompany(POCO_Entities.InspectionCompany myInspectionCompany, long activeSessionID) {
            base.Channel.deleteInspectionCompany(myInspectionCompany, activeSessionID);
        }
        
        public void deleteInspectionFactorData(int myInspectionId, long activeSessionID) {
            base.Channel.deleteInspectionFactorData(myInspectionId, activeSessionID);
        }
        
        public void deleteSingleInspectionFactorData(long inspectionFactorDataId, long inspectionId, long factorId, long activeSessionID) {
            base.Channel.deleteSingleInspectionFactorData(inspectionFactorDataId, inspectionId, factorId, activeSessionID);
        }
        
        public void deleteInspectionRemarks(int myInspectionId, long activeSessionID) {
            base.Channel.deleteInspectionRemarks(myInspectionId, activeSessionID);
        }
        
        public POCO_Entities.InspectionCompanyConfig getCompanyConfigByUsername(string username, long activeSessionID) {
            return base.Channel.getCompanyConfigByUsername(username, activeSessionID);
        }
        
        public POCO_Entities.InspectionCompanyConfig getInspectionCompanyConfig(int InspectionCompanyConfigNum, long activeSessionID) {
            return base.Channel.getInspectionCompanyConfig(InspectionCompanyConfigNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.InspectionCompanyConfig> getAllInspectionCompanyConfigs(long inspectionCompanyId, long activeSessionID) {
            return base.Channel.getAllInspectionCompanyConfigs(inspectionCompanyId, activeSessionID);
        }
        
        public POCO_Entities.InspectionCompanyConfig saveInspectionCompanyConfig(POCO_Entities.InspectionCompanyConfig myInspectionCompanyConfig, long activeSessionID) {
            return base.Channel.saveInspectionCompanyConfig(myInspectionCompanyConfig, activeSessionID);
        }
        
        public POCO_Entities.Inspector getInspector(int InspectorNum, long activeSessionID) {
            return base.Channel.getInspector(InspectorNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspector> getAllInspectors(long activeSessionID) {
            return base.Channel.getAllInspectors(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Inspector> getAllInspectorsbyCompany(int companyId, long activeSessionID) {
            return base.Channel.getAllInspectorsbyCompany(companyId, activeSessionID);
        }
        
        public int saveInspector(POCO_Entities.Inspector myInspector, long activeSessionID) {
            return base.Channel.saveInspector(myInspector, activeSessionID);
        }
        
        public void deleteInspector(POCO_Entities.Inspector myInspector, long activeSessionID) {
            base.Channel.deleteInspector(myInspector, activeSessionID);
        }
        
        public long CountInspectorsbyCompany(long inspectionCompanyID, long activeSessionID) {
            return base.Channel.CountInspectorsbyCompany(inspectionCompanyID, activeSessionID);
        }
        
        public POCO_Entities.Payment getPayment(int PaymentNum, long activeSessionID) {
            return base.Channel.getPayment(PaymentNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Payment> getAllPaymentsbyCustomerandDateRange(int CustomerId, System.DateTime start, System.DateTime end, long activeSessionID) {
            return base.Channel.getAllPaymentsbyCustomerandDateRange(CustomerId, start, end, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Payment> getAllPaymentsbyCompanyandDateRange(int CompanyId, System.DateTime start, System.DateTime end, long activeSessionID) {
            return base.Channel.getAllPaymentsbyCompanyandDateRange(CompanyId, start, end, activeSessionID);
        }
        
        public void savePayment(POCO_Entities.Payment myPayment, long activeSessionID) {
            base.Channel.savePayment(myPayment, activeSessionID);
        }
        
        public void deletePayment(POCO_Entities.Payment myPayment, long activeSessionID) {
            base.Channel.deletePayment(myPayment, activeSessionID);
        }
        
        public POCO_Entities.ServicePoint getServicePoint(int ServicePointNum, long activeSessionID) {
            return base.Channel.getServicePoint(ServicePointNum, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ServicePoint> getAllServicePoints(long activeSessionID) {
            return base.Channel.getAllServicePoints(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ServicePoint> getAllServicePointsbyCompany(int companyId, long activeSessionID) {
            return base.Channel.getAllServicePointsbyCompany(companyId, activeSessionID);
        }
        
        public void saveServicePoint(POCO_Entities.ServicePoint myServicePoint, long activeSessionID) {
            base.Channel.saveServicePoint(myServicePoint, activeSessionID);
        }
        
        public void deleteServicePoint(POCO_Entities.ServicePoint myServicePoint, long activeSessionID) {
            base.Channel.deleteServicePoint(myServicePoint, activeSessionID);
        }
        
        public long CountServicePointsbyCompany(long inspectionCompanyID, long activeSessionID) {
            return base.Channel.CountServicePointsbyCompany(inspectionCompanyID, activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Product> getAllProducts(long activeSessionID) {
            return base.Channel.getAllProducts(activeSessionID);
        }
        
        public long CountProducts(long activeSessionID) {
            return base.Channel.CountProducts(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Commodity> getAllCommodities(long activeSessionID) {
            return base.Channel.getAllCommodities(activeSessionID);
        }
        
        public long CountCommodities(long activeSessionID) {
            return base.Channel.CountCommodities(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Commodity> getUnofficialCommodities(long activeSessionID) {
            return base.Channel.getUnofficialCommodities(activeSessionID);
        }
        
        public long CountUnofficialCommodities(long activeSessionID) {
            return base.Channel.CountUnofficialCommodities(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Class> getAllClasses(long activeSessionID) {
            return base.Channel.getAllClasses(activeSessionID);
        }
        
        public long CountClasses(long activeSessionID) {
            return base.Channel.CountClasses(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Subclass> getAllSubclasses(long activeSessionID) {
            return base.Channel.getAllSubclasses(activeSessionID);
        }
        
        public long CountSubclasses(long activeSessionID) {
            return base.Channel.CountSubclasses(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ACCAbbreviation> getAllACCAbbreviations(long activeSessionID) {
            return base.Channel.getAllACCAbbreviations(activeSessionID);
        }
        
        public long CountACCAbbreviations(long activeSessionID) {
            return base.Channel.CountACCAbbreviations(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.ACCAbbreviation> getUnofficialACCAbbreviations(long activeSessionID) {
            return base.Channel.getUnofficialACCAbbreviations(activeSessionID);
        }
        
        public long CountUnofficialACCAbbreviations(long activeSessionID) {
            return base.Channel.CountUnofficialACCAbbreviations(activeSessionID);
        }
        
        public System.Collections.Generic.List<POCO_Entities.Grade> getAllGrades(long activeSessionID) {
            return base.Channel.getAllGrades(activeSessionID);
        }
    }
}
