/*
 * Runs a background loop that turns queued inspections into certificate PDFs and prints them.
 * PrintThreadMain drains printData.printQueue through Print, which fills in related records from
 * global lists or the server, gets a certificate number, creates a PDF and adds its path to
 * pdfFileBatch. PrintBatch merges up to 25 of those files into one PDF, sends it to the printer
 * named in the ini config and clears the batch. Inspections whose lookups or PDF creation fail go
 * to printData.errorQueue. When the print queue is empty, TryToPrintErrorData retries one of them
 * at a time, printing it on its own. The isPrinting and isError flags report progress to other
 * code.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using System.IO;
using POCO_Entities;
using O2S.Components.PDFRender4NET.Printing;
using Telerik.Windows.Controls;
using System.Drawing.Printing;
using Nini.Config;

namespace BRIROTOR
{
    public class PrintingThread
    {
        /// <summary>
        /// Shared with other code, which adds inspections to its queues and clears
        /// isPrintThreadAlive to stop the loop.
        /// </summary>
        public PrintingThreadData printData;
        /// <summary>
        /// Paths of PDFs created by Print that are waiting to be merged and printed by PrintBatch.
        /// </summary>
        public List<string> pdfFileBatch;
        /// <summary>
        /// Static, so every PrintingThread instance writes to the same log file.
        /// </summary>
        public static BitFactory.Logging.FileLogger log = new BitFactory.Logging.FileLogger("C:\\MelroTra\\PrintingThreadLog.log");

        public PrintingThread(PrintingThreadData data)
        {
            printData = data;
            pdfFileBatch = new List<string>();
        }

        /// <summary>
        /// The outer loop tests isPrintThreadAlive only after each pass, so at least one pass runs,
        /// and a stop request is seen only after the current drain or the 30-second sleep ends.
        /// </summary>
        public void PrintThreadMain()
        {
            do
            {
                if (printData.printQueue.Count > 0)
                {

                    do
                    {
                        // Each call handles one inspection, so the inner loop keeps going while
                        // other code is still adding to the queue.
                        Print();

                    } while (printData.printQueue.Count > 0);

                    // Prints the leftover files from a drain that did not end on a full batch,
                    // e.g. 27 inspections give a batch of 25 and then one of 2.
                    if (pdfFileBatch.Count > 0)
                    {
                        PrintBatch();
                    }
                    
                    // Print sets isPrinting, and it is cleared only here, after the queue is empty
                    // and the remaining batch has been sent.
                    printData.isPrinting = false;
                }
                else
                {

                    if (printData.errorQueue.Count() > 0)
                    {
                        // Only one errored inspection is retried per idle pass, so a backlog
                        // drains at one item every 30 seconds.
                        TryToPrintErrorData();
                    }

                    Thread.Sleep(30000);
                }

            } while (printData.isPrintThreadAlive);
        }

        /// <summary>
        /// Resolves one inspection's related data, assigns its certificate number and creates its
        /// PDF. Must only be called when printQueue is not empty.
        /// </summary>
        public void Print()
        {

            log.LogStatus("Attempt To Print Data");
            printData.isPrinting = true;
            printData.isError = false;

            Inspection inspection = printData.printQueue.Dequeue();
            log.LogInfo("InspectionID:" + inspection.InspectionId);

            // These server calls run before the try block below, so any exception they throw
            // leaves Print instead of sending the inspection to errorQueue.
            if (inspection.CustomerConfig == null)
            {
                inspection.CustomerConfig = App.WCFClient.getCustomerConfig(inspection.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
            }
            if (inspection.CustomerConfig.Customer == null)
            {
                inspection.CustomerConfig.Customer = App.WCFClient.getCustomer(inspection.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
            }
            // The company config is found through the customer's InspectionCompanyId; its
            // CertPrefix builds the certificate number and its InspectionCompany is copied onto
            // the inspection's own company config.
            InspectionCompanyConfig companyConfig = App.WCFClient.getInspectionCompanyConfig(inspection.CustomerConfig.Customer.InspectionCompanyId, App.myGlobals.session.ActiveSessionId);
            if (inspection.InspectionCompanyConfig != null)
            {
                inspection.InspectionCompanyConfig.InspectionCompany = companyConfig.InspectionCompany;
            }

            // PrintedAt is replaced only when the current user's office location is not blank, so
            // a blank location keeps whatever value the inspection already had.
            if (!String.IsNullOrWhiteSpace(App.myGlobals.currentUser.OfficeLocation))
            {
                inspection.PrintedAt = App.myGlobals.currentUser.OfficeLocation;
            }


            long certNumber = App.WCFClient.GetCertificateNumber(inspection.InspectionId);

            // The server returns 0 while no certificate number exists yet, so it is polled every 2
            // seconds for up to five minutes, which is about 150 calls.
            DateTime pollStart = DateTime.Now;
            TimeSpan pollLimit = new TimeSpan(0, 5, 0);

            if (certNumber == 0)
            {
                do
                {
                    Thread.Sleep(2000);
                    certNumber = App.WCFClient.GetCertificateNumber(inspection.InspectionId);
                }
                while (!(DateTime.Now - pollStart > pollLimit) && (certNumber == 0));

            }

            // The last polled number is appended to the prefix as is. If polling timed out, that
            // number is still 0, and the prefix is followed by "0".
            inspection.CertificateNumber = companyConfig.CertPrefix + certNumber.ToString();

            // Factor data is fetched from the server only when the inspection arrives without any.
            if (inspection.InspectionFactorDatas.Count() == 0)
            {
                List<InspectionFactorData> listIFD = App.WCFClient.GetInspectionFactorData(inspection.InspectionId, App.myGlobals.session.ActiveSessionId);

                foreach (InspectionFactorData data in listIFD)
                {
                    inspection.InspectionFactorDatas.Add(data);
                }
            }

            foreach (InspectionFactorData data in inspection.InspectionFactorDatas)
            {
                // FirstOrDefault leaves Factor null when factorList has no matching FactorId.
                data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
            }            

            // The ini file is reloaded for each inspection, so PrintBatch reads the printer name
            // as it currently stands in the file.
            App.myGlobals.configSource = new IniConfigSource(App.myGlobals.configFile);

            //Attempt to print first need to create a file
            PDFCreation.PDFCreator pdfCreator = new PDFCreation.PDFCreator(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, ".\\Templates\\"),
                                                                        Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, ".\\images\\"),
                                                                        Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\certs\\");
            try
            {
                inspection.ACCAbbreviation = App.myGlobals.accAbbreviationList.Where(x => x.ACCAbbreviationId == inspection.ACCAbbreviationId).FirstOrDefault();
                // This replaces the CustomerConfig fetched above. The lookup order is
                // customerList, then custconfigListALL, then the server, and a null from all three
                // is allowed to reach PDF creation.
                inspection.CustomerConfig = App.myGlobals.customerList.Where(x => x.CustomerConfigId == inspection.CustomerConfigId).FirstOrDefault();

                //Get customer config from global list of config that contains locations as well as the configs
                if (inspection.CustomerConfig == null)
                {
                    inspection.CustomerConfig = App.myGlobals.custconfigListALL.Where(x => x.CustomerConfigId == inspection.CustomerConfigId).FirstOrDefault();

                    //Last resort, go to server to get the customer config.
                    if (inspection.CustomerConfig == null)
                    {
                        inspection.CustomerConfig = App.WCFClient.getCustomerConfig(inspection.CustomerConfigId, App.myGlobals.session.ActiveSessionId);
                    }
                }

                if (inspection.CustomerConfig != null && inspection.CustomerConfig.Customer == null)
                {
                    inspection.CustomerConfig.Customer = App.WCFClient.getCustomer(inspection.CustomerConfig.CustomerId, App.myGlobals.session.ActiveSessionId);
                }
                //END-----Get customer config ---

                inspection.CustomerConfigLocation = App.myGlobals.customerList.Where(x => x.CustomerConfigId == inspection.CustomerConfigLocationId).FirstOrDefault();

                //Get customer config from global list of config that contains locations as well as the configs
                if (inspection.CustomerConfigLocation == null)
                {
                    inspection.CustomerConfigLocation = App.myGlobals.custconfigListALL.Where(x => x.CustomerConfigId == inspection.CustomerConfigLocationId).FirstOrDefault();

                    //Last resort, go to server to get the customer config.
                    if (inspection.CustomerConfigLocation == null)
                    {
                        inspection.CustomerConfigLocation = App.WCFClient.getCustomerConfig(inspection.CustomerConfigLocationId, App.myGlobals.session.ActiveSessionId);
                    }
                }

                if (inspection.CustomerConfigLocation != null && inspection.CustomerConfigLocation.Customer == null)
                {
                    inspection.CustomerConfigLocation.Customer = App.WCFClient.getCustomer(inspection.CustomerConfigLocation.CustomerId, App.myGlobals.session.ActiveSessionId);
                }
                //END-----Get customer config ---

                inspection.CompanyCarrierSampleMethod = App.myGlobals.companyCarrierSampleMethodList.Where(x => x.CompanyCarrierSampleMethodId == (inspection.CompanyCarrierSampleMethodId)).FirstOrDefault();
                inspection.CertificateTypeServiceType = App.myGlobals.certificateTypeList.Where(x => x.CertificateTypeServiceTypeId == inspection.CertificateTypeServiceTypeId).FirstOrDefault();
                inspection.InspectionType = App.myGlobals.inspectionTypeList.Where(x => x.InspectionTypeId == inspection.InspectionTypeId).FirstOrDefault();
                inspection.Consignee = App.myGlobals.consigneeList.Where(x => x.ConsigneeId == (inspection.ConsigneeId)).FirstOrDefault();
                inspection.Inspector = App.myGlobals.inspectorList.Where(x => x.InspectorId == (inspection.InspectorId)).FirstOrDefault();
                inspection.InspectionCompanyConfig = App.myGlobals.inspectionCompanyConfigList.Where(x => x.InspectionCompanyConfigId == inspection.InspectionCompanyConfigId).FirstOrDefault();
                                
                if (inspection.InspectionCompanyConfig == null)
                {
                    inspection.InspectionCompanyConfig = App.WCFClient.getInspectionCompanyConfig(inspection.InspectionCompanyConfigId, App.myGlobals.session.ActiveSessionId);
                }

                if (inspection.InspectionCompanyConfig != null)
                {
                    inspection.InspectionCompanyConfig.InspectionCompany = companyConfig.InspectionCompany;
                }

                inspection.ServicePoint = App.myGlobals.servicePointList.Where(x => x.ServicePointId == inspection.ServicePointId).FirstOrDefault();

                // A ServicePointId of 0 means the inspection has no service point, so the server
                // is asked only for a nonzero id that is missing from the global list.
                if (inspection.ServicePoint == null && inspection.ServicePointId != 0)
                {
                    inspection.ServicePoint = App.WCFClient.getServicePoint(inspection.ServicePointId, App.myGlobals.session.ActiveSessionId);
                }

                foreach (InspectionFactorData data in inspection.InspectionFactorDatas)
                {
                    data.Factor = App.myGlobals.factorList.Where(x => x.FactorId == data.FactorId).FirstOrDefault();
                }

                
            }
            catch (Exception e)
            {
                // A failed lookup queues the inspection for retry and skips PDF creation here.
                log.LogError("Error while printing inspection with certificate number, error retrieving data: " + inspection.CertificateNumber + "\r\n" + e.ToString());

                // Returning here skips PDF creation and the batch check, so the inspection's only
                // path to printing is TryToPrintErrorData.
                printData.errorQueue.Enqueue(inspection);
                return;
            }

            try
            {
                log.LogInfo("Create PDF");
                // Create writes the PDF and exposes its path through filename, and that path is
                // what the batch collects.
                pdfCreator.Create(inspection, App.myGlobals.logger);
                log.LogInfo("File Created: " + pdfCreator.filename);
                

                pdfFileBatch.Add(pdfCreator.filename);
            }
            catch (Exception e)
            {
                log.LogError("Error while printing inspection with certificate number: " + inspection.CertificateNumber + "\r\n" + e.ToString());

                
                // The inspection is queued for retry, while the batch check below still runs for
                // the files already collected.
                printData.errorQueue.Enqueue(inspection);
            }

            // The batch grows by at most one file per call and PrintBatch replaces the list, so an
            // exact check for 25 is enough to flush full batches during a long drain.
            if (pdfFileBatch.Count == 25)
            {
                PrintBatch();
            }
        }

        /// <summary>
        /// Builds a path in the Personal folder from the prefix plus a timestamp down to hundredths
        /// of a second, and regenerates the timestamp while File.Exists finds the file it checks.
        /// </summary>
        private string GetTemporaryFileNice(string prefix, string extension)
        {
            string fileName = prefix + System.DateTime.Now.ToString("yyyyMMddHHmmssff");

            while (System.IO.File.Exists(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + fileName + "." + extension))
            {
                fileName = prefix + System.DateTime.Now.ToString("yyyyMMddHHmmssff");
            }

            return System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) + "\\" + fileName + "." + extension;
        }

        /// <summary>
        /// Merges every file in pdfFileBatch into one temporary PDF, prints it as one job and then
        /// deletes it. Whether or not printing succeeds, the batch list is replaced afterwards.
        /// </summary>
        private void PrintBatch()
        {
            PDFCreation.MergeEx mergeEx = new PDFCreation.MergeEx();
            mergeEx.DestinationFile = GetTemporaryFileNice("CertificateBatch", ".pdf");

            foreach (String filename in pdfFileBatch)
            {
                mergeEx.AddFile(filename);
            }


            // DeleteTempFiles runs right after Execute, before the merged file is opened for
            // printing.
            mergeEx.Execute();
            mergeEx.DeleteTempFiles();

            O2S.Components.PDFRender4NET.PDFFile pdf = O2S.Components.PDFRender4NET.PDFFile.Open(mergeEx.DestinationFile);
            pdf.SerialNumber = "YOUR-PDFRENDER4NET-SERIAL-NUMBER";

            PrinterSettings pSetting = new PrinterSettings();
            PDFPrintSettings ps = new O2S.Components.PDFRender4NET.Printing.PDFPrintSettings(pSetting);

            ps.PageScaling = PageScaling.PrintSize;

            // The printer comes from the Printer key of the CertificatePrinting section in the
            // config loaded by Print.
            pSetting.PrinterName = App.myGlobals.configSource.Configs["CertificatePrinting"].Get("Printer");
            log.LogInfo("Print PDF");
            try
            {

                pdf.Print(ps);
                
            }
            catch (Exception e)
            {
                log.LogError("Error while attempting to to print: " + mergeEx.DestinationFile + "\r\n" + e.ToString());
                // This method runs on the printing thread, so the error window is shown through
                // the main window's Dispatcher. BeginInvoke queues the call without waiting for
                // it.
                App.myGlobals.BRIROTORMainWindow.Dispatcher.BeginInvoke(new Action(() => { App.myGlobals.BRIROTORMainWindow.radWindowPrintError(); }));
            }
            
            pdf.Dispose();
            try
            {
                // The merged file is removed even after a failed print, and a failed delete is
                // only logged.
                File.Delete(mergeEx.DestinationFile);
            }
            catch (Exception e)
            {
                log.LogError("Error while attempting to delete filename: " + mergeEx.DestinationFile + "\r\n" + e.ToString());
                e.ToString();
            }
            // The inspections in a failed batch are not queued again, because the list is reset
            // here in every case.
            pdfFileBatch = new List<string>();
        }

        /// <summary>
        /// Retries the oldest errored inspection by creating and printing its PDF alone, without
        /// batching. It does not repeat the lookups Print does, so the inspection is used as it was
        /// queued. The caller must make sure errorQueue is not empty, because Queue.Dequeue throws
        /// on an empty queue.
        /// </summary>
        public void TryToPrintErrorData()
        {
            log.LogStatus("Attempt To Print Data That Errored");
            // isError is cleared at the start of each attempt, so after the call it is true only
            // when this attempt failed.
            printData.isError = false;

            Inspection inspection = printData.errorQueue.Dequeue();
            log.LogInfo("InspectionID:" + inspection.InspectionId);

            // The config is reloaded so that the printer name reflects the current ini file.
            App.myGlobals.configSource = new IniConfigSource(App.myGlobals.configFile);

            //Attempt to print first need to create a file
            PDFCreation.PDFCreator pdfCreator = new PDFCreation.PDFCreator(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, ".\\Templates\\"),
                                                                        Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, ".\\images\\"),
                                                                        Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\certs\\");

            try
            {
                log.LogInfo("Create PDF");
                pdfCreator.Create(inspection, App.myGlobals.logger);
                log.LogInfo("File: " + pdfCreator.filename);

                O2S.Components.PDFRender4NET.PDFFile pdf = O2S.Components.PDFRender4NET.PDFFile.Open(pdfCreator.filename);
                pdf.SerialNumber = "YOUR-PDFRENDER4NET-SERIAL-NUMBER";

                PrinterSettings pSetting = new PrinterSettings();
                PDFPrintSettings ps = new O2S.Components.PDFRender4NET.Printing.PDFPrintSettings(pSetting);

                ps.PageScaling = PageScaling.PrintSize;

                pSetting.PrinterName = App.myGlobals.configSource.Configs["CertificatePrinting"].Get("Printer");
                log.LogInfo("Print PDF");
                // The pdf is disposed whether or not printing throws.
                try
                {
                    // Each errored inspection becomes its own print job, unlike the merged batches
                    // from PrintBatch.
                    pdf.Print(ps);
                }
                finally
                {
                    pdf.Dispose();
                }
            }
            catch (Exception e)
            {
                // Enqueue puts the failed inspection at the back, so other errored items get their
                // turn first. One that keeps failing is retried on every idle pass with no limit.
                printData.errorQueue.Enqueue(inspection);

                printData.isError = true;

                log.LogError("Error while printing inspection with certificate number: " + inspection.CertificateNumber + "\r\n" + e.ToString());
                
                // Any PDF left by this attempt is removed, so the next retry starts from a fresh
                // Create.
                if (File.Exists(pdfCreator.filename))
                {
                    File.Delete(pdfCreator.filename);
                }
            }
        }
    }
}
