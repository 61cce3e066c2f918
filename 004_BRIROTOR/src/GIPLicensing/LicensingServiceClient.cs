namespace BRIROTOR.GIPLicensing {
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class LicensingServiceClient : System.ServiceModel.ClientBase<ILicensingService>, ILicensingService {
        
        public LicensingServiceClient() {
        }
        
        public LicensingServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public LicensingServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public LicensingServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public LicensingServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public long CheckAvailableLicenses(long inspectionCompanyID) {
            return base.Channel.CheckAvailableLicenses(inspectionCompanyID);
        }
        
        public POCO_Entities.ActiveSession CreateNewSession(long inspectionCompanyID, long userID) {
            return base.Channel.CreateNewSession(inspectionCompanyID, userID);
        }
        
        public POCO_Entities.ActiveSession LogOffSession(long inspectionCompanyID, long userID) {
            return base.Channel.LogOffSession(inspectionCompanyID, userID);
        }
        
        public void LogOffCurrentSession(long activeSessionID) {
            base.Channel.LogOffCurrentSession(activeSessionID);
        }
        
        public POCO_Entities.ActiveSession CheckActivity(long activeSessionID) {
            return base.Channel.CheckActivity(activeSessionID);
        }
        
        public void CheckAllLicenseActivity() {
            base.Channel.CheckAllLicenseActivity();
        }
    }
}
