/*
 * Creates certificates with PDFCreator from one shared inspection and reads their fields and
 * stamped images back. Each test varies the selected certificate type, the purpose, the sampling
 * method, the company config and the signer. Results certificates fill ResultsLeft and
 * ResultsRight, and weight certificates have no results fields. StampedImages lists images by
 * width, while ImagePlacements lists them in drawing order. A needed value that is missing makes
 * Create throw.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using POCO_Entities;
using PDFCreation;
using Xunit;

[EnUs]
public class CertificateTests : PdfTest
{
    private static InspectionCompanyConfig Company(bool showLogo, byte[] logo)
    {
        return new InspectionCompanyConfig
        {
            Name = "Acme Grain ",
            BoolShowLogo = showLogo,
            Logo = logo,
            FullAddress = new FullAddress { Address = "1 Main St", City = "Fargo", State = "ND", Zip = "58102" },
            InspectionCompany = new InspectionCompany { Phone = "7015551234", Fax = "7015559876" },
        };
    }

    private static Inspection NewInspection(string selectedCertificate)
    {
        // Remarks hold a CRLF, which the certificate prints as a space. The location holds " - ",
        // which splits it into Location and Location2. Bushels is 0, so the printed quantity comes
        // from Quantity and the carrier type.
        var inspection = new Inspection
        {
            CertificateNumber = "4711",
            PurposeCode = "Original",
            CertificateTypeServiceType = new CertificateTypeServiceType { SelectedCertificate = selectedCertificate, CertificateType = new CertificateType { Type = "Official Grade" } },
            InspectionType = new InspectionType { Type = "Original" },
            CustomerConfig = new CustomerConfig { Name = "Prairie Farms" },
            CustomerConfigLocation = new CustomerConfig { Location = "Elevator A - North Track" },
            Movement = "Inbound",
            Identification = "UP 1234",
            DateOfSample = new DateTime(2024, 3, 4),
            DateOfService = new DateTime(2024, 3, 5),
            StartDateTime = new DateTime(2024, 3, 5, 8, 5, 0),
            EndDateTime = new DateTime(2024, 3, 5, 14, 30, 0),
            GradeText = "U.S. No. 2 Yellow Corn",
            Quantity = 3,
            Bushels = 0,
            Units = "Bushels",
            ACCAbbreviation = new ACCAbbreviation { Abbreviation = "C" },
            CompanyCarrierSampleMethod = new CompanyCarrierSampleMethod { ProbeMethod = "Local Probe", CarrierType = "Railcar" },
            InspectionCompanyConfig = Company(true, null),
            Inspector = new Inspector { Name = "Pat Grader", Signature = Png(60, 20, Color.Black) },
            Remarks = "Sampled at\r\nthe dock",
        };
        // The special-grade remark prints first and ends in a period, two spaces and a CRLF,
        // before the inspection's own remarks.
        inspection.InspectionRemarksSpecialGrades.Add(new InspectionRemarksSpecialGrades { FactorId = 500, Remarks = "Heating" });
        return inspection;
    }

    private PDFCreator Creator()
    {
        return new PDFCreator(Templates, Images, Folder);
    }

    [Fact]
    public void OfficialCertificateFillsTheResultsTemplateAndStampsTheUsdaLogoAndSignature()
    {
        var inspection = NewInspection("Official");
        // The factors are added out of order. Sorted by DisplayOrder, the 1st and 3rd go to the
        // left column and the 2nd and 4th to the right. Each line ends in CRLF with trailing
        // spaces trimmed. Factor 150 has no certificate text, so its DisplayValue prints as a
        // dockage line.
        inspection.InspectionFactorDatas.Add(new InspectionFactorData { DisplayOrder = 3, FactorId = 1, CertificateText = "Test Weight 56.0 lb " });
        inspection.InspectionFactorDatas.Add(new InspectionFactorData { DisplayOrder = 1, FactorId = 2, CertificateText = "Moisture 15.0%" });
        inspection.InspectionFactorDatas.Add(new InspectionFactorData { DisplayOrder = 4, FactorId = 150, DisplayValue = "0.5" });
        inspection.InspectionFactorDatas.Add(new InspectionFactorData { DisplayOrder = 2, FactorId = 3, CertificateText = "Damage 2.0%" });
        var creator = Creator();

        creator.Create(inspection);

        Assert.Equal(Folder, Path.GetDirectoryName(creator.filename) + Path.DirectorySeparatorChar);
        // The file name joins the certificate number and the certificate type with its space
        // removed.
        Assert.StartsWith("cert_4711_OfficialGrade_", Path.GetFileName(creator.filename));
        var fields = Fields(creator.filename);
        Assert.Equal("FORM CALLENIX-905", fields["FormTitle"]);
        Assert.Equal("ORIGINAL", fields["Originality"]);
        // Official certificates put "US-" before the certificate number; the unofficial one below
        // prints it bare.
        Assert.Equal("US-4711", fields["USFO"]);
        Assert.Equal("Elevator A", fields["Location"]);
        Assert.Equal("North Track", fields["Location2"]);
        // Three railcars with no bushels print as "3 Carlots", and the "Local Probe" method prints
        // as "Probe".
        Assert.Equal("3 Carlots", fields["Quantity"]);
        Assert.Equal("Probe", fields["MethodOfSampling"]);
        Assert.Equal("March 4, 2024", fields["DateSampled"]);
        Assert.Equal("Moisture 15.0%\r\nTest Weight 56.0 lb\r\n", fields["ResultsLeft"]);
        Assert.Equal("Damage 2.0%\r\nDockage 0.5 %\r\n", fields["ResultsRight"]);
        Assert.Equal("Heating.  \r\nSampled at the dock", fields["Remarks"]);
        Assert.Equal("Fargo, ND", fields["IssuedAt"]);
        Assert.Equal("Acme Grain", fields["IssuingOffice"]);
        Assert.Equal("Pat Grader", fields["SignatureText"]);
        // the signature (60 wide) and, with no company logo, the USDA logo (180 wide)
        Assert.Equal(new[] { 60, 180 }, StampedImages(creator.filename).Select(i => i.Item1));
        // each is centred in its box: logo first, then the signature
        var placed = ImagePlacements(creator.filename);
        var boxes = new[] { FieldBox(creator.filename, "Logo"), FieldBox(creator.filename, "SignatureImage") };
        Assert.Equal(2, placed.Count);
        for (int i = 0; i < 2; i++)
        {
            // A box holds llx, lly, urx, ury and a placement holds left, bottom, width, height;
            // the two midpoints must agree to two decimal places.
            Assert.Equal((boxes[i][0] + boxes[i][2]) / 2, placed[i][0] + placed[i][2] / 2, 2);
            Assert.Equal((boxes[i][1] + boxes[i][3]) / 2, placed[i][1] + placed[i][3] / 2, 2);
        }
    }

    [Fact]
    public void UnofficialCertificateShowsTheCompanyItsLogoAndASubmittedLot()
    {
        var inspection = NewInspection("Unofficial");
        inspection.PurposeCode = "Corrected";
        inspection.Quantity = 2;
        // PrintedAt replaces the company's city and state in IssuedAt.
        inspection.PrintedAt = "Duluth, MN";
        inspection.CompanyCarrierSampleMethod = new CompanyCarrierSampleMethod { ProbeMethod = "Submitted", CarrierType = "Submitted" };
        inspection.InspectionCompanyConfig = Company(true, Png(40, 30, Color.Red));
        var creator = Creator();

        creator.Create(inspection);

        var fields = Fields(creator.filename);
        Assert.Equal("Acme Grain \r\n1 Main St, Fargo, ND 58102\r\nPHONE: 7015551234 FAX: 7015559876", fields["CompanyInfo"]);
        Assert.Equal("CORRECTED ORIGINAL", fields["Originality"]);
        Assert.Equal("4711", fields["USFO"]);
        Assert.Equal("2 SubmittedLots", fields["Quantity"]);
        Assert.Equal("Submitted", fields["MethodOfSampling"]);
        Assert.Equal("Duluth, MN", fields["IssuedAt"]);
        Assert.False(fields.ContainsKey("FormTitle"));
        // Here the company's own 40-wide logo is stamped in place of the 180-wide fallback logo,
        // next to the 60-wide signature.
        Assert.Equal(new[] { 40, 60 }, StampedImages(creator.filename).Select(i => i.Item1));
    }

    [Fact]
    public void ClassXWeightCertificateFillsTheNoResultsTemplateWithWeightAndTimes()
    {
        var inspection = NewInspection("Class X Weights (Official)");
        inspection.NetWeight = 52000;
        inspection.Units = "Pound";
        // the company's logo shows only when it asks for it
        inspection.InspectionCompanyConfig = Company(false, Png(40, 30, Color.Red));
        var creator = Creator();

        creator.Create(inspection);

        var fields = Fields(creator.filename);
        Assert.False(fields.ContainsKey("ResultsLeft"));
        Assert.Equal("FORM CALLENIX-960", fields["FormTitle"]);
        Assert.Equal("US CLASS X WEIGHTS", fields["CertificateTypeTitle"]);
        // The net weight prints with its unit made plural. Times use a 12-hour clock with no
        // leading zero and a trailing space, so 14:30 prints as "2:30 ".
        Assert.Equal("52000 Pounds", fields["Quantity"]);
        Assert.Equal("March 5, 2024", fields["StartDate"]);
        Assert.Equal("8:05 ", fields["StartTime"]);
        Assert.Equal("2:30 ", fields["FinishTime"]);
        Assert.Equal("Heating.  \r\nSampled at the dock", fields["Remarks"]);
        // BoolShowLogo is false, so the 180-wide fallback logo is stamped rather than the
        // company's 40-wide one.
        Assert.Equal(new[] { 60, 180 }, StampedImages(creator.filename).Select(i => i.Item1));
    }

    [Fact]
    public void ClassifiedWeightsCertificateIsSignedByTheWeighmasterWhenNoInspectorSigns()
    {
        var inspection = NewInspection("Classified Weights 1 and 2 (Unofficial)");
        // With no inspector, the weighmaster's name signs and no signature image is stamped, which
        // leaves only the company logo.
        inspection.Inspector = null;
        inspection.WeighMaster = "Lee Weigher";
        inspection.WeightClass = "1";
        inspection.NetWeight = 1;
        inspection.Units = "Ton";
        inspection.InspectionCompanyConfig = Company(true, Png(40, 30, Color.Red));
        var creator = Creator();

        creator.Create(inspection);

        var fields = Fields(creator.filename);
        Assert.Equal("Class 1", fields["LevelOfInspection"]);
        // A weight of 1 keeps the unit singular.
        Assert.Equal("1 Ton", fields["Quantity"]);
        Assert.Equal("Lee Weigher", fields["SignatureText"]);
        Assert.Equal("Acme Grain \r\n1 Main St, Fargo, ND 58102\r\nPHONE: 7015551234 FAX: 7015559876", fields["CompanyInfo"]);
        Assert.Equal(new[] { 40 }, StampedImages(creator.filename).Select(i => i.Item1));
    }

    [Fact]
    public void AFieldThatCannotBeFilledGoesToTheCallerInsteadOfAHalfFilledCertificate()
    {
        var inspection = NewInspection("Official");
        inspection.DateOfService = null;

        Assert.Throws<InvalidOperationException>(() => Creator().Create(inspection));
    }
}
