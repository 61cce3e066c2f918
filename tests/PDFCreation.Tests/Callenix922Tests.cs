/*
 * Builds a 922 report PDF and reads its form fields back. One test fills every section of the
 * report; the other leaves out the agency name, which makes Create922Report throw to the caller
 * and leaves the output file empty. Each created file is registered with DeleteAfter so it is
 * removed when the test is disposed.
 */
using System;
using System.IO;
using System.Linq;
using POCO_Entities.CALLENIX922Report;
using PDFCreation;
using Xunit;

[EnUs]
public class Callenix922Tests : PdfTest
{
    private string Create(CALLENIX922Report report)
    {
        var pdf = new CALLENIX922_PDF(Templates);
        pdf.Create922Report(report);
        DeleteAfter(pdf.filename);
        return pdf.filename;
    }

    [Fact]
    public void ReportFillsHeaderAndCountsAndRoundsLocalAndSackedValuesHalfToEven()
    {
        var report = new CALLENIX922Report
        {
            MonthYear = "03/2024", ServicePointCode = "SP12", FieldOfficeName = "Minot", ServicePointName = "Minot Elevator",
            OfficialAgencyName = "NORTH  DAKOTA grain o'BRIEN", Name = "Pat Grader", Date = "04/01/2024",
            InspectionReport = new InspectionReport
            {
                truck_FullGrade = 7, rail_FactorOnly = 12, submitted_FullGrade = 4,
                local_FullGrade = 2.5m, local_FactorOnly = 3.5m, local_SampleOnly = 2.6m, sacked_FullGrade = 0.5m,
            },
            OfficialCriteriaReport = new OfficialCriteriaReport { truck_Aflatoxin = 3, submitted_Zearalenone = 5 },
            WeighingReport = new WeighingReport { truck_ClassX_Inbound = 9, local_ClassX_Other = 1.5m },
            WeighingOnlyReport = new WeighingOnlyReport { sacked_ClassY_Other = 2.5m },
        };

        string file = Create(report);

        Assert.StartsWith("TEMPFILENAME_", Path.GetFileName(file));
        var fields = Fields(file);
        Assert.Equal(300, fields.Count);
        Assert.Equal("03/2024", fields["MOYR"]);
        Assert.Equal("SP12", fields["SSPCode"]);
        Assert.Equal("Minot", fields["Field Office"]);
        // The agency name is re-cased word by word: each word gets a capital first letter and
        // lower-case letters after it, and the double space is kept.
        Assert.Equal("North  Dakota Grain O'brien", fields["Official_Agency"]);
        Assert.Equal("Minot Elevator", fields["SSP_Name"]);
        // BINSP is never set in the report, so it prints as 0.
        Assert.Equal(new[] { "7", "12", "4", "0" }, new[] { "TINSP", "RFONL", "SUBINSP", "BINSP" }.Select(f => fields[f]));
        // Decimal counts round half to even: 2.5 gives 2, 3.5 gives 4, 2.6 gives 3 and 0.5 gives
        // 0; below, 1.5 gives 2 and 2.5 gives 2.
        Assert.Equal(new[] { "2", "4", "3", "0" }, new[] { "LINSP", "LFONL", "LSAMP", "SACINSP" }.Select(f => fields[f]));
        Assert.Equal(new[] { "3", "5" }, new[] { "TAFLA", "Sub_Zear" }.Select(f => fields[f]));
        Assert.Equal(new[] { "9", "2", "2" }, new[] { "T-XINB", "L-XOTH", "SAC-YOTHO" }.Select(f => fields[f]));
        Assert.Equal("Pat Grader", fields["Name"]);
        Assert.Equal("04/01/2024", fields["Date"]);
    }

    [Fact]
    public void FailureGoesToTheCallerAndNothingIsMerged()
    {
        // no agency name: re-casing it fails, after the first three fields
        var report = new CALLENIX922Report { MonthYear = "03/2024", ServicePointCode = "SP12", FieldOfficeName = "Minot", ServicePointName = "Minot Elevator" };
        var pdf = new CALLENIX922_PDF(Templates);

        Assert.Throws<NullReferenceException>(() => pdf.Create922Report(report));
        // The file name is already set when the call fails, so the file can still be registered
        // for deletion.
        DeleteAfter(pdf.filename);

        // FileInfo.Length throws when the file does not exist, so this shows the output file was
        // created but nothing was written to it.
        Assert.Equal(0, new FileInfo(pdf.filename).Length);
    }
}
