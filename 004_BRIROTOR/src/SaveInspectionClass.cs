/*
 * Saves an inspection through the WCF client as part of constructing the object. The constructor
 * clones the inspection and clears the clone's related-object references while keeping the foreign
 * key ids. It sends the clone with the active session id. On success it writes the returned id
 * back onto the caller's inspection and keeps that object in the Inspection field. Progress steps
 * go to a separate upload log file, and a failure goes to the application logger.
 */
using System;
using POCO_Entities;
using BitFactory.Logging;

namespace BRIROTOR
{
    public class SaveInspectionClass
    {
        public Inspection Inspection;
        public FileLogger logger;

        /// <summary>
        /// After construction, Inspection is null if the save threw; otherwise it is the very
        /// object passed in, now carrying the id the service returned.
        /// </summary>
        public SaveInspectionClass(Inspection inspection)
        {
            logger = new FileLogger("C:\\MelroTra\\UploadThreadLog.log");
            logger.LogStatus("SaveInspection - Start");
            // The references are cleared on the clone, so the caller's inspection keeps its
            // related objects.
            Inspection clone = inspection.Clone();
            clone.ACCAbbreviation = null;
            clone.CustomerConfig = null;
            if (clone.InspectorId != null)
            {
                // The id is read from the original before the reference is nulled and assigned
                // again afterwards, so the clone still carries the original id whatever clearing
                // Inspector does.
                int inspectorId = (int)inspection.InspectorId;
                clone.Inspector = null;
                clone.InspectorId = inspectorId;
            }
            if (clone.ConsigneeId != null)
            {
                int consigneeId = (int)inspection.ConsigneeId;
                clone.Consignee = null;
                clone.ConsigneeId = consigneeId;
            }
            clone.ServicePoint = null;
            clone.InspectionFactorDatas = null;
            clone.InspectionRemarksSpecialGrades = null;
            clone.CertificateNotification = null;
            clone.CertificateTypeServiceType = null;
            clone.InspectionType = null;
            clone.CustomerConfigLocation = null;
            clone.Invoices = null;
            if (clone.CompanyCarrierSampleMethodId != null)
            {
                int companyCarrierSampleMethodId = (int)inspection.CompanyCarrierSampleMethodId;
                clone.CompanyCarrierSampleMethod = null;
                clone.CompanyCarrierSampleMethodId = companyCarrierSampleMethodId;
            }
            clone.InspectionCompanyConfig = null;
            try
            {
                logger.LogStatus("SaveInspection - WCFCall");
                // Only the original receives the returned id; the clone is not used after this
                // call.
                inspection.InspectionId = App.WCFClient.saveInspection(clone, App.myGlobals.session.ActiveSessionId);
                Inspection = inspection;
                logger.LogStatus("SaveInspection - WCFCall Done");
            }
            catch (Exception e)
            {
                e.ToString();
                App.myGlobals.logger.LogError("Error while saving inspection with pan ticket number: " + clone.PanTicketNumber + "\r\n" + e.ToString());
            }
            logger.LogStatus("SaveInspection - Done");
        }
    }
}
