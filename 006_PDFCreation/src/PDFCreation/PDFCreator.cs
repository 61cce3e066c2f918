/*
 * Fills PDF certificate and statement templates with inspection and company data, and writes the
 * results into the report folder. Each Create method first gets a unique timestamped path from
 * GetTemporaryFileNice. It then stamps logo, signature or page images onto a copy of a template
 * with iTextSharp, points an FDF document at that copy, sets field values and merges them back
 * into the same file. The last path produced is kept in the public filename field, which Print
 * reads to send the file to a printer and then deletes. Several scratch string fields are shared
 * by every call made on one instance.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Diagnostics;
using POCO_Entities;
using FDFApp;
using BitFactory.Logging;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Image = iTextSharp.text.Image;
using Rectangle = iTextSharp.text.Rectangle;

namespace PDFCreation
{
    /// <summary>
    /// Holds the three folder paths given at construction plus the path of the most recently
    /// created file. Every template, image and output path is built by plain string concatenation
    /// with these folders, so each folder string must end with a directory separator to form a
    /// valid path.
    /// </summary>
    public class PDFCreator
    {
        #region Properties
        /// <summary>
        /// Folder holding the fixed fallback logo image. It is used when a company logo is hidden
        /// or absent, or when the certificate is an export. The file name is appended directly to
        /// this string.
        /// </summary>
        public string imgFolder;
        /// <summary>
        /// Folder holding the blank PDF templates. Each stamp method opens templateFolder plus the
        /// template name, so a folder given without a trailing separator yields a wrong path that
        /// fails only when the template is opened.
        /// </summary>
        public string templateFolder;
        /// <summary>
        /// Output folder for every generated PDF. The constructor creates it if absent, and
        /// GetTemporaryFileNice prefixes it onto each generated name.
        /// </summary>
        public string reportFolder;
        /// <summary>
        /// Full path of the file made by the last Create, statement or detail statement call; each
        /// of those calls overwrites it. Print prints and deletes whatever file this names.
        /// StampImageOnBlankPDF returns its own path and leaves this field untouched.
        /// </summary>
        public string filename;
        /// <summary>
        /// Scratch text for the trimmed short start and finish times written by the weight and
        /// stowage cases. These fields live on the instance, but each case reassigns them before
        /// writing them to a field.
        /// </summary>
        string startTime = "";
        string finishTime = "";
        /// <summary>
        /// Scratch holders for the customer location and its hyphen-split parts. Every case that
        /// prints a location reassigns both before reading them, so no value leaks from a previous
        /// certificate.
        /// </summary>
        string customerLocation = "";
        string[] location;
        #endregion

        /// <summary>
        /// Stores the three folders exactly as given and makes sure the report folder exists, so
        /// that later FileStream creation there cannot fail for a missing directory. The template
        /// and image folders are not checked here; a bad path in either surfaces only when a
        /// template or image is first opened.
        /// </summary>
        public PDFCreator(string pdfTemplateFolder, string imageFolder, string certificateFolder)
        {
            templateFolder = pdfTemplateFolder;
            imgFolder = imageFolder;
            reportFolder = certificateFolder;
            if (!Directory.Exists(reportFolder))
            {
                Directory.CreateDirectory(reportFolder);
            }
        }

        /// <summary>
        /// Builds one inspection certificate. The SelectedCertificate text picks both the template
        /// to stamp and the set of fields filled. The issuing, identification, applicant and
        /// signature fields after the switch are filled for every case. Order matters: StampImages
        /// must run before FDFSetFile because it creates the file the FDF targets, and
        /// PDFMergeFDF2File finally writes the collected values back into that same path.
        /// </summary>
        public void Create(Inspection inspection, Logger logger = null)
        {
            // Get upper level certificate type
            string certType = inspection.CertificateTypeServiceType.SelectedCertificate;
            // The name embeds the certificate number and the certificate type with its spaces
            // removed. Number 123 with type "Sample Lot" gives cert_123_SampleLot_ followed by the
            // 16-digit timestamp and .pdf in the report folder. CertificateType.Type must be
            // non-null, or Replace throws before anything is logged.
            filename = GetTemporaryFileNice("cert_" + inspection.CertificateNumber + "_" + inspection.CertificateTypeServiceType.CertificateType.Type.Replace(" ", string.Empty) + "_", "pdf");

            // The logger is optional. When it is null, no begin message is written and failures in
            // the block below are rethrown without being logged.
            if (logger != null)
            {
                logger.LogStatus("PDFCreator.Create - Begin");
            }

            // Write to template
            FDFApp_Class fdfApp = new FDFApp_Class();
            // The instance created here is replaced at once by the document FDFCreate returns.
            // Only that returned document receives field values and is merged later.
            FDFDoc_Class outputFDF = new FDFDoc_Class();
            outputFDF = fdfApp.FDFCreate();
            // Everything from stamping through the last field value runs inside this block. Any
            // failure, such as a missing template, a missing form field or a null navigation
            // property, is therefore logged before being rethrown. The merge and close further
            // down run only after the block completes normally.
            try
            {
                // Case labels are matched exactly, including letter case and spacing. A value with
                // no matching case stamps no template and never calls FDFSetFile, yet the common
                // fields after the switch are still set on the FDF document.
                switch (certType)
                {
                    // Regular official and sample-only official certificates share one layout on
                    // the results template. It holds titles, the location over two lines,
                    // quantity, movement, sampling date and method, the two result columns,
                    // remarks and the long legal text.
                    case "Official":
                    case "Official Sample Only":
                        // Stamp in images
                        StampImages(filename, "cert-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-905", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        // A purpose code of CORRECTED, in any letter case, prints as CORRECTED
                        // ORIGINAL. Any other code prints upper-cased, so "original" becomes
                        // ORIGINAL. PurposeCode must be non-null because ToUpper is called on it
                        // directly.
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        // The certificate number is prefixed with US- on each official form. The
                        // unofficial forms print it without the prefix.
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "U.S. GRAIN STANDARDS ACT", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "OFFICIAL SAMPLE-LOT INSPECTION", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "OFFICIAL WHITE CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        // The location is split at every hyphen, and the first two parts, trimmed,
                        // go to Location and Location2. For "River Dock - North Bay - Gate 2" the
                        // form shows "River Dock" and "North Bay", and the third part is not
                        // printed. A location without a hyphen fills only the first line.
                        // CustomerConfigLocation must be present.
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "QUANTITY:", false, true);
                        outputFDF.FDFSetValue("NotWeightLbl", "(this is NOT a weight certificate)", false, true);
                        // SetQuantity writes the Quantity field itself. It chooses between
                        // submitted lot, net weight, lot count and bushels, then adds a plural s
                        // when the chosen number is above 1.
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("TypeOfMovementLbl", "TYPE OF MOVEMENT:", false, true);
                        outputFDF.FDFSetValue("TypeOfMovement", inspection.Movement, false, true);
                        outputFDF.FDFSetValue("DateSampledLbl", "DATE SAMPLED", false, true);
                        // The cast requires DateOfSample to hold a value. The pattern spells the
                        // month out in the current culture, with the day unpadded and a four-digit
                        // year.
                        outputFDF.FDFSetValue("DateSampled", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.DateOfSample), false, true);
                        outputFDF.FDFSetValue("MethodOfSamplingLbl", "METHOD OF SAMPLING:", false, true);
                        // The sampling method is optional; without a carrier sample method the
                        // field stays empty. Otherwise ProbeMethod, which must be non-null, is
                        // compared in lower case. "local probe" prints as Probe, "dt" prints as
                        // Mechanical Diverter, and any other value prints unchanged with its
                        // original casing.
                        if (inspection.CompanyCarrierSampleMethod != null)
                        {
                            if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "local probe")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Probe", false, true);
                            }
                            else if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "dt")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Mechanical Diverter", false, true);
                            }
                            else
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", inspection.CompanyCarrierSampleMethod.ProbeMethod, false, true);
                            }
                        }
                        outputFDF.FDFSetValue("GradeAndKindLbl", "GRADE AND KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        // AddResults and AddRemarks write separate fields. AddRemarks skips the
                        // five special-grade factor ids that AddResults prints among the results,
                        // so a remark for those factors appears only once on the form.
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        // The legal block is one string with embedded newlines that set where the
                        // printed lines break. Its wording differs between cases, so each case
                        // passes its own complete text rather than sharing one constant.
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the United States Grain Standards Act, as amended (7 U.S.C. 71 et seq.), and the regulations thereunder (7 CFR 800.0 et seq.). It is issued to show the kind, class, grade, quality, condition, or\n" +
                            "quantity of grain; or the condition of a carrier or container for the storage or transportation of grain; or other facts relating to grain as determined by official personnel. The statements on the certificate are considered true at the time and place the\n" +
                            "inspection or weighing service was performed. The certificate shall not be considered representative of the lot if the grain is transshipped or is otherwise transferred from the identified carrier or container or if grain or other material is added to or\n" +
                            "removed from the total lot. If this certificate is not canceled by a superseding certificate, it is receivable by all officers and all courts of the United States as prima facie evidence of the truth of the facts stated therein. This certificate does not\n" +
                            "excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act or other Federal law.\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the U.S. Warehouse\n" +
                            "Act, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 13.32 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements."
                            , false, true);
                        break;
                    // Submitted-sample forms have no location, quantity, movement, sampling date
                    // or sampling method fields. Instead they carry a watermark and a
                    // signature-block statement that the results apply only to the sample.
                    case "Submitted":
                        // Stamp in images
                        StampImages(filename, "cert-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-914", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "U.S. GRAIN STANDARDS ACT", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "SUBMITTED SAMPLE INSPECTION", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "OFFICIAL PINK CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("GradeAndKindLbl", "GRADE AND KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        outputFDF.FDFSetValue("Watermark", "NOT OFFICIALLY SAMPLED", false, true);
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        // SignatureLegalLong is a separate form field from Legal, so this
                        // statement prints in the signature area rather than in the footer block.
                        outputFDF.FDFSetValue("SignatureLegalLong", "The sample identification and inspection results shown on this certificate are assigned only to the quantity in the sample and not to any identified carrier, container, or lot from which the sample may have been taken. This certificate does not" + "\n" +
                            "meet the requirements of section 5 of the U.S. Grain Standards Act.", false, true);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the United States Grain Standards Act, as amended (7 U.S.C. 71 et seq.), and the regulations thereunder (7 CFR 800.0 et seq.). It is issued to show the kind, class, grade, quality, condition, or\n" +
                            "quantity of grain; or the condition of a carrier or container for the storage or transportation of grain; or other facts relating to grain as determined by official personnel. The statements on the certificate are considered true at the time and place the\n" +
                            "inspection or weighing service was performed. The certificate shall not be considered representative of the lot if the grain is transshipped or is otherwise transferred from the identified carrier or container or if grain or other material is added to or\n" +
                            "removed from the total lot. If this certificate is not canceled by a superseding certificate, it is receivable by all officers and all courts of the United States as prima facie evidence of the truth of the facts stated therein. This certificate does not\n" +
                            "excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act or other Federal law.\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the U.S. Warehouse\n" +
                            "Act, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 19.04 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements.", false, true);
                        break;
                    // This commodity form has the same shape as the submitted grain form but uses
                    // the marketing act titles. The embedded newline splits the grade label over
                    // two lines.
                    case "Submitted Commodity (AMA)":
                        // Stamp in images
                        StampImages(filename, "cert-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-994", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "AGRICULTURAL MARKETING ACT OF 1946", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "COMMODITY SUBMITTED SAMPLE INSPECTION", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "OFFICIAL PINK CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("GradeAndKindLbl", "GRADE AND\nCOMMODITY:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        outputFDF.FDFSetValue("Watermark", "NOT OFFICIALLY SAMPLED", false, true);
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("SignatureLegalLong", "The sample identification and inspection results shown on this certificate are assigned only to the quantity in the sample and not to any identified carrier, container, or lot from which the sample may have been taken.", false, true);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the Agricultural Marketing Act of 1946, as amended (7 U.S.C. 1621 et seq.), and the regulations thereunder (7 CFR 868.1 et seq.), and is receivable in all courts of the United States as prima facie\n" +
                            "evidence of the truth of the statements therein contained. This certificate does not excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act, or other Federal Laws.\n" +
                            "WARNING: Sec. 203(h) of the Agricultural Marketing Act of 1946 provides that anyone who shall knowingly falsely make, issue, alter, forge, or counterfeit any official certificate, or aid, assist, or be party to such actions, is\n" +
                            "subject to a fine of not more than $1000 or imprisonment for not more than 1 year, or both. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 83.206 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements."
                            , false, true);
                        break;
                    // Both official commodity labels share the full sample-lot layout of the
                    // official grain form. They differ in the act and form titles, the two-line
                    // grade label and the legal text.
                    case "Official Commodity (AMA)":
                    case "Official Commodity (AMA) Sample Only":
                        // Stamp in images
                        StampImages(filename, "cert-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-993", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "AGRICULTURAL MARKETING ACT OF 1946", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "COMMODITY INSPECTION CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "OFFICIAL WHITE CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "QUANTITY:", false, true);
                        outputFDF.FDFSetValue("NotWeightLbl", "(this is NOT a weight certificate)", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("TypeOfMovementLbl", "TYPE OF MOVEMENT:", false, true);
                        outputFDF.FDFSetValue("TypeOfMovement", inspection.Movement, false, true);
                        outputFDF.FDFSetValue("DateSampledLbl", "DATE SAMPLED", false, true);
                        outputFDF.FDFSetValue("DateSampled", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.DateOfSample), false, true);
                        outputFDF.FDFSetValue("MethodOfSamplingLbl", "METHOD OF SAMPLING:", false, true);
                        if (inspection.CompanyCarrierSampleMethod != null)
                        {
                            if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "local probe")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Probe", false, true);
                            }
                            else if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "dt")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Mechanical Diverter", false, true);
                            }
                            else
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", inspection.CompanyCarrierSampleMethod.ProbeMethod, false, true);
                            }
                        }
                        outputFDF.FDFSetValue("GradeAndKindLbl", "GRADE AND\nCOMMODITY:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the Agricultural Marketing Act of 1946, as amended (7 U.S.C. 1621 et seq.), and the regulations thereunder (7 CFR 868.1 et seq.), and is receivable in all courts of the United States as prima facie\n" +
                            "evidence of the truth of the statements therein contained. This certificate does not excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act, or other Federal Laws.\n" +
                            "WARNING: Sec. 203(h) of the Agricultural Marketing Act of 1946 provides that anyone who shall knowingly falsely make, issue, alter, forge, or counterfeit any official certificate, or aid, assist, or be party to such actions, is\n" +
                            "subject to a fine of not more than $1000 or imprisonment for not more than 1 year, or both. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 17 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements."
                            , false, true);
                        break;
                    // The export form omits the certificate colour title, type of movement and
                    // sampling fields. It is also the one type for which StampImages draws the
                    // fixed logo file even when the company has a logo of its own and chooses to
                    // show it.
                    case "Export":
                        // Stamp in images
                        StampImages(filename, "cert-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-909", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "U.S. GRAIN STANDARDS ACT", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "OFFICIAL EXPORT INSPECTION CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "QUANTITY:", false, true);
                        outputFDF.FDFSetValue("NotWeightLbl", "(this is NOT a weight certificate)", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("GradeAndKindLbl", "GRADE AND KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the United States Grain Standards Act, as amended (7 U.S.C. 71 et seq.), and the regulations thereunder (7 CFR 800.0 et seq.). It is issued to show the kind, class, grade, quality, condition, or\n" +
                            "quantity of grain; or the condition of a carrier or container for the storage or transportation of grain; or other facts relating to grain as determined by official personnel. The statements on the certificate are considered true at the time and place the\n" +
                            "inspection or weighing service was performed. The certificate shall not be considered representative of the lot if the grain is transshipped or is otherwise transferred from the identified carrier or container or if grain or other material is added to or\n" +
                            "removed from the total lot. If this certificate is not canceled by a superseding certificate, it is receivable by all officers and all courts of the United States as prima facie evidence of the truth of the facts stated therein. This certificate does not\n" +
                            "excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act or other Federal law.\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the U.S. Warehouse\n" +
                            "Act, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 39.097 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements."
                            , false, true);
                        break;
                    // The official commercial form has no OMB number line and adds a COMMERCIAL
                    // watermark. Its legal text ends without the paperwork-burden paragraph that
                    // most other official forms carry.
                    case "Official Commercial (OCIS)":
                        // Stamp in images
                        StampImages(filename, "cert-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-905-2", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "U.S. GRAIN STANDARDS ACT", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "OFFICIAL COMMERCIAL SAMPLE-LOT INSPECTION", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "OFFICIAL GREEN CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "QUANTITY:", false, true);
                        outputFDF.FDFSetValue("NotWeightLbl", "(this is NOT a weight certificate)", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("TypeOfMovementLbl", "TYPE OF MOVEMENT:", false, true);
                        outputFDF.FDFSetValue("TypeOfMovement", inspection.Movement, false, true);
                        outputFDF.FDFSetValue("DateSampledLbl", "DATE SAMPLED", false, true);
                        outputFDF.FDFSetValue("DateSampled", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.DateOfSample), false, true);
                        outputFDF.FDFSetValue("MethodOfSamplingLbl", "METHOD OF SAMPLING:", false, true);
                        if (inspection.CompanyCarrierSampleMethod != null)
                        {
                            if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "local probe")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Probe", false, true);
                            }
                            else if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "dt")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Mechanical Diverter", false, true);
                            }
                            else
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", inspection.CompanyCarrierSampleMethod.ProbeMethod, false, true);
                            }
                        }
                        outputFDF.FDFSetValue("GradeAndKindLbl", "GRADE AND KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        outputFDF.FDFSetValue("Watermark", "COMMERCIAL", false, true);
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the United States Grain Standards Act, as amended (7 U.S.C. 71 et seq.), and the regulations thereunder (7 CFR 800.0 et seq.). It is issued to show the kind, class, grade, quality, condition, or\n" +
                            "quantity of grain; or the condition of a carrier or container for the storage or transportation of grain; or other facts relating to grain as determined by official personnel. The statements on the certificate are considered true at the time and place the\n" +
                            "inspection or weighing service was performed. The certificate shall not be considered representative of the lot if the grain is transshipped or is otherwise transferred from the identified carrier or container or if grain or other material is added to or\n" +
                            "removed from the total lot. If this certificate is not canceled by a superseding certificate, it is receivable by all officers and all courts of the United States as prima facie evidence of the truth of the facts stated therein. This certificate does not\n" +
                            "excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act or other Federal law.\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the U.S. Warehouse\n" +
                            "Act, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.", false, true);
                        break;
                    // This form continues its inspection title in InspectionTypeTitle2 and its
                    // watermark in Watermark2. It uses KIND rather than GRADE AND KIND as the
                    // grade label and prints no location or quantity.
                    case "Submitted Commercial (OCIS)":
                        // Stamp in images
                        StampImages(filename, "cert-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-914-1", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "U.S. GRAIN STANDARDS ACT", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "OFFICIAL COMMERCIAL SUBMITTED SAMPLE", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle2", "INSPECTION", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "OFFICIAL BLUE CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("GradeAndKindLbl", "KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        outputFDF.FDFSetValue("Watermark", "COMMERCIAL - NOT OFFICIALLY", false, true);
                        outputFDF.FDFSetValue("Watermark2", "SAMPLED", false, true);
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("SignatureLegalLong", "The sample identification and inspection results shown on this certificate are assigned only to the quantity in the sample and not to any identified carrier, container, or lot from which the sample may have been taken.", false, true);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the United States Grain Standards Act, as amended (7 U.S.C. 71 et seq.), and the regulations thereunder (7 CFR 800.0 et seq.). It is issued to show the kind, class, grade, quality, condition, or\n" +
                            "quantity of grain; or the condition of a carrier or container for the storage or transportation of grain; or other facts relating to grain as determined by official personnel. The statements on the certificate are considered true at the time and place the\n" +
                            "inspection or weighing service was performed. The certificate shall not be considered representative of the lot if the grain is transshipped or is otherwise transferred from the identified carrier or container or if grain or other material is added to or\n" +
                            "removed from the total lot. If this certificate is not canceled by a superseding certificate, it is receivable by all officers and all courts of the United States as prima facie evidence of the truth of the facts stated therein. This certificate does not\n" +
                            "excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act or other Federal law.\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the U.S. Warehouse\n" +
                            "Act, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.", false, true);
                        break;
                    // The warehouse form uses the full sample-lot layout with a QUALIFIED
                    // watermark. It adds a signature-block statement about who obtained and
                    // submitted the sample.
                    case "Warehouse":
                        // Stamp in images
                        StampImages(filename, "cert-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-913", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "U.S. GRAIN STANDARDS ACT", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "WAREHOUSEMAN'S SAMPLE-LOT INSPECTION", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "OFFICIAL YELLOW CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "QUANTITY:", false, true);
                        outputFDF.FDFSetValue("NotWeightLbl", "(this is NOT a weight certificate)", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("TypeOfMovementLbl", "TYPE OF MOVEMENT:", false, true);
                        outputFDF.FDFSetValue("TypeOfMovement", inspection.Movement, false, true);
                        outputFDF.FDFSetValue("DateSampledLbl", "DATE SAMPLED", false, true);
                        outputFDF.FDFSetValue("DateSampled", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.DateOfSample), false, true);
                        outputFDF.FDFSetValue("MethodOfSamplingLbl", "METHOD OF SAMPLING:", false, true);
                        if (inspection.CompanyCarrierSampleMethod != null)
                        {
                            if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "local probe")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Probe", false, true);
                            }
                            else if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "dt")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Mechanical Diverter", false, true);
                            }
                            else
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", inspection.CompanyCarrierSampleMethod.ProbeMethod, false, true);
                            }
                        }
                        outputFDF.FDFSetValue("GradeAndKindLbl", "GRADE AND KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        outputFDF.FDFSetValue("Watermark", "QUALIFIED", false, true);
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("SignatureLegalLong", "The results of this inspection were based on the sample obtained and submitted by an elevator employee licensed under a contract with the Service. The certificate does not meet the requirements of section 5 of the U.S. Grain Standards Act.", false, true);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the United States Grain Standards Act, as amended (7 U.S.C. 71 et seq.), and the regulations thereunder (7 CFR 800.0 et seq.). It is issued to show the kind, class, grade, quality, condition, or\n" +
                            "quantity of grain; or the condition of a carrier or container for the storage or transportation of grain; or other facts relating to grain as determined by official personnel. The statements on the certificate are considered true at the time and place the\n" +
                            "inspection or weighing service was performed. The certificate shall not be considered representative of the lot if the grain is transshipped or is otherwise transferred from the identified carrier or container or if grain or other material is added to or\n" +
                            "removed from the total lot. If this certificate is not canceled by a superseding certificate, it is receivable by all officers and all courts of the United States as prima facie evidence of the truth of the facts stated therein. This certificate does not\n" +
                            "excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act or other Federal law.\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the U.S. Warehouse\n" +
                            "Act, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 1.563 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements."
                            , false, true);
                        break;
                    // The unofficial form uses its own results template. In place of the
                    // government titles it prints the inspection company's name, address, phone
                    // and fax, shows the certificate number bare, and sets no legal text.
                    // FullAddress and InspectionCompany must both be present because their members
                    // are read directly.
                    case "Unofficial":
                        // Stamp in images
                        StampImages(filename, "cert-unofficial-results.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("CompanyInfo", inspection.InspectionCompanyConfig.Name + "\n" + inspection.InspectionCompanyConfig.FullAddress.Address + ", " + inspection.InspectionCompanyConfig.FullAddress.City + ", " + inspection.InspectionCompanyConfig.FullAddress.State + " " + inspection.InspectionCompanyConfig.FullAddress.Zip + "\nPHONE: " + inspection.InspectionCompanyConfig.InspectionCompany.Phone + " FAX: " + inspection.InspectionCompanyConfig.InspectionCompany.Fax, false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "QUANTITY:", false, true);
                        outputFDF.FDFSetValue("NotWeightLbl", "(this is NOT a weight certificate)", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("DateSampledLbl", "DATE SAMPLED", false, true);
                        outputFDF.FDFSetValue("DateSampled", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.DateOfSample), false, true);
                        outputFDF.FDFSetValue("MethodOfSamplingLbl", "METHOD OF SAMPLING:", false, true);
                        if (inspection.CompanyCarrierSampleMethod != null)
                        {
                            if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "local probe")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Probe", false, true);
                            }
                            else if (inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "dt")
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", "Mechanical Diverter", false, true);
                            }
                            else
                            {
                                outputFDF.FDFSetValue("MethodOfSampling", inspection.CompanyCarrierSampleMethod.ProbeMethod, false, true);
                            }
                        }
                        outputFDF.FDFSetValue("GradeAndKindLbl", "KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        AddResults(outputFDF, inspection);
                        AddRemarks(outputFDF, inspection);
                        break;
                    // Weight certificates use the no-results template, so AddResults is not
                    // called. The quantity is labelled NET WEIGHT, and both StartDateTime and
                    // EndDateTime must hold values because they are cast directly.
                    case "Class X Weights (Official)":
                        // Stamp in images
                        StampImages(filename, "cert-noresults.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-960", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "U.S. GRAIN STANDARDS ACT", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "OFFICIAL GRAIN WEIGHT CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "US CLASS X WEIGHTS", false, true);
                        outputFDF.FDFSetValue("TypeOfMovementLbl", "TYPE OF MOVEMENT:", false, true);
                        outputFDF.FDFSetValue("TypeOfMovement", inspection.Movement, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "NET WEIGHT:", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("StartDateLbl", "START DATE:", false, true);
                        outputFDF.FDFSetValue("StartDate", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.StartDateTime), false, true);
                        outputFDF.FDFSetValue("StartTimeLbl", "START TIME:", false, true);
                        // The last two characters of the current culture's short time are cut off.
                        // Where 2:30 PM is the rendered form, the stored text becomes "2:30 " with
                        // a trailing space. The result therefore depends on the machine's short
                        // time pattern.
                        startTime = ((DateTime)inspection.StartDateTime).ToShortTimeString();
                        startTime = startTime.Substring(0, startTime.Length - 2);
                        outputFDF.FDFSetValue("StartTime", startTime, false, true);
                        outputFDF.FDFSetValue("FinishTimeLbl", "FINISH TIME:", false, true);
                        finishTime = ((DateTime)inspection.EndDateTime).ToShortTimeString();
                        finishTime = finishTime.Substring(0, finishTime.Length - 2);
                        outputFDF.FDFSetValue("FinishTime", finishTime, false, true);
                        outputFDF.FDFSetValue("GradeAndKindLbl", "KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("IssuerLbl", "ISSUING OFFICE:", false, true);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the United States Grain Standards Act, as amended (7 U.S.C. 71 et seq.), and the regulations thereunder (7 CFR 800.0 et seq.). It is issued to show the kind, class, grade, quality, condition, or\n" +
                            "quantity of grain; or the condition of a carrier or container for the storage or transportation of grain; or other facts relating to grain as determined by official personnel. The statements on the certificate are considered true at the time and place the\n" +
                            "inspection or weighing service was performed. The certificate shall not be considered representative of the lot if the grain is transshipped or is otherwise transferred from the identified carrier or container or if grain or other material is added to or\n" +
                            "removed from the total lot. If this certificate is not canceled by a superseding certificate, it is receivable by all officers and all courts of the United States as prima facie evidence of the truth of the facts stated therein. This certificate does not\n" +
                            "excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act or other Federal law.\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the U.S. Warehouse\n" +
                            "Act, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 3.74 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements.", false, true);
                        break;
                    // Class Y weights add a watermark and label the issuer as the supervising
                    // office. SignatureText is set to the weigh master here and is set again after
                    // the switch when an inspector is present, so both writes target the same
                    // field.
                    case "Class Y Weights (Official)":
                        // Stamp in images
                        StampImages(filename, "cert-noresults.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-964", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "U.S. GRAIN STANDARDS ACT", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "SUPERVISION OF GRAIN WEIGHT CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("CertificateTypeTitle", "US CLASS Y WEIGHTS", false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "NET WEIGHT:", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("TypeOfMovementLbl", "TYPE OF MOVEMENT:", false, true);
                        outputFDF.FDFSetValue("TypeOfMovement", inspection.Movement, false, true);
                        outputFDF.FDFSetValue("StartDateLbl", "START DATE:", false, true);
                        outputFDF.FDFSetValue("StartDate", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.StartDateTime), false, true);
                        outputFDF.FDFSetValue("StartTimeLbl", "START TIME:", false, true);
                        startTime = ((DateTime)inspection.StartDateTime).ToShortTimeString();
                        startTime = startTime.Substring(0, startTime.Length - 2);
                        outputFDF.FDFSetValue("StartTime", startTime, false, true);
                        outputFDF.FDFSetValue("FinishTimeLbl", "FINISH TIME:", false, true);
                        finishTime = ((DateTime)inspection.EndDateTime).ToShortTimeString();
                        finishTime = finishTime.Substring(0, finishTime.Length - 2);
                        outputFDF.FDFSetValue("FinishTime", finishTime, false, true);
                        outputFDF.FDFSetValue("Watermark", "CLASS Y WEIGHING", false, true);
                        outputFDF.FDFSetValue("GradeAndKindLbl", "KIND:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("IssuerLbl", "SUPERVISING\nOFFICE:", false, true);
                        outputFDF.FDFSetValue("Legal", "THE CLASS Y GRAIN WEIGHTS INDICATED ON THIS CERTIFICATE WAS DETERMINED BY PERSONS EMPLOYED BY OR AT THE IDENTIFIED FACILITY WHO ARE OCCASIONALLY SUPERVISED BY THE SUPERVISING AGENCY." + "\n" +
                            "THE SUPERVISING AGENCY DID NOT DETERMINE THE WEIGHT OF GRAIN IDENTIFIED ON THIS CERTIFICATE." + "\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the U.S. Warehouse\n" +
                            "Act, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 42.084 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements.", false, true);
                        outputFDF.FDFSetValue("SignatureText", inspection.WeighMaster, false, true);
                        break;
                    // Official and unofficial stowage exams share one form on the no-results
                    // template, with no quantity, grade or results fields. Unlike the weight
                    // cases, the finish time is printed only when EndDateTime holds a value.
                    case"Stowage Exam (Official)":
                    case "Unofficial Stowage Exam":
                        // Stamp in images
                        StampImages(filename, "cert-noresults.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-915", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "Approved OMB No. 0580-0013", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "LEVEL OF INSPECTION:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", inspection.InspectionType.Type, false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "OFFICIAL STOWAGE EXAMINATION CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("FinishTimeLbl", "FINISH TIME:", false, true);
                        if (inspection.EndDateTime != null)
                        {
                            finishTime = ((DateTime)inspection.EndDateTime).ToShortTimeString();
                            finishTime = finishTime.Substring(0, finishTime.Length - 2);
                            outputFDF.FDFSetValue("FinishTime", finishTime, false, true);
                        }
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("IssuerLbl", "ISSUING OFFICE:", false, true);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the United States Grain Standards Act, as amended (7 U.S.C. 71 et seq.), and the regulations thereunder (7 CFR 800.0 et seq.) or the Agricultural Marketing Act of 1946, as amended (7 U.S.C.\n" +
                            "1621 et seq.), and regulations thereunder (7 CFR 868.1 et seq.), as appropriate. It is issued to show the condition of a carrier or container for the storage or transportation of grain or commodity. The statements on the certificate are considered\n" +
                            "true at the time and place the inspection service was performed. If this certificate is not canceled by a superseding certificate, it is receivable by all officers and all courts of the United States as prima facie evidence of the truth of the facts stated\n" +
                            "therein. This certificate does not excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act, or other Federal Law.\n" +
                            "WARNING: Any person who shall knowingly falsely make, issue, alter, forge, or counterfeit this certificate, or participate in any such actions, or otherwise violate provisions in the U.S. Grain Standards Act, the Agricultural\n" +
                            "Marketing Act of 1946, or related Federal laws is subject to criminal, civil, and administrative penalties. The conduct of all services and the licensing of personnel under the regulations governing such services shall be\n" + 
                            "accomplished without discrimination as to race, color, religion, sex, national origin, age, or handicap.\n" +
                            "According to the Paperwork Reduction Act of 1995, no persons are required to respond to a collection of information unless it displays a valid OMB control number. The valid OMB control number for this information is 0580-0013. The time\n" +
                            "required to disclose this recordkeeping requirement is to average 55.189 hours per recordkeeper annually, including the time to retain such records, and to notify, disclose, and report to third parties such recordkeeping requirements."
                            , false, true);
                        break;
                    // This unofficial weights form clears the title, date title, logo and OMB text
                    // fields and prints the company block instead. The class line reads Class
                    // followed by WeightClass, so a WeightClass of 2 prints as "Class 2".
                    case "Classified Weights 1 and 2 (Unofficial)":
                        // Stamp in images
                        StampImages(filename, "cert-unofficial-noresults.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "", false, true);
                        // Clearing the Logo text field does not remove the image that StampImages
                        // drew over that field's rectangle on the page overlay. Only the field's
                        // own value is emptied.
                        outputFDF.FDFSetValue("Logo", "", false, true);
                        outputFDF.FDFSetValue("OMBNumber", "", false, true);
                        outputFDF.FDFSetValue("CompanyInfo", inspection.InspectionCompanyConfig.Name + "\n" + inspection.InspectionCompanyConfig.FullAddress.Address + ", " + inspection.InspectionCompanyConfig.FullAddress.City + ", " + inspection.InspectionCompanyConfig.FullAddress.State + " " + inspection.InspectionCompanyConfig.FullAddress.Zip + "\nPHONE: " + inspection.InspectionCompanyConfig.InspectionCompany.Phone + " FAX: " + inspection.InspectionCompanyConfig.InspectionCompany.Fax, false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("LevelOfInspectionLbl", "INSPECTION CLASS:", false, true);
                        outputFDF.FDFSetValue("LevelOfInspection", "Class " + inspection.WeightClass, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "QUANTITY:", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("TypeOfMovementLbl", "TYPE OF MOVEMENT:", false, true);
                        outputFDF.FDFSetValue("TypeOfMovement", inspection.Movement, false, true);
                        outputFDF.FDFSetValue("GradeAndKindLbl", "COMMODITY:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("SignatureText", inspection.WeighMaster, false, true);
                        break;
                    // The commodity weight form uses the no-results template and has no OMB line.
                    // Like the grain weight cases, it casts StartDateTime and EndDateTime
                    // directly, so both must hold values.
                    case "Commodity Weights (AMA Official)":
                        // Stamp in images
                        StampImages(filename, "cert-noresults.pdf", inspection);

                        outputFDF.FDFSetFile(filename);
                        outputFDF.FDFSetValue("FormTitle", "FORM CALLENIX-7", false, true);
                        outputFDF.FDFSetValue("FormDateTitle", "JAN 07", false, true);
                        if (inspection.PurposeCode.ToUpper() == "CORRECTED")
                        {
                            outputFDF.FDFSetValue("Originality", "CORRECTED ORIGINAL", false, true);
                        }
                        else
                        {
                            outputFDF.FDFSetValue("Originality", inspection.PurposeCode.ToUpper(), false, true);
                        }
                        outputFDF.FDFSetValue("USFO", "US-" + inspection.CertificateNumber, false, true);
                        outputFDF.FDFSetValue("ActTitle", "AGRICULTURAL MARKETING ACT OF 1946", false, true);
                        outputFDF.FDFSetValue("InspectionTypeTitle", "COMMODITY WEIGHT CERTIFICATE", false, true);
                        outputFDF.FDFSetValue("TypeOfMovementLbl", "TYPE OF MOVEMENT:", false, true);
                        outputFDF.FDFSetValue("TypeOfMovement", inspection.Movement, false, true);
                        outputFDF.FDFSetValue("LocationLbl", "LOCATION:", false, true);
                        customerLocation = inspection.CustomerConfigLocation.Location;
                        location = customerLocation.Split('-');
                        outputFDF.FDFSetValue("Location", location[0].Trim(), false, true);
                        if (location.Count() > 1)
                        {
                            outputFDF.FDFSetValue("Location2", location[1].Trim(), false, true);
                        }
                        outputFDF.FDFSetValue("QuantityLbl", "NET WEIGHT:", false, true);
                        SetQuantity(outputFDF, inspection);
                        outputFDF.FDFSetValue("StartDateLbl", "START DATE:", false, true);
                        outputFDF.FDFSetValue("StartDate", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.StartDateTime), false, true);
                        outputFDF.FDFSetValue("StartTimeLbl", "START TIME:", false, true);
                        startTime = ((DateTime)inspection.StartDateTime).ToShortTimeString();
                        startTime = startTime.Substring(0, startTime.Length - 2);
                        outputFDF.FDFSetValue("StartTime", startTime, false, true);
                        outputFDF.FDFSetValue("FinishTimeLbl", "FINISH TIME:", false, true);
                        finishTime = ((DateTime)inspection.EndDateTime).ToShortTimeString();
                        finishTime = finishTime.Substring(0, finishTime.Length - 2);
                        outputFDF.FDFSetValue("FinishTime", finishTime, false, true);
                        outputFDF.FDFSetValue("GradeAndKindLbl", "COMMODITY:", false, true);
                        outputFDF.FDFSetValue("GradeAndKind", inspection.GradeText, false, true);
                        AddRemarks(outputFDF, inspection);
                        outputFDF.FDFSetValue("IssuerLbl", "ISSUING OFFICE:", false, true);
                        outputFDF.FDFSetValue("Legal", "This certificate is issued under the authority of the Agricultural Marketing Act of 1946, as amended (7 U.S.C. 1621 et seq.), and the regulations thereunder (7 CFR 868.1 et seq.), and is receivable in all courts of the United States as prima facie\n" +
                            "evidence of the truth of the statements therein contained. This certificate does not excuse failure to comply with the provisions of the Federal Food, Drug, and Cosmetic Act, or other Federal Laws." + "\n" +
                            "WARNING: Sec. 203(h) of the Agricultural Marketing Act of 1946 provides that anyone who shall knowingly falsely make, issue, alter, forge, or counterfeit any official certificate, or aid, assist, or be party to such actions, is\n" +
                            "subject to a fine of not more than $1000 or imprisonment for not more than 1 year, or both. The conduct of all services and the licensing of personnel under the regulations governing such services shall be accomplished without\n" +
                            "discrimination as to race, color, religion, sex, national origin, age, or handicap."
                            , false, true);
                        break;
                }

                // These fields are written for every certificate type. IssuedAt prefers the
                // PrintedAt text and falls back to the inspection company's city and state joined
                // by a comma, for example "Springfield, IL" when PrintedAt is blank or whitespace.
                outputFDF.FDFSetValue("IssuedAtLbl", "ISSUED AT:", false, true);
                if (!string.IsNullOrWhiteSpace(inspection.PrintedAt))
                {
                    outputFDF.FDFSetValue("IssuedAt", inspection.PrintedAt, false, true);
                }
                else
                {
                    outputFDF.FDFSetValue("IssuedAt", inspection.InspectionCompanyConfig.FullAddress.City + ", " + inspection.InspectionCompanyConfig.FullAddress.State, false, true);
                }
                outputFDF.FDFSetValue("IdentificationLbl", "IDENTIFICATION:", false, true);
                outputFDF.FDFSetValue("Identification", inspection.Identification, false, true);
                outputFDF.FDFSetValue("DateOfServiceLbl", "DATE OF SERVICE:", false, true);
                // The cast requires DateOfService to hold a value, and CustomerConfig must be
                // present for the applicant name. Consignee and inspector are optional; each field
                // is left unset when its object is missing.
                outputFDF.FDFSetValue("DateOfService", string.Format("{0:MMMM d, yyyy}", (DateTime)inspection.DateOfService), false, true);
                outputFDF.FDFSetValue("ApplicantName", inspection.CustomerConfig.Name, false, true);
                if (inspection.Consignee != null)
                {
                    outputFDF.FDFSetValue("Consignee", inspection.Consignee.Name, false, true);
                }
                // The issuing office name is trimmed, so Name must be non-null; a null name throws
                // inside the try block and is logged.
                outputFDF.FDFSetValue("IssuingOffice", inspection.InspectionCompanyConfig.Name.Trim(), false, true);
                if (inspection.Inspector != null)
                {
                    outputFDF.FDFSetValue("SignatureText", inspection.Inspector.Name, false, true);
                }
                outputFDF.FDFSetValue("SignatureLegalShort", "I CERTIFY THAT THE SERVICES SPECIFIED ABOVE WERE PERFORMED WITH THE RESULTS STATED", false, true);
            }
            catch (Exception ex)
            {
                if (logger != null)
                {
                    logger.LogCritical("Exception in PDFCreator! " + ex.Message + ex.StackTrace + (ex.InnerException != null ? ex.InnerException.Message + ex.InnerException.StackTrace : ""));
                }
                throw;
            }

            // Merges the collected values into the stamped file, using the same path as both
            // source and destination. This works only because StampImages has already closed its
            // output stream. FDFClose then releases the FDF document.
            outputFDF.PDFMergeFDF2File(filename, filename);

            outputFDF.FDFClose();
        }

        /// <summary>
        /// Lays out factor results in two columns. Factors are visited in DisplayOrder, and a
        /// counter starting at 1 sends each placed entry left when odd and right when even. Factors
        /// with certificate text normally print it, but for ids 10, 159, 216, 614 and 348 the
        /// matching special-grade remark is printed instead. If A, B and C all have plain text, A
        /// and C go left and B goes right.
        /// </summary>
        private void AddResults(FDFDoc_Class outputFDF, Inspection inspection)
        {
            string resultsLeft = "";
            string resultsRight = "";
            long i = 1;

            foreach (var factor in inspection.InspectionFactorDatas.OrderBy(x => x.DisplayOrder))
            {
                // A factor with non-blank certificate text always takes a slot in the alternation,
                // whether or not any text ends up appended for it.
                if (!string.IsNullOrWhiteSpace(factor.CertificateText))
                {
                    if (i % 2 == 1)
                    {
                        // For the five special factor ids, the first special-grade record with the
                        // same FactorId supplies the text. If there is no record or the remark is
                        // blank, nothing is appended, and the column that would have held the
                        // entry simply gets nothing this round.
                        if (factor.FactorId == 10)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 10).FirstOrDefault();
                            if (specialGrade != null && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsLeft += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else if (factor.FactorId == 159)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 159).FirstOrDefault();
                            if (specialGrade != null && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsLeft += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else if (factor.FactorId == 216)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 216).FirstOrDefault();
                            if (specialGrade != null && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsLeft += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else if (factor.FactorId == 614)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 614).FirstOrDefault();
                            if (specialGrade != null && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsLeft += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else if (factor.FactorId == 348)
                        {
                            // For factor 348 the remark is also gated on OdorYesNo. The comparison
                            // is exact, so only the text "No" suppresses it; a null flag or "no"
                            // in lower case still lets the remark print.
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 348).FirstOrDefault();
                            if (specialGrade != null && specialGrade.OdorYesNo != "No" && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsLeft += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else
                        {
                            // Ordinary factors print their own certificate text, trimmed and
                            // followed by a newline so each entry takes one line of the column.
                            resultsLeft += factor.CertificateText.Trim() + "\n";
                        }
                    }
                    else
                    {
                        // The right-column branch repeats the left-column rules exactly; only the
                        // target string differs.
                        if (factor.FactorId == 10)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 10).FirstOrDefault();
                            if (specialGrade != null && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsRight += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else if (factor.FactorId == 159)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 159).FirstOrDefault();
                            if (specialGrade != null && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsRight += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else if (factor.FactorId == 216)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 216).FirstOrDefault();
                            if (specialGrade != null && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsRight += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else if (factor.FactorId == 614)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 614).FirstOrDefault();
                            if (specialGrade != null && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsRight += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else if (factor.FactorId == 348)
                        {
                            var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 348).FirstOrDefault();
                            if (specialGrade != null && specialGrade.OdorYesNo != "No" && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                            {
                                resultsRight += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                        else
                        {
                            resultsRight += factor.CertificateText.Trim() + "\n";
                        }
                    }
                    // Incremented once for each factor with certificate text, including special
                    // factors that appended nothing, so the column choice for later factors
                    // follows the count of qualifying factors.
                    i++;
                }
                else
                {
                    // Without certificate text, only two factor ids are placed. Factor 150 prints
                    // as Dockage with its display value and a percent sign, so 0.4 gives "Dockage
                    // 0.4 %". It is skipped when the grade text already contains the word Dockage,
                    // a case-sensitive match, and it advances the counter only when printed.
                    if (factor.FactorId == 150)
                    {
                        if (!inspection.GradeText.Contains("Dockage"))
                        {
                            if (i % 2 == 1)
                            {
                                resultsLeft += "Dockage " + factor.DisplayValue + " %\n";
                            }
                            else
                            {
                                resultsRight += "Dockage " + factor.DisplayValue + " %\n";
                            }
                            i++;
                        }
                    }
                    else if (factor.FactorId == 348)
                    {
                        var specialGrade = inspection.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 348).FirstOrDefault();
                        if (specialGrade != null && specialGrade.OdorYesNo != "No" && !string.IsNullOrWhiteSpace(specialGrade.Remarks))
                        {
                            if (i % 2 == 1)
                            {
                                resultsLeft += specialGrade.Remarks.Trim() + "\n";
                            }
                            else
                            {
                                resultsRight += specialGrade.Remarks.Trim() + "\n";
                            }
                        }
                    }
                }
            }

            // Both column strings are written even when empty, which blanks the result areas when
            // no factor qualifies. Each entry ends in a newline, so the trailing line of each
            // column is empty.
            outputFDF.FDFSetValue("ResultsLbl", "RESULTS:", false, true);
            outputFDF.FDFSetValue("ResultsLeft", resultsLeft, false, true);
            outputFDF.FDFSetValue("ResultsRight", resultsRight, false, true);
        }

        /// <summary>
        /// Chooses one quantity text in priority order: an unofficial submitted lot, then net
        /// weight, then a zero bushel count treated as a lot count, then a non-zero bushel count,
        /// and otherwise the lot quantity with its units. A flag records which number the text came
        /// from, so the plural decision at the end uses that same number.
        /// </summary>
        private void SetQuantity(FDFDoc_Class outputFDF, Inspection inspection)
        {
            string quantity = "";
            bool isCarLot = false;
            bool isWeight = false;
            bool isBushel = false;
            // This is a Submitted Lot, use quantity over units and use submitted
            if (inspection.CertificateTypeServiceType.SelectedCertificate.ToLower() == "unofficial" && inspection.CompanyCarrierSampleMethod.ProbeMethod.ToLower() == "submitted" && inspection.CompanyCarrierSampleMethod.CarrierType.ToLower() == "submitted")
            {
                quantity = inspection.Quantity + " SubmittedLot";
                isCarLot = true;
            }
            else
            {
                // Net weight wins whenever its text form is not blank. A NetWeight of 48000 with
                // Units Pounds prints "48000 Pounds" and already ends in s; with Units Ton it
                // later becomes "48000 Tons".
                if (!string.IsNullOrWhiteSpace(inspection.NetWeight.ToString()))
                {
                    quantity = inspection.NetWeight + " " + inspection.Units;
                    isWeight = true;
                }
                else if (inspection.Bushels != null && !string.IsNullOrWhiteSpace(inspection.Bushels.ToString()) && inspection.Bushels == 0)
                {
                    if (inspection.Units == "Bushels")
                    {
                        string type = "";
                        // The carrier type is matched exactly and case-sensitively. Hopper and
                        // Railcar both map to Carlot, and an unlisted type gives an empty lot
                        // word.
                        switch (inspection.CompanyCarrierSampleMethod.CarrierType)
                        {
                            case "Hopper":
                            case "Railcar":
                                type = "Carlot";
                                break;
                            case "Truck":
                                type = "Trucklot";
                                break;
                            case "Container":
                                type = "Containerlot";
                                break;
                            case "Barge":
                                type = "Bargelot";
                                break;
                            default:
                                type = "";
                                break;
                        }
                        quantity = inspection.Quantity + " " + type;
                        isCarLot = true;
                    }
                    else
                    {
                        quantity = inspection.Quantity + " " + inspection.Units;
                        isCarLot = true;
                    }
                }
                else if (inspection.Bushels != null && !string.IsNullOrWhiteSpace(inspection.Bushels.ToString()))
                {
                    quantity = inspection.Bushels + " " + inspection.Units;
                    isBushel = true;
                }
                else
                {
                    quantity = inspection.Quantity + " " + inspection.Units;
                    isCarLot = true;
                }
            }

            // The plural s follows the number the text came from: Quantity for lot counts,
            // NetWeight for weights, Bushels for bushel counts. A count of exactly 1 or less stays
            // singular, so "1 Carlot" is unchanged, and text already ending in s is never doubled.
            if (isCarLot)
            {
                if (inspection.Quantity > 1 && !quantity.EndsWith("s"))
                {
                    quantity += "s";
                }
                
            }
            else if (isWeight)
            {
                if (inspection.NetWeight > 1 && !quantity.EndsWith("s"))
                {
                    quantity += "s";
                }
            }
            else if (isBushel)
            {
                if (inspection.Bushels > 1 && !quantity.EndsWith("s"))
                {
                    quantity += "s";
                }
            }
            outputFDF.FDFSetValue("Quantity", quantity, false, true);
        }

        /// <summary>
        /// Joins the special-grade remarks into one sentence-punctuated string and appends the
        /// inspection's free-text remarks on a new line. Remarks for ids 10, 159, 216, 614 and 348
        /// are skipped because AddResults prints them. For the four listed abbreviations the
        /// remarks are ordered by Value, highest first; otherwise they keep the collection's own
        /// order.
        /// </summary>
        private void AddRemarks(FDFDoc_Class outputFDF, Inspection inspection)
        {
            string remarks = "";
            string lastChar = "";
            // ACCAbbreviation and its Abbreviation must be present, since ToUpper is called on it
            // for each comparison. The match is case-insensitive.
            if (inspection.ACCAbbreviation.Abbreviation.ToUpper() == "BLY" || inspection.ACCAbbreviation.Abbreviation.ToUpper() == "XC" || inspection.ACCAbbreviation.Abbreviation.ToUpper() == "XGR" || inspection.ACCAbbreviation.Abbreviation.ToUpper() == "XWHT")
            {
                // Null remarks are filtered out before sorting. Blank but non-null remarks still
                // pass and are handled by the whitespace checks inside the loop.
                foreach (var comments in inspection.InspectionRemarksSpecialGrades.Where(r => r.Remarks != null).ToList().OrderByDescending(x => x.Value))
                {
                    if (comments.FactorId != 614 && comments.FactorId != 216 && comments.FactorId != 159
                   && comments.FactorId != 10 && comments.FactorId != 348)
                    {

                        if (!string.IsNullOrWhiteSpace(comments.Remarks))
                        {
                            remarks += comments.Remarks.Trim();
                        }
                        // After each remark the whole accumulated text is checked, and ". " is
                        // added when it does not end with a period. Remarks "Heating" and "Musty."
                        // give "Heating. Musty.". A blank remark adds nothing, because the text
                        // then already ends with a period.
                        if (!string.IsNullOrWhiteSpace(remarks))
                        {
                            lastChar = remarks.Trim().Substring(remarks.Trim().Length - 1, 1);
                            if (lastChar != ".")
                            {
                                remarks += ". ";
                            }
                        }
                    }
                }
            }
            else
            {
                // This branch applies the same skip list and the same period rule, but without
                // reordering.
                foreach (var comments in inspection.InspectionRemarksSpecialGrades.Where(r => r.Remarks != null).ToList())
                {
                    if (comments.FactorId != 614 && comments.FactorId != 216 && comments.FactorId != 159
                        && comments.FactorId != 10 && comments.FactorId != 348)
                    {

                        if (!string.IsNullOrWhiteSpace(comments.Remarks))
                        {
                            remarks += comments.Remarks.Trim();
                        }
                        if (!string.IsNullOrWhiteSpace(remarks))
                        {
                            lastChar = remarks.Trim().Substring(remarks.Trim().Length - 1, 1);
                            if (lastChar != ".")
                            {
                                remarks += ". ";
                            }
                        }
                    }
                }
            }
            
            // Free-text remarks go on a new line after a space. Windows line breaks are flattened
            // to spaces, so "Line one\r\nLine two" becomes "Line one Line two"; a bare \n is left
            // as it is.
            if (!String.IsNullOrWhiteSpace(inspection.Remarks))
            {
                remarks += " \n" + inspection.Remarks.Replace("\r\n", " ");
            }
            // The label and the remarks field are written even when no remark exists, so the
            // remarks area is always labelled.
            outputFDF.FDFSetValue("RemarksLbl", "REMARKS:", false, true);
            outputFDF.FDFSetValue("Remarks", remarks, false, true);
        }

        /// <summary>
        /// Creates the output file as a copy of the chosen template with images drawn on the first
        /// page's overlay layer: one logo and, when available, the inspector's signature. Each
        /// image is scaled to fit the rectangle of a named form field and centred in it. Form
        /// fields stay live so the later FDF merge can fill them.
        /// </summary>
        private void StampImages(string filename, string template, Inspection inspection)
        {
            // FileMode.Create overwrites any existing file at this path. The stream stays open
            // until the end of the method, so the FDF merge must not start until this method
            // returns.
            FileStream fs = new FileStream(filename, FileMode.Create);
            PdfReader reader = new PdfReader(templateFolder + template);
            PdfStamper stamper = new PdfStamper(reader, fs);

            AcroFields fields = stamper.AcroFields;
            PdfContentByte cb = stamper.GetOverContent(1);

            // The company image is used only when the logo is set to show, logo bytes exist and
            // the certificate is not Export. The other three paths draw the fixed logo file from
            // the image folder. BoolShowLogo must hold a value because .Value is read directly.
            if (inspection.InspectionCompanyConfig.BoolShowLogo.Value)
            {
                if (inspection.InspectionCompanyConfig.Logo != null)
                {
                    if (inspection.CertificateTypeServiceType.SelectedCertificate == "Export")
                    {
                        // iTextSharp returns five numbers per field widget: page, lower-left x,
                        // lower-left y, upper-right x and upper-right y. Indices 1 to 4 take the
                        // first widget's box. The template must define a Logo field, or the array
                        // is null and indexing throws.
                        float[] LogoPositions = fields.GetFieldPositions("Logo");
                        Image LogoImage = Image.GetInstance(imgFolder + "USDA_logo.png");
                        var LogoRect = new iTextSharp.text.Rectangle(LogoPositions[1], LogoPositions[2], LogoPositions[3], LogoPositions[4]);
                        // ScaleToFit keeps the aspect ratio, so one axis usually has spare room,
                        // and half of that room is added to centre the image. A 120 by 40 point
                        // box with an image scaled to 40 by 40 places it 40 points in from the
                        // left edge, flush with the bottom.
                        LogoImage.ScaleToFit(LogoRect.Width, LogoRect.Height);
                        LogoImage.SetAbsolutePosition(LogoPositions[1] + (LogoRect.Width - LogoImage.ScaledWidth) / 2, LogoPositions[2] + (LogoRect.Height - LogoImage.ScaledHeight) / 2);
                        cb.AddImage(LogoImage);
                    }
                    else
                    {
                        float[] LogoPositions = fields.GetFieldPositions("Logo");
                        // The company logo is read straight from its stored bytes, so they must be
                        // in an image format iTextSharp recognises.
                        Image LogoImage = Image.GetInstance(inspection.InspectionCompanyConfig.Logo);
                        var LogoRect = new iTextSharp.text.Rectangle(LogoPositions[1], LogoPositions[2], LogoPositions[3], LogoPositions[4]);
                        LogoImage.ScaleToFit(LogoRect.Width, LogoRect.Height);
                        LogoImage.SetAbsolutePosition(LogoPositions[1] + (LogoRect.Width - LogoImage.ScaledWidth) / 2, LogoPositions[2] + (LogoRect.Height - LogoImage.ScaledHeight) / 2);
                        cb.AddImage(LogoImage);
                    }
                }
                else
                {
                    float[] LogoPositions = fields.GetFieldPositions("Logo");
                    Image LogoImage = Image.GetInstance(imgFolder + "USDA_logo.png");
                    var LogoRect = new iTextSharp.text.Rectangle(LogoPositions[1], LogoPositions[2], LogoPositions[3], LogoPositions[4]);
                    LogoImage.ScaleToFit(LogoRect.Width, LogoRect.Height);
                    LogoImage.SetAbsolutePosition(LogoPositions[1] + (LogoRect.Width - LogoImage.ScaledWidth) / 2, LogoPositions[2] + (LogoRect.Height - LogoImage.ScaledHeight) / 2);
                    cb.AddImage(LogoImage);
                }
            }
            else
            {
                float[] LogoPositions = fields.GetFieldPositions("Logo");
                Image LogoImage = Image.GetInstance(imgFolder + "USDA_logo.png");
                var LogoRect = new iTextSharp.text.Rectangle(LogoPositions[1], LogoPositions[2], LogoPositions[3], LogoPositions[4]);
                LogoImage.ScaleToFit(LogoRect.Width, LogoRect.Height);
                LogoImage.SetAbsolutePosition(LogoPositions[1] + (LogoRect.Width - LogoImage.ScaledWidth) / 2, LogoPositions[2] + (LogoRect.Height - LogoImage.ScaledHeight) / 2);
                cb.AddImage(LogoImage);
            }

            // Signature
            if (inspection.Inspector != null && inspection.Inspector.Signature != null)
            {
                float[] SigPositions = fields.GetFieldPositions("SignatureImage");
                Image SigImage = Image.GetInstance(inspection.Inspector.Signature);
                var SigRect = new iTextSharp.text.Rectangle(SigPositions[1], SigPositions[2], SigPositions[3], SigPositions[4]);
                SigImage.ScaleToFit(SigRect.Width, SigRect.Height);
                SigImage.SetAbsolutePosition(SigPositions[1] + (SigRect.Width - SigImage.ScaledWidth) / 2, SigPositions[2] + (SigRect.Height - SigImage.ScaledHeight) / 2);
                cb.AddImage(SigImage);
            }

            // With flattening off the output keeps its form fields, which FDFSetFile and
            // PDFMergeFDF2File fill afterwards. Closing the stamper writes the finished PDF before
            // the reader and stream are closed.
            stamper.FormFlattening = false;
            stamper.Close();
            reader.Close();
            fs.Close();
        }

        /// <summary>
        /// Wraps a path in double quotes so that a value containing spaces stays one command-line
        /// argument. Text already starting with a quote is returned unchanged, so C:\My Files\a.pdf
        /// becomes "C:\My Files\a.pdf".
        /// </summary>
        private string quoteme(string instr)
        {
            var str = instr;
            if (!str.StartsWith("\"")) { str = "\"" + str + "\""; };
            return str;
        }

        /// <summary>
        /// Prints the file named by filename, then deletes it. Returns false without acting when
        /// that file or the acropath file is missing; acropath is only checked for existence, and
        /// the process started is the reader executable at the fixed path below. After starting the
        /// process it blocks the calling thread for twenty seconds, kills the process and deletes
        /// the file.
        /// </summary>
        public bool Print(string acropath, string printer)
        {
            if (!File.Exists(filename)) { return false; }

            if (!File.Exists(acropath)) { return false; }

            Process process = new Process();
            ProcessStartInfo startInfo = new ProcessStartInfo();

            startInfo.FileName = quoteme(@"C:\Program Files (x86)\Foxit Software\Foxit Reader\Foxit Reader.exe");
            // The arguments are /p followed by the quoted file and the quoted printer name.
            // Quoting keeps paths and printer names that contain spaces intact.
            startInfo.Arguments = " /p " + quoteme(filename) + " " + quoteme(printer);
            startInfo.WindowStyle = ProcessWindowStyle.Hidden;
            // RedirectStandardOutput requires UseShellExecute to be false, which also lets
            // CreateNoWindow take effect.
            startInfo.RedirectStandardOutput = true;
            startInfo.UseShellExecute = false;
            process.StartInfo = startInfo;
            process.StartInfo.CreateNoWindow = true;
            process.Start();
            // A fixed wait of 20 × 1000 ms, or twenty seconds. The method has no other way of
            // knowing when the print job has been handed over.
            Thread.Sleep(20 * 1000);
            try
            {
                // Kill throws if the process has already exited; the empty catch ignores that and
                // any other failure, so deletion still proceeds.
                process.Kill();
            }
            catch { }

            // Returns true whether or not printing succeeded. Afterwards filename still holds the
            // deleted path, so a second Print returns false until another Create method runs.
            File.Delete(filename);
            return true;
        }

        /// <summary>
        /// Builds a statement cover page. It stamps the Statement template with the company logo, a
        /// faded watermark and a pre-rendered StatementImage.png read from the user's Personal
        /// (Documents) folder, then fills the company text fields and merges them into the same
        /// file. The fax and website segments are added only when present.
        /// </summary>
        public void CreateStatement(InspectionCompanyConfig inspectionCompanyConfig)
        {
            filename = GetTemporaryFileNice("statement_", "pdf");
            // Write to template
            FDFApp_Class fdfApp = new FDFApp_Class();
            FDFDoc_Class outputFDF = new FDFDoc_Class();
            outputFDF = fdfApp.FDFCreate();
            try
            {
                // Stamp in images
                StampStatementImages(filename, "Statement.pdf", inspectionCompanyConfig, Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\StatementImage.png");

                outputFDF.FDFSetFile(filename);

                // The single byte is decoded with code page 1252 into a one-character separator
                // string. It is placed between the address, city, phone, fax, email and website
                // segments below.
                var temp = new Byte[] { 0x95 };
                string dot = System.Text.Encoding.GetEncoding(1252).GetString(temp);

                string CompanyName = inspectionCompanyConfig.Name;
                string CompanyAddress = inspectionCompanyConfig.FullAddress.Address;
                string CompanyCity = inspectionCompanyConfig.FullAddress.City + ", " + inspectionCompanyConfig.FullAddress.State + " " + inspectionCompanyConfig.FullAddress.Zip;
                // The phone is parsed as a number and regrouped, so 5551234567 prints as (555)
                // 123-4567. Text with dashes, spaces or brackets, or a missing phone, makes
                // double.Parse throw, which the catch rethrows. The fax goes through the same
                // formatting only when it is non-blank.
                string CompanyPhone = String.Format("{0:(###) ###-####}", double.Parse(inspectionCompanyConfig.InspectionCompany.Phone));
                string CompanyFax = "";
                if (!string.IsNullOrWhiteSpace(inspectionCompanyConfig.InspectionCompany.Fax))
                {
                    CompanyFax = String.Format("{0:(###) ###-####}", double.Parse(inspectionCompanyConfig.InspectionCompany.Fax));
                }
                string CompanyEmail = inspectionCompanyConfig.InspectionCompany.Email;
                string CompanyWebsite = inspectionCompanyConfig.InspectionCompany.Website;

                string fax = "";
                if (!string.IsNullOrWhiteSpace(CompanyFax))
                {
                    fax = dot + " Fax " + CompanyFax;
                }
                
                string website = "";
                if (!string.IsNullOrWhiteSpace(CompanyWebsite))
                {
                    website = dot + " " + CompanyWebsite;
                }
                
                // InfoMail puts the address and city on the first line and the phone with its
                // optional fax on the second, then email and the bare website on separate lines.
                // Unlike InfoKeep, the website here has no separator in front of it.
                string phoneFax = CompanyAddress + " " + dot + " " + CompanyCity + "\r\n" +
                    CompanyPhone + " " + fax + "\r\n" + CompanyEmail + "\r\n" + CompanyWebsite;

                string mailto = "";
                // Both branches build the same mailing block from the company's own name, street
                // and city line. The two-config overload is the one that substitutes another
                // address.
                if (inspectionCompanyConfig.InspectionCompanyId == 11)
                {
                    mailto = CompanyName + "\r\n" + CompanyAddress + "\r\n" + CompanyCity;
                }
                else
                {
                    mailto = CompanyName + "\r\n" + CompanyAddress + "\r\n" + CompanyCity;
                }

                // InfoKeep packs the same details into two lines. The first holds the name; the
                // second joins address, city and phone with the separator. Email and the
                // separator-led website go on the last line.
                string infokeep = CompanyName + "\r\n" + CompanyAddress + " " + dot + " " + CompanyCity + " " + dot + " "
                    + CompanyPhone + " " + fax + "\r\n" + CompanyEmail + " " + dot + " " + website;

                outputFDF.FDFSetValue("Company", CompanyName, false, true);
                outputFDF.FDFSetValue("InfoMail", phoneFax, false, true);
                outputFDF.FDFSetValue("mailto", mailto, false, true);
                outputFDF.FDFSetValue("InfoKeep", infokeep, false, true);
                outputFDF.FDFSetValue("Comment", inspectionCompanyConfig.InspectionCompany.StatementComment, false, true);
                outputFDF.FDFSetValue("Comment2", inspectionCompanyConfig.InspectionCompany.StatementLegalComment, false, true);
            }
            catch (Exception ex)
            {
                // The catch rethrows the original exception unchanged, so any failure in stamping,
                // parsing or field setting skips the merge below and reaches the caller.
                ex.ToString();
                throw;
            }

            // The merge runs only after the try block completes. It writes the statement fields
            // into the stamped file at the same path.
            outputFDF.PDFMergeFDF2File(filename, filename);

            outputFDF.FDFClose();
        }

        /// <summary>
        /// Produces the same statement as the one-argument CreateStatement, but reads the statement
        /// image from a fixed absolute path instead of the user's Documents folder. The fax and
        /// website parts are always written, so the Fax label and separators appear even when the
        /// fax number or website is empty.
        /// </summary>
        public void CreateStatementService(InspectionCompanyConfig inspectionCompanyConfig)
        {
            filename = GetTemporaryFileNice("statement_", "pdf");
            // Write to template
            FDFApp_Class fdfApp = new FDFApp_Class();
            FDFDoc_Class outputFDF = new FDFDoc_Class();
            outputFDF = fdfApp.FDFCreate();
            try
            {
                // Stamp in images
                StampStatementImages(filename, "Statement.pdf", inspectionCompanyConfig, "C:\\ZalbeRex\\certs\\StatementImage.png");

                outputFDF.FDFSetFile(filename);

                var temp = new Byte[] { 0x95 };
                string dot = System.Text.Encoding.GetEncoding(1252).GetString(temp);

                string CompanyName = inspectionCompanyConfig.Name;
                string CompanyAddress = inspectionCompanyConfig.FullAddress.Address;
                string CompanyCity = inspectionCompanyConfig.FullAddress.City + ", " + inspectionCompanyConfig.FullAddress.State + " " + inspectionCompanyConfig.FullAddress.Zip;
                string CompanyPhone = String.Format("{0:(###) ###-####}", double.Parse(inspectionCompanyConfig.InspectionCompany.Phone));
                string CompanyFax = "";
                if (!string.IsNullOrWhiteSpace(inspectionCompanyConfig.InspectionCompany.Fax))
                {
                    CompanyFax = String.Format("{0:(###) ###-####}", double.Parse(inspectionCompanyConfig.InspectionCompany.Fax));
                }
                string CompanyEmail = inspectionCompanyConfig.InspectionCompany.Email;
                string CompanyWebsite = inspectionCompanyConfig.InspectionCompany.Website;

                // The fax segment is unconditional here. An empty fax still produces the separator
                // and the word Fax after the phone.
                string phoneFax = CompanyAddress + " " + dot + " " + CompanyCity + "\r\n" +
                    CompanyPhone + " " + dot + " Fax " + CompanyFax + "\r\n" + CompanyEmail + "\r\n" + CompanyWebsite;

                string mailto = CompanyName + "\r\n" + CompanyAddress + "\r\n" + CompanyCity;

                string infokeep = CompanyName + "\r\n" + CompanyAddress + " " + dot + " " + CompanyCity + " " + dot + " "
                    + CompanyPhone + " " + dot + " Fax " + CompanyFax + "\r\n" + CompanyEmail + " " + dot + " " + CompanyWebsite;

                outputFDF.FDFSetValue("Company", CompanyName, false, true);
                outputFDF.FDFSetValue("InfoMail", phoneFax, false, true);
                outputFDF.FDFSetValue("mailto", mailto, false, true);
                outputFDF.FDFSetValue("InfoKeep", infokeep, false, true);
                outputFDF.FDFSetValue("Comment", inspectionCompanyConfig.InspectionCompany.StatementComment, false, true);
                outputFDF.FDFSetValue("Comment2", inspectionCompanyConfig.InspectionCompany.StatementLegalComment, false, true);
            }
            catch (Exception ex)
            {
                ex.ToString();
                throw;
            }

            outputFDF.PDFMergeFDF2File(filename, filename);

            outputFDF.FDFClose();
        }

        // for certain companies the statement is mailed to a partner company's address
        public void CreateStatement(InspectionCompanyConfig inspectionCompanyConfig, InspectionCompanyConfig BRIROTORConfig)
        {
            // Matches the one-argument CreateStatement except for the mailto block. For inspection
            // company ids 11 and 6 the mailing name and address come from the second config, which
            // must then be non-null with a FullAddress; all other companies use their own address.
            filename = GetTemporaryFileNice("statement_", "pdf");
            // Write to template
            FDFApp_Class fdfApp = new FDFApp_Class();
            FDFDoc_Class outputFDF = new FDFDoc_Class();
            outputFDF = fdfApp.FDFCreate();
            try
            {
                // Stamp in images
                StampStatementImages(filename, "Statement.pdf", inspectionCompanyConfig, Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\StatementImage.png");

                outputFDF.FDFSetFile(filename);

                var temp = new Byte[] { 0x95 };
                string dot = System.Text.Encoding.GetEncoding(1252).GetString(temp);

                string CompanyName = inspectionCompanyConfig.Name;
                string CompanyAddress = inspectionCompanyConfig.FullAddress.Address;
                string CompanyCity = inspectionCompanyConfig.FullAddress.City + ", " + inspectionCompanyConfig.FullAddress.State + " " + inspectionCompanyConfig.FullAddress.Zip;
                string CompanyPhone = String.Format("{0:(###) ###-####}", double.Parse(inspectionCompanyConfig.InspectionCompany.Phone));
                string CompanyFax = "";
                if (!string.IsNullOrWhiteSpace(inspectionCompanyConfig.InspectionCompany.Fax))
                {
                    CompanyFax = String.Format("{0:(###) ###-####}", double.Parse(inspectionCompanyConfig.InspectionCompany.Fax));
                }
                string CompanyEmail = inspectionCompanyConfig.InspectionCompany.Email;
                string CompanyWebsite = inspectionCompanyConfig.InspectionCompany.Website;

                string fax = "";
                if (!string.IsNullOrWhiteSpace(CompanyFax))
                {
                    fax = dot + " Fax " + CompanyFax;
                }

                string website = "";
                if (!string.IsNullOrWhiteSpace(CompanyWebsite))
                {
                    website = dot + " " + CompanyWebsite;
                }

                string phoneFax = CompanyAddress + " " + dot + " " + CompanyCity + "\r\n" +
                    CompanyPhone + " " + fax + "\r\n" + CompanyEmail + "\r\n" + CompanyWebsite;

                string mailto = "";
                if (inspectionCompanyConfig.InspectionCompanyId == 11)
                {
                    // The partner address is laid out as name, street, then city, state and zip on
                    // one line, the same three-line shape as the company's own mailing block.
                    mailto = BRIROTORConfig.Name + "\r\n" + BRIROTORConfig.FullAddress.Address + "\r\n" + BRIROTORConfig.FullAddress.City + ", " + BRIROTORConfig.FullAddress.State + " " + BRIROTORConfig.FullAddress.Zip;
                }
                else if (inspectionCompanyConfig.InspectionCompanyId == 6)
                {
                    mailto = BRIROTORConfig.Name + "\r\n" + BRIROTORConfig.FullAddress.Address + "\r\n" + BRIROTORConfig.FullAddress.City + ", " + BRIROTORConfig.FullAddress.State + " " + BRIROTORConfig.FullAddress.Zip;
                }
                else
                {
                    mailto = CompanyName + "\r\n" + CompanyAddress + "\r\n" + CompanyCity;
                }

                string infokeep = CompanyName + "\r\n" + CompanyAddress + " " + dot + " " + CompanyCity + " " + dot + " "
                    + CompanyPhone + " " + fax + "\r\n" + CompanyEmail + " " + dot + " " + website;

                outputFDF.FDFSetValue("Company", CompanyName, false, true);
                outputFDF.FDFSetValue("InfoMail", phoneFax, false, true);
                outputFDF.FDFSetValue("mailto", mailto, false, true);
                outputFDF.FDFSetValue("InfoKeep", infokeep, false, true);
                outputFDF.FDFSetValue("Comment", inspectionCompanyConfig.InspectionCompany.StatementComment, false, true);
                outputFDF.FDFSetValue("Comment2", inspectionCompanyConfig.InspectionCompany.StatementLegalComment, false, true);
            }
            catch (Exception ex)
            {
                ex.ToString();
                throw;
            }

            outputFDF.PDFMergeFDF2File(filename, filename);

            outputFDF.FDFClose();
        }

        // for certain companies the statement is mailed to a partner company's address
        public void CreateStatementService(InspectionCompanyConfig inspectionCompanyConfig, InspectionCompanyConfig BRIROTORConfig)
        {
            // Combines the fixed-path image and the unconditional fax and website text of
            // CreateStatementService with the partner mailing address rule for company ids 11 and
            // 6.
            filename = GetTemporaryFileNice("statement_", "pdf");
            // Write to template
            FDFApp_Class fdfApp = new FDFApp_Class();
            FDFDoc_Class outputFDF = new FDFDoc_Class();
            outputFDF = fdfApp.FDFCreate();
            try
            {
                // Stamp in images
                StampStatementImages(filename, "Statement.pdf", inspectionCompanyConfig, "C:\\ZalbeRex\\certs\\StatementImage.png");

                outputFDF.FDFSetFile(filename);

                var temp = new Byte[] { 0x95 };
                string dot = System.Text.Encoding.GetEncoding(1252).GetString(temp);

                string CompanyName = inspectionCompanyConfig.Name;
                string CompanyAddress = inspectionCompanyConfig.FullAddress.Address;
                string CompanyCity = inspectionCompanyConfig.FullAddress.City + ", " + inspectionCompanyConfig.FullAddress.State + " " + inspectionCompanyConfig.FullAddress.Zip;
                string CompanyPhone = String.Format("{0:(###) ###-####}", double.Parse(inspectionCompanyConfig.InspectionCompany.Phone));
                string CompanyFax = "";
                if (!string.IsNullOrWhiteSpace(inspectionCompanyConfig.InspectionCompany.Fax))
                {
                    CompanyFax = String.Format("{0:(###) ###-####}", double.Parse(inspectionCompanyConfig.InspectionCompany.Fax));
                }
                string CompanyEmail = inspectionCompanyConfig.InspectionCompany.Email;
                string CompanyWebsite = inspectionCompanyConfig.InspectionCompany.Website;

                string phoneFax = CompanyAddress + " " + dot + " " + CompanyCity + "\r\n" +
                    CompanyPhone + " " + dot + " Fax " + CompanyFax + "\r\n" + CompanyEmail + "\r\n" + CompanyWebsite;

                string mailto = "";
                if (inspectionCompanyConfig.InspectionCompanyId == 11)
                {
                    mailto = BRIROTORConfig.Name + "\r\n" + BRIROTORConfig.FullAddress.Address + "\r\n" + BRIROTORConfig.FullAddress.City + ", " + BRIROTORConfig.FullAddress.State + " " + BRIROTORConfig.FullAddress.Zip;
                }
                else if (inspectionCompanyConfig.InspectionCompanyId == 6)
                {
                    mailto = BRIROTORConfig.Name + "\r\n" + BRIROTORConfig.FullAddress.Address + "\r\n" + BRIROTORConfig.FullAddress.City + ", " + BRIROTORConfig.FullAddress.State + " " + BRIROTORConfig.FullAddress.Zip;
                }
                else
                {
                    mailto = CompanyName + "\r\n" + CompanyAddress + "\r\n" + CompanyCity;
                }

                string infokeep = CompanyName + "\r\n" + CompanyAddress + " " + dot + " " + CompanyCity + " " + dot + " "
                    + CompanyPhone + " " + dot + " Fax " + CompanyFax + "\r\n" + CompanyEmail + " " + dot + " " + CompanyWebsite;

                outputFDF.FDFSetValue("Company", CompanyName, false, true);
                outputFDF.FDFSetValue("InfoMail", phoneFax, false, true);
                outputFDF.FDFSetValue("mailto", mailto, false, true);
                outputFDF.FDFSetValue("InfoKeep", infokeep, false, true);
                outputFDF.FDFSetValue("Comment", inspectionCompanyConfig.InspectionCompany.StatementComment, false, true);
                outputFDF.FDFSetValue("Comment2", inspectionCompanyConfig.InspectionCompany.StatementLegalComment, false, true);
            }
            catch (Exception ex)
            {
                ex.ToString();
                throw;
            }

            outputFDF.PDFMergeFDF2File(filename, filename);

            outputFDF.FDFClose();
        }

        /// <summary>
        /// Builds one page of a detail statement. The page number sets both the output prefix and
        /// the image name, so page 3 gives statement3_ plus the timestamp and reads
        /// DetailStatement3Image.png from a fixed absolute folder. No field values are set before
        /// the merge.
        /// </summary>
        public void CreateDetailStatement(InspectionCompanyConfig inspectionCompanyConfig, Int32 pageCount)
        {
            filename = GetTemporaryFileNice("statement" + pageCount + "_", "pdf");
            // Write to template
            FDFApp_Class fdfApp = new FDFApp_Class();
            FDFDoc_Class outputFDF = new FDFDoc_Class();
            outputFDF = fdfApp.FDFCreate();
            try
            {
                // Stamp in images
                StampDetailStatementImages(filename, "DetailStatement.pdf", inspectionCompanyConfig, "C:\\ZalbeRex\\certs\\DetailStatement" + pageCount + "Image.png");

                outputFDF.FDFSetFile(filename);
            }
            catch (Exception ex)
            {
                ex.ToString();
                throw;
            }

            outputFDF.PDFMergeFDF2File(filename, filename);

            outputFDF.FDFClose();
        }

        /// <summary>
        /// Same as CreateDetailStatement, except that the page image is read from the user's
        /// Documents folder and the stamping goes through StampDetailStatementImages2.
        /// </summary>
        public void CreateLocalDetailStatement(InspectionCompanyConfig inspectionCompanyConfig, Int32 pageCount)
        {
            filename = GetTemporaryFileNice("statement" + pageCount + "_", "pdf");
            // Write to template
            FDFApp_Class fdfApp = new FDFApp_Class();
            FDFDoc_Class outputFDF = new FDFDoc_Class();
            outputFDF = fdfApp.FDFCreate();
            try
            {
                // Stamp in images
                StampDetailStatementImages2(filename, "DetailStatement.pdf", inspectionCompanyConfig, Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\DetailStatement" + pageCount + "Image.png");

                outputFDF.FDFSetFile(filename);
            }
            catch (Exception ex)
            {
                ex.ToString();
                throw;
            }

            outputFDF.PDFMergeFDF2File(filename, filename);

            outputFDF.FDFClose();
        }

        /// <summary>
        /// Stamps the statement template's first page with up to three images. The company logo is
        /// centred in the Logo field box and then moved 10 points right; the watermark is faded to
        /// 5 percent opacity and centred in the Watermark field box; the full statement image goes
        /// on last. Logo and watermark are skipped when their byte arrays are null, but the
        /// statement image file must exist.
        /// </summary>
        private void StampStatementImages(string filename, string template, InspectionCompanyConfig inspectionCompanyConfig, string statementImageLocation)
        {
            FileStream fs = new FileStream(filename, FileMode.Create);
            PdfReader reader = new PdfReader(templateFolder + template);
            PdfStamper stamper = new PdfStamper(reader, fs);

            AcroFields fields = stamper.AcroFields;
            PdfContentByte cb = stamper.GetOverContent(1);

            if (inspectionCompanyConfig.Logo != null)
            {
                float[] LogoPositions = fields.GetFieldPositions("Logo");
                Image LogoImage = Image.GetInstance(inspectionCompanyConfig.Logo);
                var LogoRect = new iTextSharp.text.Rectangle(LogoPositions[1], LogoPositions[2], LogoPositions[3], LogoPositions[4]);
                LogoImage.ScaleToFit(LogoRect.Width, LogoRect.Height);
                LogoImage.SetAbsolutePosition(LogoPositions[1] + (LogoRect.Width - LogoImage.ScaledWidth) / 2 + 10, LogoPositions[2] + (LogoRect.Height - LogoImage.ScaledHeight) / 2);
                cb.AddImage(LogoImage);
            }

            if (inspectionCompanyConfig.Watermark != null)
            {
                // The watermark bytes are decoded with System.Drawing, faded by SetImgOpacity, and
                // re-encoded as PNG in memory. This gives iTextSharp image bytes that keep the
                // reduced alpha; an opaque pixel ends at about 13 out of 255 after the 0.05
                // factor.
                System.Drawing.Image watermark = System.Drawing.Image.FromStream(new MemoryStream(inspectionCompanyConfig.Watermark));
                watermark = SetImgOpacity(watermark, .05F);
                MemoryStream watermarkPng = new MemoryStream();
                watermark.Save(watermarkPng, ImageFormat.Png);
                Image WatermarkImage = Image.GetInstance(watermarkPng.ToArray());
                float[] WatermarkPositions = fields.GetFieldPositions("Watermark");
                var WatermarkRect = new iTextSharp.text.Rectangle(WatermarkPositions[1], WatermarkPositions[2], WatermarkPositions[3], WatermarkPositions[4]);
                WatermarkImage.ScaleToFit(WatermarkRect.Width, WatermarkRect.Height);
                WatermarkImage.SetAbsolutePosition(WatermarkPositions[1] + (WatermarkRect.Width - WatermarkImage.ScaledWidth) / 2, WatermarkPositions[2] + (WatermarkRect.Height - WatermarkImage.ScaledHeight) / 2);
                cb.AddImage(WatermarkImage);
            }

            Image image = Image.GetInstance(statementImageLocation);
            Rectangle pagesize = reader.GetPageSize(1);
            // The statement image is fitted within 672 by 912 points with its aspect ratio kept
            // and tagged as 144 dpi. Its lower-left corner is placed at x 43, y -220, so its
            // lowest 220 points fall below y = 0.
            image.ScaleToFit(672, 912);
            image.SetDpi(144, 144);
            image.SetAbsolutePosition(43, -220);
            cb.AddImage(image);

            stamper.FormFlattening = false;
            stamper.Close();
            reader.Close();
            fs.Close();
        }

        /// <summary>
        /// Draws only the detail page image onto the template's first page. The image is fitted
        /// within 672 by 912 points, tagged as 300 dpi and anchored at x 0, y -100, so its lowest
        /// 100 points fall below y = 0.
        /// </summary>
        private void StampDetailStatementImages(string filename, string template, InspectionCompanyConfig inspectionCompanyConfig, string statementImageLocation)
        {
            FileStream fs = new FileStream(filename, FileMode.Create);
            PdfReader reader = new PdfReader(templateFolder + template);
            PdfStamper stamper = new PdfStamper(reader, fs);

            AcroFields fields = stamper.AcroFields;
            PdfContentByte cb = stamper.GetOverContent(1);

            Image image = Image.GetInstance(statementImageLocation);
            Rectangle pagesize = reader.GetPageSize(1);
            image.ScaleToFit(672, 912);
            image.SetDpi(300, 300);
            image.SetAbsolutePosition(0, -100);
            cb.AddImage(image);

            stamper.FormFlattening = false;
            stamper.Close();
            reader.Close();
            fs.Close();
        }

        /// <summary>
        /// Performs the same stamping as StampDetailStatementImages, with identical scaling,
        /// resolution and placement. CreateLocalDetailStatement calls this one.
        /// </summary>
        private void StampDetailStatementImages2(string filename, string template, InspectionCompanyConfig inspectionCompanyConfig, string statementImageLocation)
        {
            FileStream fs = new FileStream(filename, FileMode.Create);
            PdfReader reader = new PdfReader(templateFolder + template);
            PdfStamper stamper = new PdfStamper(reader, fs);

            AcroFields fields = stamper.AcroFields;
            PdfContentByte cb = stamper.GetOverContent(1);

            Image image = Image.GetInstance(statementImageLocation);
            Rectangle pagesize = reader.GetPageSize(1);
            image.ScaleToFit(672, 912);
            image.SetDpi(300, 300);
            image.SetAbsolutePosition(0, -100);
            cb.AddImage(image);

            stamper.FormFlattening = false;
            stamper.Close();
            reader.Close();
            fs.Close();
        }

        /// <summary>
        /// Stamps one image onto a template's first page and returns the new file's path. The image
        /// is fitted within 710 by 800 points and placed at the origin. The path comes from
        /// GetTemporaryFileNice with prefix temp but is kept in a local variable, so the filename
        /// field and Print are unaffected and the caller owns the returned file.
        /// </summary>
        public String StampImageOnBlankPDF(string template, string imageLocation)
        {
            var filenameOfPDF = GetTemporaryFileNice("temp", "pdf");
            FileStream fs = new FileStream(filenameOfPDF, FileMode.Create);
            PdfReader reader = new PdfReader(templateFolder + template);
            PdfStamper stamper = new PdfStamper(reader, fs);

            AcroFields fields = stamper.AcroFields;
            PdfContentByte cb = stamper.GetOverContent(1);

            Image image = Image.GetInstance(imageLocation);
            Rectangle pagesize = reader.GetPageSize(1);
            image.ScaleToFit(710, 800);
            image.SetDpi(300, 300);
            image.SetAbsolutePosition(0, 0);
            cb.AddImage(image);

            stamper.FormFlattening = false;
            stamper.Close();
            reader.Close();
            fs.Close();

            return filenameOfPDF;
        }

        /// <summary>
        /// Returns a new bitmap of the same size in which every pixel keeps its colour and has its
        /// alpha multiplied by imgOpac. The color matrix is identity except Matrix33, which scales
        /// alpha, so at 0.05 an opaque pixel's alpha drops from 255 to about 13. The caller owns
        /// both the source and the returned bitmap.
        /// </summary>
        public static System.Drawing.Image SetImgOpacity(System.Drawing.Image imgPic, float imgOpac)
        {
            Bitmap bmpPic = new Bitmap(imgPic.Width, imgPic.Height);
            Graphics gfxPic = Graphics.FromImage(bmpPic);
            ColorMatrix cmxPic = new ColorMatrix();
            cmxPic.Matrix00 = cmxPic.Matrix11 = cmxPic.Matrix22 = cmxPic.Matrix44 = 1.0f;
            cmxPic.Matrix33 = imgOpac;
            ImageAttributes iaPic = new ImageAttributes();
            iaPic.SetColorMatrix(cmxPic, ColorMatrixFlag.Default, ColorAdjustType.Bitmap);
            // Source and target rectangles have the same pixel size, so the image is drawn without
            // scaling and only the color matrix changes it.
            gfxPic.DrawImage(imgPic, new System.Drawing.Rectangle(0, 0, bmpPic.Width, bmpPic.Height), 0, 0, imgPic.Width, imgPic.Height, GraphicsUnit.Pixel, iaPic);
            gfxPic.Dispose();
            return bmpPic;
        }

        /// <summary>
        /// Builds the prefix plus the current time as 16 digits: year, month, day, hour, minute,
        /// second and hundredths. While a file with that name and extension exists in the report
        /// folder, it reads the clock again, spinning until the hundredths change. It returns the
        /// full path with reportFolder prefixed directly and does not create the file; callers do
        /// that.
        /// </summary>
        private string GetTemporaryFileNice(string prefix, string extension)
        {
            string retVal = prefix + System.DateTime.Now.ToString("yyyyMMddHHmmssff");
            while (System.IO.File.Exists(reportFolder + retVal + "." + extension))
            {
                retVal = prefix + System.DateTime.Now.ToString("yyyyMMddHHmmssff");
            }
            return reportFolder + retVal + "." + extension;
        }
    }
}
