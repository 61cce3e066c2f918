namespace BRIROTOR.GIPLicensing
{
    using System.CodeDom.Compiler;
    using System.ServiceModel;
    using POCO_Entities;

    [GeneratedCode("System.ServiceModel", "4.0.0.0")]
    [ServiceContract(ConfigurationName = "GIPLicensing.ILicensingService")]
    public interface ILicensingService
    {
        [OperationContract(Action = "http://tempuri.org/ILicensingService/CheckAvailableLicenses", ReplyAction = "http://tempuri.org/ILicensingService/CheckAvailableLicensesResponse")]
        long CheckAvailableLicenses(long inspectionCompanyID);

        [OperationContract(Action = "http://tempuri.org/ILicensingService/CreateNewSession", ReplyAction = "http://tempuri.org/ILicensingService/CreateNewSessionResponse")]
        ActiveSession CreateNewSession(long inspectionCompanyID, long userID);

        [OperationContract(Action = "http://tempuri.org/ILicensingService/LogOffSession", ReplyAction = "http://tempuri.org/ILicensingService/LogOffSessionResponse")]
        ActiveSession LogOffSession(long inspectionCompanyID, long userID);

        [OperationContract(Action = "http://tempuri.org/ILicensingService/LogOffCurrentSession", ReplyAction = "http://tempuri.org/ILicensingService/LogOffCurrentSessionResponse")]
        void LogOffCurrentSession(long activeSessionID);

        [OperationContract(Action = "http://tempuri.org/ILicensingService/CheckActivity", ReplyAction = "http://tempuri.org/ILicensingService/CheckActivityResponse")]
        ActiveSession CheckActivity(long activeSessionID);

        [OperationContract(Action = "http://tempuri.org/ILicensingService/CheckAllLicenseActivity", ReplyAction = "http://tempuri.org/ILicensingService/CheckAllLicenseActivityResponse")]
        void CheckAllLicenseActivity();
    }
}
