/*
 * Fills a PDF form template with the figures from one report object and writes the result to a
 * newly named file whose name the caller reads back from the public filename field. The
 * constructor only records where the template lives. Create922Report then does the work in order.
 * It names and creates an empty output file and gets a document from FDFApp. It binds that
 * document to the template and sets every form field from the report's header values and its four
 * sections. It merges the values into the output file and closes the document. ConvertCase is used
 * only to recase the agency name before it is written. The form's field names are hard-coded
 * strings, so each must match a field in the template exactly.
 */
using System;
using System.IO;
using FDFApp;

namespace PDFCreation
{
    /// <summary>
    /// Fills the CALLENIX922 PDF template from a report object and saves the result as a temporary file
    /// whose name is stored in filename.
    /// </summary>
    public class CALLENIX922_PDF
    {

        /// <summary>
        /// The folder holding the CALLENIX922.pdf template; it is set once by the constructor.
        /// </summary>
        public string templateFolder;
        /// <summary>
        /// This is a bare file name with no folder, so it resolves against the process's current
        /// directory, not against templateFolder. It stays null until Create922Report first runs,
        /// and each call replaces it. If the method throws after naming the file, the field still
        /// holds that name and an empty file of that name remains on disk.
        /// </summary>
        public string filename;  //temporary filename to store the pdf

        /// <summary>
        /// No check is made on the folder here. A missing or wrong folder shows up only when
        /// Create922Report binds or merges the template.
        /// </summary>
        public CALLENIX922_PDF(string pdfTemplateFolder)
        {
            // The value is kept exactly as passed and later joined with Path.Combine. A relative
            // folder therefore resolves against the current directory at the time of each call,
            // not at construction.
            templateFolder = pdfTemplateFolder;
        }


        /// <summary>
        /// Requires a non-null report whose InspectionReport, OfficialCriteriaReport,
        /// WeighingReport and WeighingOnlyReport are all non-null, because each is read without a
        /// check. The method returns nothing. The only output is the file named by filename.
        /// Because filename is instance state, a caller sharing one instance across overlapping
        /// calls can read the name written by a different call.
        /// </summary>
        public void Create922Report(POCO_Entities.CALLENIX922Report.CALLENIX922Report callenix922Report)
        {

            // The custom format gives sixteen digits: four for the year, two each for month, day,
            // 24-hour hour, minute and second, then two for hundredths of a second. DateTime.Now
            // is local time. Two calls within the same hundredth of a second get the same name.
            // With FileMode.Create below, the second call would then truncate the first call's
            // file.
            filename = "TEMPFILENAME_" + DateTime.Now.ToString("yyyyMMddHHmmssff") + ".pdf";

            // FileMode.Create makes the file if it is absent and truncates it to zero length if it
            // exists. The file exists from this point on, before any field is set.
            FileStream fsTemp = new FileStream(filename, FileMode.Create);
            // Releasing the handle here matters because the merge near the end writes to this same
            // path. An open handle held by this stream could block that write.
            fsTemp.Close();
            fsTemp.Dispose();

            //1. Initialize variables

            FDFApp.FDFApp_Class fdfapp = new FDFApp.FDFApp_Class();

            FDFApp.FDFDoc_Class fdfdoc = new FDFApp.FDFDoc_Class();

            // The document returned here is the one that every later call acts on: the template
            // binding, each field value, the merge and both FDFClose calls. It is closed on the
            // failure path inside the catch as well as after a successful merge.
            fdfdoc = fdfapp.FDFCreate();

            // The template must be named exactly "CALLENIX922.pdf" inside templateFolder. The same
            // path is passed again to the merge below, so both must stay in step if the template
            // is renamed.
            fdfdoc.FDFSetFile(Path.Combine(templateFolder, "CALLENIX922.pdf"));

            // Every field is set inside this block. If any step throws, the remaining fields are
            // left unset, for example on a null report section or a null agency name in
            // ConvertCase. The document is then closed and the error goes to the caller; no merge
            // is done.
            try
            {

                // The first argument to each FDFSetValue is the template's form field name and the
                // second is the text to show. A misspelled name would not match any template
                // field, so the value would not appear on the form.
                fdfdoc.FDFSetValue("MOYR", callenix922Report.MonthYear, false, true);

                // The header fields from here to the agency name are taken straight from top-level
                // report properties, not from any of the report's sections.
                fdfdoc.FDFSetValue("SSPCode", callenix922Report.ServicePointCode, false, true);

                fdfdoc.FDFSetValue("Field Office", callenix922Report.FieldOfficeName, false, true);

                // Only this header value is recased. For example, "NORTH  grain co" (two spaces)
                // becomes "North  Grain Co": the double space survives, because splitting on
                // single spaces yields an empty word that is appended as-is with its trailing
                // space.
                fdfdoc.FDFSetValue("Official_Agency", ConvertCase(callenix922Report.OfficialAgencyName), false, true);

                fdfdoc.FDFSetValue("SSP_Name", callenix922Report.ServicePointName, false, true);


                // The inspection section starts here. For each carrier the field name is a prefix
                // letter plus a suffix, and the property is carrier_ plus a name. INSP comes from
                // FullGrade, FONL from FactorOnly, OCRO from OfficialCriteriaOnly, COMM from
                // OfficialCommercialInspectionService, STLK from WarehousemanSample, REIN from
                // Reinspection, SAMP from SampleOnly and STOW from StowageExminationOnly. Truck,
                // rail, barge and container each fill all eight.
                fdfdoc.FDFSetValue("TINSP", callenix922Report.InspectionReport.truck_FullGrade.ToString(), false, true);

                // Values in the truck, rail, barge, container and ship rows are written through
                // their own ToString with no rounding. Only the local and sacked rows further down
                // are rounded first.
                fdfdoc.FDFSetValue("TFONL", callenix922Report.InspectionReport.truck_FactorOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("TOCRO", callenix922Report.InspectionReport.truck_OfficialCriteriaOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("TCOMM", callenix922Report.InspectionReport.truck_OfficialCommercialInspectionService.ToString(), false, true);

                fdfdoc.FDFSetValue("TSTLK", callenix922Report.InspectionReport.truck_WarehousemanSample.ToString(), false, true);

                fdfdoc.FDFSetValue("TREIN", callenix922Report.InspectionReport.truck_Reinspection.ToString(), false, true);

                fdfdoc.FDFSetValue("TSAMP", callenix922Report.InspectionReport.truck_SampleOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("TSTOW", callenix922Report.InspectionReport.truck_StowageExminationOnly.ToString(), false, true);


                // Rail repeats the truck pattern with prefix R and the same eight suffixes,
                // reading the rail_ properties.
                fdfdoc.FDFSetValue("RINSP", callenix922Report.InspectionReport.rail_FullGrade.ToString(), false, true);

                fdfdoc.FDFSetValue("RFONL", callenix922Report.InspectionReport.rail_FactorOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("ROCRO", callenix922Report.InspectionReport.rail_OfficialCriteriaOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("RCOMM", callenix922Report.InspectionReport.rail_OfficialCommercialInspectionService.ToString(), false, true);

                fdfdoc.FDFSetValue("RSTLK", callenix922Report.InspectionReport.rail_WarehousemanSample.ToString(), false, true);

                fdfdoc.FDFSetValue("RREIN", callenix922Report.InspectionReport.rail_Reinspection.ToString(), false, true);

                fdfdoc.FDFSetValue("RSAMP", callenix922Report.InspectionReport.rail_SampleOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("RSTOW", callenix922Report.InspectionReport.rail_StowageExminationOnly.ToString(), false, true);


                // Barge uses prefix B and the same eight suffixes, reading the barge_ properties.
                fdfdoc.FDFSetValue("BINSP", callenix922Report.InspectionReport.barge_FullGrade.ToString(), false, true);

                fdfdoc.FDFSetValue("BFONL", callenix922Report.InspectionReport.barge_FactorOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("BOCRO", callenix922Report.InspectionReport.barge_OfficialCriteriaOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("BCOMM", callenix922Report.InspectionReport.barge_OfficialCommercialInspectionService.ToString(), false, true);

                fdfdoc.FDFSetValue("BSTLK", callenix922Report.InspectionReport.barge_WarehousemanSample.ToString(), false, true);

                fdfdoc.FDFSetValue("BREIN", callenix922Report.InspectionReport.barge_Reinspection.ToString(), false, true);

                fdfdoc.FDFSetValue("BSAMP", callenix922Report.InspectionReport.barge_SampleOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("BSTOW", callenix922Report.InspectionReport.barge_StowageExminationOnly.ToString(), false, true);


                // Ship has a single inspection field, the stowage one. No other ship column in
                // this section is set.
                fdfdoc.FDFSetValue("SSTOW", callenix922Report.InspectionReport.ship_StowageExminationOnly.ToString(), false, true);

                // Container uses prefix C with all eight suffixes, reading the container_
                // properties.
                fdfdoc.FDFSetValue("CINSP", callenix922Report.InspectionReport.container_FullGrade.ToString(), false, true);

                fdfdoc.FDFSetValue("CFONL", callenix922Report.InspectionReport.container_FactorOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("COCRO", callenix922Report.InspectionReport.container_OfficialCriteriaOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("CCOMM", callenix922Report.InspectionReport.container_OfficialCommercialInspectionService.ToString(), false, true);

                fdfdoc.FDFSetValue("CSTLK", callenix922Report.InspectionReport.container_WarehousemanSample.ToString(), false, true);

                fdfdoc.FDFSetValue("CREIN", callenix922Report.InspectionReport.container_Reinspection.ToString(), false, true);

                fdfdoc.FDFSetValue("CSAMP", callenix922Report.InspectionReport.container_SampleOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("CSTOW", callenix922Report.InspectionReport.container_StowageExminationOnly.ToString(), false, true);


                // Local values are rounded to a whole number before display. Math.Round with zero
                // digits rounds halves to the nearest even number, so 2.5 shows as "2", 3.5 as "4"
                // and 7.49 as "7". The result is cast to long so no decimal point or trailing ".0"
                // appears. The local row has seven fields and no STOW field.
                fdfdoc.FDFSetValue("LINSP", ((long)System.Math.Round(callenix922Report.InspectionReport.local_FullGrade, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("LFONL", ((long)System.Math.Round(callenix922Report.InspectionReport.local_FactorOnly, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("LOCRO", ((long)System.Math.Round(callenix922Report.InspectionReport.local_OfficialCriteriaOnly, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("LCOMM", ((long)System.Math.Round(callenix922Report.InspectionReport.local_OfficialCommercialInspectionService, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("LSTLK", ((long)System.Math.Round(callenix922Report.InspectionReport.local_WarehousemanSample, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("LREIN", ((long)System.Math.Round(callenix922Report.InspectionReport.local_Reinspection, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("LSAMP", ((long)System.Math.Round(callenix922Report.InspectionReport.local_SampleOnly, 0)).ToString(), false, true);



                // Sacked values get the same round-half-to-even and cast to long as the local row.
                // For example, 10.5 is written as "10" and 11.5 as "12". The field names use the
                // three-letter prefix SAC, and like local there are seven fields with no STOW.
                fdfdoc.FDFSetValue("SACINSP", ((long)System.Math.Round(callenix922Report.InspectionReport.sacked_FullGrade, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SACFONL", ((long)System.Math.Round(callenix922Report.InspectionReport.sacked_FactorOnly, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SACOCRO", ((long)System.Math.Round(callenix922Report.InspectionReport.sacked_OfficialCriteriaOnly, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SACCOMM", ((long)System.Math.Round(callenix922Report.InspectionReport.sacked_OfficialCommercialInspectionService, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SACSTLK", ((long)System.Math.Round(callenix922Report.InspectionReport.sacked_WarehousemanSample, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SACREIN", ((long)System.Math.Round(callenix922Report.InspectionReport.sacked_Reinspection, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SACSAMP", ((long)System.Math.Round(callenix922Report.InspectionReport.sacked_SampleOnly, 0)).ToString(), false, true);


                // The submitted row uses prefix SUB and has only five fields: INSP, FONL, OCRO,
                // COMM and REIN. Its values are written unrounded.
                fdfdoc.FDFSetValue("SUBINSP", callenix922Report.InspectionReport.submitted_FullGrade.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBFONL", callenix922Report.InspectionReport.submitted_FactorOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBOCRO", callenix922Report.InspectionReport.submitted_OfficialCriteriaOnly.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBCOMM", callenix922Report.InspectionReport.submitted_OfficialCommercialInspectionService.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBREIN", callenix922Report.InspectionReport.submitted_Reinspection.ToString(), false, true);




                // The official-criteria section starts here, with fifteen fields per carrier read
                // from OfficialCriteriaReport. Examples are AFLA from Aflatoxin, BYPR from
                // BarleyProtein, COIL from CornOil and SBCS from SoybeanCrackedSeedcoats. Seven
                // carriers are filled, with prefixes T, R, B, C, L, SAC and SUB. This section has
                // no ship row.
                fdfdoc.FDFSetValue("TAFLA", callenix922Report.OfficialCriteriaReport.truck_Aflatoxin.ToString(), false, true);

                fdfdoc.FDFSetValue("TBYPR", callenix922Report.OfficialCriteriaReport.truck_BarleyProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("TCOIL", callenix922Report.OfficialCriteriaReport.truck_CornOil.ToString(), false, true);

                fdfdoc.FDFSetValue("TCPRO", callenix922Report.OfficialCriteriaReport.truck_CornProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("TCSTA", callenix922Report.OfficialCriteriaReport.truck_CornStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("TCPOS", callenix922Report.OfficialCriteriaReport.truck_CornProteinOilStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("TCPOW", callenix922Report.OfficialCriteriaReport.truck_CornPresenceOfWaxy.ToString(), false, true);

                fdfdoc.FDFSetValue("TSTCR", callenix922Report.OfficialCriteriaReport.truck_CornStressCracked.ToString(), false, true);

                fdfdoc.FDFSetValue("TDEOX", callenix922Report.OfficialCriteriaReport.truck_Deoxynivalenol.ToString(), false, true);

                fdfdoc.FDFSetValue("TFUMO", callenix922Report.OfficialCriteriaReport.truck_Fumonisin.ToString(), false, true);

                fdfdoc.FDFSetValue("TOSIZ", callenix922Report.OfficialCriteriaReport.truck_OatsSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("TSBOI", callenix922Report.OfficialCriteriaReport.truck_SoybeanOil.ToString(), false, true);

                fdfdoc.FDFSetValue("TSBPR", callenix922Report.OfficialCriteriaReport.truck_SoybeanProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("TSCOP", callenix922Report.OfficialCriteriaReport.truck_SoybeanOilProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("TSBCS", callenix922Report.OfficialCriteriaReport.truck_SoybeanCrackedSeedcoats.ToString(), false, true);



                // Rail criteria use prefix R with the same fifteen suffixes as truck, in the same
                // order.
                fdfdoc.FDFSetValue("RAFLA", callenix922Report.OfficialCriteriaReport.rail_Aflatoxin.ToString(), false, true);

                fdfdoc.FDFSetValue("RBYPR", callenix922Report.OfficialCriteriaReport.rail_BarleyProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("RCOIL", callenix922Report.OfficialCriteriaReport.rail_CornOil.ToString(), false, true);

                fdfdoc.FDFSetValue("RCPRO", callenix922Report.OfficialCriteriaReport.rail_CornProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("RCSTA", callenix922Report.OfficialCriteriaReport.rail_CornStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("RCPOS", callenix922Report.OfficialCriteriaReport.rail_CornProteinOilStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("RCPOW", callenix922Report.OfficialCriteriaReport.rail_CornPresenceOfWaxy.ToString(), false, true);

                fdfdoc.FDFSetValue("RSTCR", callenix922Report.OfficialCriteriaReport.rail_CornStressCracked.ToString(), false, true);

                fdfdoc.FDFSetValue("RDEOX", callenix922Report.OfficialCriteriaReport.rail_Deoxynivalenol.ToString(), false, true);

                fdfdoc.FDFSetValue("RFUMO", callenix922Report.OfficialCriteriaReport.rail_Fumonisin.ToString(), false, true);

                fdfdoc.FDFSetValue("ROSIZ", callenix922Report.OfficialCriteriaReport.rail_OatsSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("RSBOI", callenix922Report.OfficialCriteriaReport.rail_SoybeanOil.ToString(), false, true);

                fdfdoc.FDFSetValue("RSBPR", callenix922Report.OfficialCriteriaReport.rail_SoybeanProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("RSCOP", callenix922Report.OfficialCriteriaReport.rail_SoybeanOilProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("RSBCS", callenix922Report.OfficialCriteriaReport.rail_SoybeanCrackedSeedcoats.ToString(), false, true);



                // Barge criteria use prefix B with the same fifteen suffixes.
                fdfdoc.FDFSetValue("BAFLA", callenix922Report.OfficialCriteriaReport.barge_Aflatoxin.ToString(), false, true);

                fdfdoc.FDFSetValue("BBYPR", callenix922Report.OfficialCriteriaReport.barge_BarleyProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("BCOIL", callenix922Report.OfficialCriteriaReport.barge_CornOil.ToString(), false, true);

                fdfdoc.FDFSetValue("BCPRO", callenix922Report.OfficialCriteriaReport.barge_CornProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("BCSTA", callenix922Report.OfficialCriteriaReport.barge_CornStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("BCPOS", callenix922Report.OfficialCriteriaReport.barge_CornProteinOilStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("BCPOW", callenix922Report.OfficialCriteriaReport.barge_CornPresenceOfWaxy.ToString(), false, true);

                fdfdoc.FDFSetValue("BSTCR", callenix922Report.OfficialCriteriaReport.barge_CornStressCracked.ToString(), false, true);

                fdfdoc.FDFSetValue("BDEOX", callenix922Report.OfficialCriteriaReport.barge_Deoxynivalenol.ToString(), false, true);

                fdfdoc.FDFSetValue("BFUMO", callenix922Report.OfficialCriteriaReport.barge_Fumonisin.ToString(), false, true);

                fdfdoc.FDFSetValue("BOSIZ", callenix922Report.OfficialCriteriaReport.barge_OatsSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("BSBOI", callenix922Report.OfficialCriteriaReport.barge_SoybeanOil.ToString(), false, true);

                fdfdoc.FDFSetValue("BSBPR", callenix922Report.OfficialCriteriaReport.barge_SoybeanProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("BSCOP", callenix922Report.OfficialCriteriaReport.barge_SoybeanOilProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("BSBCS", callenix922Report.OfficialCriteriaReport.barge_SoybeanCrackedSeedcoats.ToString(), false, true);


                // Container criteria use prefix C with the same fifteen suffixes.
                fdfdoc.FDFSetValue("CAFLA", callenix922Report.OfficialCriteriaReport.container_Aflatoxin.ToString(), false, true);

                fdfdoc.FDFSetValue("CBYPR", callenix922Report.OfficialCriteriaReport.container_BarleyProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("CCOIL", callenix922Report.OfficialCriteriaReport.container_CornOil.ToString(), false, true);

                fdfdoc.FDFSetValue("CCPRO", callenix922Report.OfficialCriteriaReport.container_CornProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("CCSTA", callenix922Report.OfficialCriteriaReport.container_CornStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("CCPOS", callenix922Report.OfficialCriteriaReport.container_CornProteinOilStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("CCPOW", callenix922Report.OfficialCriteriaReport.container_CornPresenceOfWaxy.ToString(), false, true);

                fdfdoc.FDFSetValue("CSTCR", callenix922Report.OfficialCriteriaReport.container_CornStressCracked.ToString(), false, true);

                fdfdoc.FDFSetValue("CDEOX", callenix922Report.OfficialCriteriaReport.container_Deoxynivalenol.ToString(), false, true);

                fdfdoc.FDFSetValue("CFUMO", callenix922Report.OfficialCriteriaReport.container_Fumonisin.ToString(), false, true);

                fdfdoc.FDFSetValue("COSIZ", callenix922Report.OfficialCriteriaReport.container_OatsSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("CSBOI", callenix922Report.OfficialCriteriaReport.container_SoybeanOil.ToString(), false, true);

                fdfdoc.FDFSetValue("CSBPR", callenix922Report.OfficialCriteriaReport.container_SoybeanProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("CSCOP", callenix922Report.OfficialCriteriaReport.container_SoybeanOilProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("CSBCS", callenix922Report.OfficialCriteriaReport.container_SoybeanCrackedSeedcoats.ToString(), false, true);



                // Unlike the local row of the inspection section, the local criteria values are
                // written with plain ToString and not rounded. Any fractional part they carry
                // appears on the form as formatted by the current culture.
                fdfdoc.FDFSetValue("LAFLA", callenix922Report.OfficialCriteriaReport.local_Aflatoxin.ToString(), false, true);

                fdfdoc.FDFSetValue("LBYPR", callenix922Report.OfficialCriteriaReport.local_BarleyProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("LCOIL", callenix922Report.OfficialCriteriaReport.local_CornOil.ToString(), false, true);

                fdfdoc.FDFSetValue("LCPRO", callenix922Report.OfficialCriteriaReport.local_CornProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("LCSTA", callenix922Report.OfficialCriteriaReport.local_CornStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("LCPOS", callenix922Report.OfficialCriteriaReport.local_CornProteinOilStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("LCPOW", callenix922Report.OfficialCriteriaReport.local_CornPresenceOfWaxy.ToString(), false, true);

                fdfdoc.FDFSetValue("LSTCR", callenix922Report.OfficialCriteriaReport.local_CornStressCracked.ToString(), false, true);

                fdfdoc.FDFSetValue("LDEOX", callenix922Report.OfficialCriteriaReport.local_Deoxynivalenol.ToString(), false, true);

                fdfdoc.FDFSetValue("LFUMO", callenix922Report.OfficialCriteriaReport.local_Fumonisin.ToString(), false, true);

                fdfdoc.FDFSetValue("LOSIZ", callenix922Report.OfficialCriteriaReport.local_OatsSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("LSBOI", callenix922Report.OfficialCriteriaReport.local_SoybeanOil.ToString(), false, true);

                fdfdoc.FDFSetValue("LSBPR", callenix922Report.OfficialCriteriaReport.local_SoybeanProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("LSCOP", callenix922Report.OfficialCriteriaReport.local_SoybeanOilProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("LSBCS", callenix922Report.OfficialCriteriaReport.local_SoybeanCrackedSeedcoats.ToString(), false, true);




                // Sacked criteria use prefix SAC and, like local here, are written unrounded.
                fdfdoc.FDFSetValue("SACAFLA", callenix922Report.OfficialCriteriaReport.sacked_Aflatoxin.ToString(), false, true);

                fdfdoc.FDFSetValue("SACBYPR", callenix922Report.OfficialCriteriaReport.sacked_BarleyProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("SACCOIL", callenix922Report.OfficialCriteriaReport.sacked_CornOil.ToString(), false, true);

                fdfdoc.FDFSetValue("SACCPRO", callenix922Report.OfficialCriteriaReport.sacked_CornProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("SACCSTA", callenix922Report.OfficialCriteriaReport.sacked_CornStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("SACCPOS", callenix922Report.OfficialCriteriaReport.sacked_CornProteinOilStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("SACCPOW", callenix922Report.OfficialCriteriaReport.sacked_CornPresenceOfWaxy.ToString(), false, true);

                fdfdoc.FDFSetValue("SACSTCR", callenix922Report.OfficialCriteriaReport.sacked_CornStressCracked.ToString(), false, true);

                fdfdoc.FDFSetValue("SACDEOX", callenix922Report.OfficialCriteriaReport.sacked_Deoxynivalenol.ToString(), false, true);

                fdfdoc.FDFSetValue("SACFUMO", callenix922Report.OfficialCriteriaReport.sacked_Fumonisin.ToString(), false, true);

                fdfdoc.FDFSetValue("SACOSIZ", callenix922Report.OfficialCriteriaReport.sacked_OatsSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("SACSBOI", callenix922Report.OfficialCriteriaReport.sacked_SoybeanOil.ToString(), false, true);

                fdfdoc.FDFSetValue("SACSBPR", callenix922Report.OfficialCriteriaReport.sacked_SoybeanProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("SACSCOP", callenix922Report.OfficialCriteriaReport.sacked_SoybeanOilProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("SACSBCS", callenix922Report.OfficialCriteriaReport.sacked_SoybeanCrackedSeedcoats.ToString(), false, true);


                // Submitted criteria use prefix SUB and, unlike the submitted inspection row, fill
                // all fifteen criteria fields.
                fdfdoc.FDFSetValue("SUBAFLA", callenix922Report.OfficialCriteriaReport.submitted_Aflatoxin.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBBYPR", callenix922Report.OfficialCriteriaReport.submitted_BarleyProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBCOIL", callenix922Report.OfficialCriteriaReport.submitted_CornOil.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBCPRO", callenix922Report.OfficialCriteriaReport.submitted_CornProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBCSTA", callenix922Report.OfficialCriteriaReport.submitted_CornStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBCPOS", callenix922Report.OfficialCriteriaReport.submitted_CornProteinOilStarch.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBCPOW", callenix922Report.OfficialCriteriaReport.submitted_CornPresenceOfWaxy.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBSTCR", callenix922Report.OfficialCriteriaReport.submitted_CornStressCracked.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBDEOX", callenix922Report.OfficialCriteriaReport.submitted_Deoxynivalenol.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBFUMO", callenix922Report.OfficialCriteriaReport.submitted_Fumonisin.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBOSIZ", callenix922Report.OfficialCriteriaReport.submitted_OatsSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBSBOI", callenix922Report.OfficialCriteriaReport.submitted_SoybeanOil.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBSBPR", callenix922Report.OfficialCriteriaReport.submitted_SoybeanProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBSCOP", callenix922Report.OfficialCriteriaReport.submitted_SoybeanOilProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("SUBSBCS", callenix922Report.OfficialCriteriaReport.submitted_SoybeanCrackedSeedcoats.ToString(), false, true);


                // Name and Date come from the report root, not from a section. They are passed as
                // given, without ToString or rounding.
                fdfdoc.FDFSetValue("Name", callenix922Report.Name, false, true);

                fdfdoc.FDFSetValue("Date", callenix922Report.Date, false, true);


                //page 3

                fdfdoc.FDFSetValue("TK_Hilum", callenix922Report.OfficialCriteriaReport.truck_SoybeanHilumPurity.ToString(), false, true);

                // These criteria fields use a different naming scheme from the earlier criteria: a
                // carrier tag, an underscore and a descriptive name. The tags are TK, RR, B, Con,
                // Loc, Sac and Sub. Each tag gets ten fields, from Hilum to Zear, all read from
                // OfficialCriteriaReport. This block has no ship row, and none of its values are
                // rounded.
                fdfdoc.FDFSetValue("TK_Soy_Seed_Count", callenix922Report.OfficialCriteriaReport.truck_SoybeanSeedCount.ToString(), false, true);

                fdfdoc.FDFSetValue("TK_Soy_Sizing", callenix922Report.OfficialCriteriaReport.truck_SoybeanSeedSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("TK_Soy_Shrv", callenix922Report.OfficialCriteriaReport.truck_SoybeanShriveledWrinkled.ToString(), false, true);

                fdfdoc.FDFSetValue("TK_Starlink", callenix922Report.OfficialCriteriaReport.truck_Starlink.ToString(), false, true);

                fdfdoc.FDFSetValue("TK_Sun_Oil", callenix922Report.OfficialCriteriaReport.truck_SunflowerOil.ToString(), false, true);

                fdfdoc.FDFSetValue("TK_WetG", callenix922Report.OfficialCriteriaReport.truck_WetGluten.ToString(), false, true);

                fdfdoc.FDFSetValue("TK_Wht_Hardness", callenix922Report.OfficialCriteriaReport.truck_WheatHardness.ToString(), false, true);

                fdfdoc.FDFSetValue("TK_Wht_Pro", callenix922Report.OfficialCriteriaReport.truck_WheatProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("TK_Zear", callenix922Report.OfficialCriteriaReport.truck_Zearalenone.ToString(), false, true);




                // Rail uses the tag RR here, not the single letter R used for rail in the earlier
                // criteria fields.
                fdfdoc.FDFSetValue("RR_Hilum", callenix922Report.OfficialCriteriaReport.rail_SoybeanHilumPurity.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_Soy_Seed_Count", callenix922Report.OfficialCriteriaReport.rail_SoybeanSeedCount.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_Soy_Sizing", callenix922Report.OfficialCriteriaReport.rail_SoybeanSeedSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_Soy_Shrv", callenix922Report.OfficialCriteriaReport.rail_SoybeanShriveledWrinkled.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_Starlink", callenix922Report.OfficialCriteriaReport.rail_Starlink.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_Sun_Oil", callenix922Report.OfficialCriteriaReport.rail_SunflowerOil.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_WetG", callenix922Report.OfficialCriteriaReport.rail_WetGluten.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_Wht_Hardness", callenix922Report.OfficialCriteriaReport.rail_WheatHardness.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_Wht_Pro", callenix922Report.OfficialCriteriaReport.rail_WheatProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("RR_Zear", callenix922Report.OfficialCriteriaReport.rail_Zearalenone.ToString(), false, true);



                fdfdoc.FDFSetValue("B_Hilum", callenix922Report.OfficialCriteriaReport.barge_SoybeanHilumPurity.ToString(), false, true);

                fdfdoc.FDFSetValue("B_Soy_Seed_Count", callenix922Report.OfficialCriteriaReport.barge_SoybeanSeedCount.ToString(), false, true);

                fdfdoc.FDFSetValue("B_Soy_Sizing", callenix922Report.OfficialCriteriaReport.barge_SoybeanSeedSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("B_Soy_Shrv", callenix922Report.OfficialCriteriaReport.barge_SoybeanShriveledWrinkled.ToString(), false, true);

                fdfdoc.FDFSetValue("B_Starlink", callenix922Report.OfficialCriteriaReport.barge_Starlink.ToString(), false, true);

                fdfdoc.FDFSetValue("B_Sun_Oil", callenix922Report.OfficialCriteriaReport.barge_SunflowerOil.ToString(), false, true);

                fdfdoc.FDFSetValue("B_WetG", callenix922Report.OfficialCriteriaReport.barge_WetGluten.ToString(), false, true);

                fdfdoc.FDFSetValue("B_Wht_Hardness", callenix922Report.OfficialCriteriaReport.barge_WheatHardness.ToString(), false, true);

                fdfdoc.FDFSetValue("B_Wht_Pro", callenix922Report.OfficialCriteriaReport.barge_WheatProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("B_Zear", callenix922Report.OfficialCriteriaReport.barge_Zearalenone.ToString(), false, true);



                // Container uses the tag Con here, and the local and sacked blocks below use Loc
                // and Sac.
                fdfdoc.FDFSetValue("Con_Hilum", callenix922Report.OfficialCriteriaReport.container_SoybeanHilumPurity.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_Soy_Seed_Count", callenix922Report.OfficialCriteriaReport.container_SoybeanSeedCount.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_Soy_Sizing", callenix922Report.OfficialCriteriaReport.container_SoybeanSeedSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_Soy_Shrv", callenix922Report.OfficialCriteriaReport.container_SoybeanShriveledWrinkled.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_Starlink", callenix922Report.OfficialCriteriaReport.container_Starlink.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_Sun_Oil", callenix922Report.OfficialCriteriaReport.container_SunflowerOil.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_WetG", callenix922Report.OfficialCriteriaReport.container_WetGluten.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_Wht_Hardness", callenix922Report.OfficialCriteriaReport.container_WheatHardness.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_Wht_Pro", callenix922Report.OfficialCriteriaReport.container_WheatProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("Con_Zear", callenix922Report.OfficialCriteriaReport.container_Zearalenone.ToString(), false, true);



                fdfdoc.FDFSetValue("Loc_Hilum", callenix922Report.OfficialCriteriaReport.local_SoybeanHilumPurity.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_Soy_Seed_Count", callenix922Report.OfficialCriteriaReport.local_SoybeanSeedCount.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_Soy_Sizing", callenix922Report.OfficialCriteriaReport.local_SoybeanSeedSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_Soy_Shrv", callenix922Report.OfficialCriteriaReport.local_SoybeanShriveledWrinkled.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_Starlink", callenix922Report.OfficialCriteriaReport.local_Starlink.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_Sun_Oil", callenix922Report.OfficialCriteriaReport.local_SunflowerOil.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_WetG", callenix922Report.OfficialCriteriaReport.local_WetGluten.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_Wht_Hardness", callenix922Report.OfficialCriteriaReport.local_WheatHardness.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_Wht_Pro", callenix922Report.OfficialCriteriaReport.local_WheatProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("Loc_Zear", callenix922Report.OfficialCriteriaReport.local_Zearalenone.ToString(), false, true);



                fdfdoc.FDFSetValue("Sac_Hilum", callenix922Report.OfficialCriteriaReport.sacked_SoybeanHilumPurity.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_Soy_Seed_Count", callenix922Report.OfficialCriteriaReport.sacked_SoybeanSeedCount.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_Soy_Sizing", callenix922Report.OfficialCriteriaReport.sacked_SoybeanSeedSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_Soy_Shrv", callenix922Report.OfficialCriteriaReport.sacked_SoybeanShriveledWrinkled.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_Starlink", callenix922Report.OfficialCriteriaReport.sacked_Starlink.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_Sun_Oil", callenix922Report.OfficialCriteriaReport.sacked_SunflowerOil.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_WetG", callenix922Report.OfficialCriteriaReport.sacked_WetGluten.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_Wht_Hardness", callenix922Report.OfficialCriteriaReport.sacked_WheatHardness.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_Wht_Pro", callenix922Report.OfficialCriteriaReport.sacked_WheatProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("Sac_Zear", callenix922Report.OfficialCriteriaReport.sacked_Zearalenone.ToString(), false, true);



                fdfdoc.FDFSetValue("Sub_Hilum", callenix922Report.OfficialCriteriaReport.submitted_SoybeanHilumPurity.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_Soy_Seed_Count", callenix922Report.OfficialCriteriaReport.submitted_SoybeanSeedCount.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_Soy_Sizing", callenix922Report.OfficialCriteriaReport.submitted_SoybeanSeedSizing.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_Soy_Shrv", callenix922Report.OfficialCriteriaReport.submitted_SoybeanShriveledWrinkled.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_Starlink", callenix922Report.OfficialCriteriaReport.submitted_Starlink.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_Sun_Oil", callenix922Report.OfficialCriteriaReport.submitted_SunflowerOil.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_WetG", callenix922Report.OfficialCriteriaReport.submitted_WetGluten.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_Wht_Hardness", callenix922Report.OfficialCriteriaReport.submitted_WheatHardness.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_Wht_Pro", callenix922Report.OfficialCriteriaReport.submitted_WheatProtein.ToString(), false, true);

                fdfdoc.FDFSetValue("Sub_Zear", callenix922Report.OfficialCriteriaReport.submitted_Zearalenone.ToString(), false, true);


                //page 4

                fdfdoc.FDFSetValue("T-XINB", callenix922Report.WeighingReport.truck_ClassX_Inbound.ToString(), false, true);
                // The weighing section names fields as a carrier letter, a hyphen, X or Y for the
                // ClassX/ClassY properties, then INB, OUT, EXP or OTH for Inbound, Outbound,
                // Export or Other. Truck fills five: X inbound, outbound and export, and Y inbound
                // and outbound. There is no Y export and no Other.
                fdfdoc.FDFSetValue("T-XOUT", callenix922Report.WeighingReport.truck_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("T-XEXP", callenix922Report.WeighingReport.truck_ClassX_Export.ToString(), false, true);
                fdfdoc.FDFSetValue("T-YINB", callenix922Report.WeighingReport.truck_ClassY_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("T-YOUT", callenix922Report.WeighingReport.truck_ClassY_Outbound.ToString(), false, true);

                // Rail, barge and container follow the same five-field pattern as truck in this
                // section.
                fdfdoc.FDFSetValue("R-XINB", callenix922Report.WeighingReport.rail_ClassX_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("R-XOUT", callenix922Report.WeighingReport.rail_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("R-XEXP", callenix922Report.WeighingReport.rail_ClassX_Export.ToString(), false, true);
                fdfdoc.FDFSetValue("R-YINB", callenix922Report.WeighingReport.rail_ClassY_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("R-YOUT", callenix922Report.WeighingReport.rail_ClassY_Outbound.ToString(), false, true);

                fdfdoc.FDFSetValue("B-XINB", callenix922Report.WeighingReport.barge_ClassX_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("B-XOUT", callenix922Report.WeighingReport.barge_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("B-XEXP", callenix922Report.WeighingReport.barge_ClassX_Export.ToString(), false, true);
                fdfdoc.FDFSetValue("B-YINB", callenix922Report.WeighingReport.barge_ClassY_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("B-YOUT", callenix922Report.WeighingReport.barge_ClassY_Outbound.ToString(), false, true);

                // Ship fills only three weighing fields: X outbound, X export and Y outbound. Ship
                // has no inbound fields.
                fdfdoc.FDFSetValue("S-XOUT", callenix922Report.WeighingReport.ship_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("S-XEXP", callenix922Report.WeighingReport.ship_ClassX_Export.ToString(), false, true);
                fdfdoc.FDFSetValue("S-YOUT", callenix922Report.WeighingReport.ship_ClassY_Outbound.ToString(), false, true);

                fdfdoc.FDFSetValue("C-XINB", callenix922Report.WeighingReport.container_ClassX_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("C-XOUT", callenix922Report.WeighingReport.container_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("C-XEXP", callenix922Report.WeighingReport.container_ClassX_Export.ToString(), false, true);
                fdfdoc.FDFSetValue("C-YINB", callenix922Report.WeighingReport.container_ClassY_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("C-YOUT", callenix922Report.WeighingReport.container_ClassY_Outbound.ToString(), false, true);

                // Local has only the two Other fields in this section. They are rounded
                // half-to-even and cast to long like the local inspection values, so 4.5 becomes
                // "4".
                fdfdoc.FDFSetValue("L-XOTH", ((long)System.Math.Round(callenix922Report.WeighingReport.local_ClassX_Other, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("L-YOTH", ((long)System.Math.Round(callenix922Report.WeighingReport.local_ClassY_Other, 0)).ToString(), false, true);

                // The sacked block uses the prefix SAC plus a hyphen and fills seven fields. X has
                // Inbound, Outbound, Export and Other; Y has Inbound, Outbound and Other. All
                // seven are rounded to whole numbers.
                fdfdoc.FDFSetValue("SAC-XINB", ((long)System.Math.Round(callenix922Report.WeighingReport.sacked_ClassX_Inbound, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-XOUT", ((long)System.Math.Round(callenix922Report.WeighingReport.sacked_ClassX_Outbound, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-XEXP", ((long)System.Math.Round(callenix922Report.WeighingReport.sacked_ClassX_Export, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-XOTH", ((long)System.Math.Round(callenix922Report.WeighingReport.sacked_ClassX_Other, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SAC-YINB", ((long)System.Math.Round(callenix922Report.WeighingReport.sacked_ClassY_Inbound, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-YOUT", ((long)System.Math.Round(callenix922Report.WeighingReport.sacked_ClassY_Outbound, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-YOTH", ((long)System.Math.Round(callenix922Report.WeighingReport.sacked_ClassY_Other, 0)).ToString(), false, true);




                //page 5

                fdfdoc.FDFSetValue("T-XINBO", callenix922Report.WeighingOnlyReport.truck_ClassX_Inbound.ToString(), false, true);
                // The weighing-only section reads WeighingOnlyReport and reuses the weighing field
                // names with a trailing O, such as T-XINBO. A name missing that trailing O would
                // write into the weighing section's field instead.
                fdfdoc.FDFSetValue("T-XOUTO", callenix922Report.WeighingOnlyReport.truck_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("T-XEXPO", callenix922Report.WeighingOnlyReport.truck_ClassX_Export.ToString(), false, true);
                fdfdoc.FDFSetValue("T-YINBO", callenix922Report.WeighingOnlyReport.truck_ClassY_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("T-YOUTO", callenix922Report.WeighingOnlyReport.truck_ClassY_Outbound.ToString(), false, true);

                fdfdoc.FDFSetValue("R-XINBO", callenix922Report.WeighingOnlyReport.rail_ClassX_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("R-XOUTO", callenix922Report.WeighingOnlyReport.rail_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("R-XEXPO", callenix922Report.WeighingOnlyReport.rail_ClassX_Export.ToString(), false, true);
                // Rail here fills an X Other field (R-XOTHO). The weighing section has no rail
                // Other field, so rail has six fields in this section rather than five.
                fdfdoc.FDFSetValue("R-XOTHO", callenix922Report.WeighingOnlyReport.rail_ClassX_Other.ToString(), false, true);
                fdfdoc.FDFSetValue("R-YINBO", callenix922Report.WeighingOnlyReport.rail_ClassY_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("R-YOUTO", callenix922Report.WeighingOnlyReport.rail_ClassY_Outbound.ToString(), false, true);

                fdfdoc.FDFSetValue("B-XINBO", callenix922Report.WeighingOnlyReport.barge_ClassX_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("B-XOUTO", callenix922Report.WeighingOnlyReport.barge_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("B-XEXPO", callenix922Report.WeighingOnlyReport.barge_ClassX_Export.ToString(), false, true);
                fdfdoc.FDFSetValue("B-YINBO", callenix922Report.WeighingOnlyReport.barge_ClassY_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("B-YOUTO", callenix922Report.WeighingOnlyReport.barge_ClassY_Outbound.ToString(), false, true);

                // Ship again fills only X outbound, X export and Y outbound, now with the O
                // suffix.
                fdfdoc.FDFSetValue("S-XOUTO", callenix922Report.WeighingOnlyReport.ship_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("S-XEXPO", callenix922Report.WeighingOnlyReport.ship_ClassX_Export.ToString(), false, true);
                fdfdoc.FDFSetValue("S-YOUTO", callenix922Report.WeighingOnlyReport.ship_ClassY_Outbound.ToString(), false, true);

                fdfdoc.FDFSetValue("C-XINBO", callenix922Report.WeighingOnlyReport.container_ClassX_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("C-XOUTO", callenix922Report.WeighingOnlyReport.container_ClassX_Outbound.ToString(), false, true);
                fdfdoc.FDFSetValue("C-XEXPO", callenix922Report.WeighingOnlyReport.container_ClassX_Export.ToString(), false, true);
                // Container also gains an X Other field here, which the weighing section lacks.
                fdfdoc.FDFSetValue("C-XOTHO", callenix922Report.WeighingOnlyReport.container_ClassX_Other.ToString(), false, true);
                fdfdoc.FDFSetValue("C-YINBO", callenix922Report.WeighingOnlyReport.container_ClassY_Inbound.ToString(), false, true);
                fdfdoc.FDFSetValue("C-YOUTO", callenix922Report.WeighingOnlyReport.container_ClassY_Outbound.ToString(), false, true);

                // Local and sacked weighing-only values are rounded half-to-even to whole numbers,
                // as in the weighing section. For example, 2.5 shows as "2" and 3.5 as "4".
                fdfdoc.FDFSetValue("L-XOTHO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.local_ClassX_Other, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("L-YOTHO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.local_ClassY_Other, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SAC-XINBO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.sacked_ClassX_Inbound, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-XOUTO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.sacked_ClassX_Outbound, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-XEXPO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.sacked_ClassX_Export, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-XOTHO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.sacked_ClassX_Other, 0)).ToString(), false, true);

                fdfdoc.FDFSetValue("SAC-YINBO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.sacked_ClassY_Inbound, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-YOUTO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.sacked_ClassY_Outbound, 0)).ToString(), false, true);
                fdfdoc.FDFSetValue("SAC-YOTHO", ((long)System.Math.Round(callenix922Report.WeighingOnlyReport.sacked_ClassY_Other, 0)).ToString(), false, true);
            }
            catch (Exception)
            {
                // The document is closed before the exception leaves, so a failed fill does not
                // leave it open. No merge happens, and the output file stays empty.
                fdfdoc.FDFClose();
                // A bare throw rethrows the original exception with its stack trace intact, so the
                // caller sees where the failing property read or field call occurred.
                throw;
            }


            // This writes the filled template into the temporary file, replacing the empty file
            // created above. It runs only when every field was set.
            fdfdoc.PDFMergeFDF2File(filename, Path.Combine(templateFolder, "CALLENIX922.pdf"), false, "");


            // This close runs only after a successful merge. If the merge itself throws, the
            // exception leaves the method before this line, because the merge sits outside the try
            // block.
            fdfdoc.FDFClose();
        }//end public void Create922Report(CALLENIX922Report callenix922Report);


        #region "HelperMethods"

        /// <summary>
        /// 
        /// This function is used to properly case the string (of the given case):
        /// All Words in the given phrase first character will be in upper case and the rest will be converted in lower
        /// </summary>
        /// <param name="phrase"></param>
        private string ConvertCase(string phrase)
        {
            //Split the phrase into individual word
            string[] strArray = phrase.Split(' ');

            //Use a string builder to store the properly-cased phrase
            System.Text.StringBuilder builder = new System.Text.StringBuilder();

            //Loop through each word in the phrase
            foreach (string word in strArray)
            {
                //Convert the word into a character array
                char[] cs = word.ToCharArray();

                //if the character array contains at least one character
                if (cs.Length > 0)
                {
                    //loop through the character array
                    for (int i = 0; i < cs.Length; i++)
                    {
                        //If this is the first character of the array, make sure its uppercased
                        if (i == 0)
                        {
                            // Each word is split on single spaces only. Its first character is
                            // uppercased by making a one-character string, calling ToUpper with
                            // the current culture, and taking its first character back. For
                            // example, "gRAIN" starts as 'g' and becomes 'G'. Because ToUpper
                            // follows the current culture, the result for letters such as 'i' can
                            // differ between cultures.
                            cs[0] = (new string(cs[0], 1)).ToUpper().ToCharArray()[0];
                        }
                        else
                        //for all other characters, convert to lowercase
                        {
                            // Every later character is lowercased the same way. So "gRAIN" becomes
                            // "Grain" and an all-capitals "ABC" becomes "Abc". Hyphens and
                            // apostrophes do not start a new word, so "GRAIN-FEED" becomes
                            // "Grain-feed". A null phrase makes the Split call throw, and an empty
                            // phrase returns an empty string.
                            cs[i] = (new string(cs[i], 1)).ToLower().ToCharArray()[0];
                        }
                    }
                }
                //Add the newly cased word to the string buildr, along with a space
                builder.Append(new string(cs) + " ");
            }

            //return the properly cased phrase
            return builder.ToString().Trim();
        }//end private string ConvertCase(string phrase);
        #endregion




    }//end public class CALLENIX922_PDF
}//end namespace PDFCreation
