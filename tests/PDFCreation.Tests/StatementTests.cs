/*
 * Builds statements through PDFCreator's statement methods and checks the company, address and
 * mail-to fields and the images on page 1. Each test first places the page image where the method
 * reads it, through PlaceImage, so the file exists before the statement is created and is restored
 * afterwards. With a partner config, the mail-to block goes to the partner only for company ids 11
 * and 6. Service and detail variants read their page image from a fixed service folder or from the
 * user's Personal folder.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using POCO_Entities;
using PDFCreation;
using Xunit;

[EnUs]
public class StatementTests : PdfTest
{
    /// <summary>
    /// The local statement methods read their page image from this folder.
    /// </summary>
    private static readonly string Personal = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

    /// <summary>
    /// The logo is 40 wide and the watermark 50, so each stamped image can be told apart by its
    /// width.
    /// </summary>
    private static InspectionCompanyConfig Company(int id, string fax)
    {
        return new InspectionCompanyConfig
        {
            Name = "Acme Grain",
            FullAddress = new FullAddress { Address = "1 Main St", City = "Fargo", State = "ND", Zip = "58102" },
            InspectionCompany = new InspectionCompany
            {
                InspectionCompanyId = id, Phone = "7015551234", Fax = fax, Email = "office@acme.test", Website = "acme.test",
                StatementComment = "Due in 30 days", StatementLegalComment = "Thank you",
            },
            Logo = Png(40, 30, Color.Red),
            Watermark = Png(50, 50, Color.SteelBlue),
        };
    }

    private static readonly InspectionCompanyConfig Partner = new InspectionCompanyConfig
    {
        Name = "Partner Co",
        FullAddress = new FullAddress { Address = "9 Elm Ave", City = "Minot", State = "ND", Zip = "58701" },
    };

    private PDFCreator Creator()
    {
        return new PDFCreator(Templates, Images, Folder);
    }

    [Fact]
    public void StatementFillsTheCompanyBlockFormatsPhonesAndStampsAFaintWatermark()
    {
        PlaceImage(Personal + "\\StatementImage.png", 100, 130);
        var creator = Creator();

        // one config: the statement goes to the company itself, whatever its id; a logo twice as wide as high
        var company = Company(11, "7015559876");
        company.Logo = Png(80, 40, Color.Red);
        creator.CreateStatement(company);

        Assert.StartsWith("statement_", Path.GetFileName(creator.filename));
        var fields = Fields(creator.filename);
        Assert.Equal("Acme Grain", fields["Company"]);
        // A ten-digit phone or fax is grouped as three digits in parentheses, three, a hyphen and
        // four. Address parts and contact parts are joined by a bullet, U+2022.
        Assert.Equal("1 Main St \u2022 Fargo, ND 58102\r\n(701) 555-1234 \u2022 Fax (701) 555-9876\r\noffice@acme.test\r\nacme.test", fields["InfoMail"]);
        Assert.Equal("Acme Grain\r\n1 Main St\r\nFargo, ND 58102", fields["mailto"]);
        Assert.Equal("Acme Grain\r\n1 Main St \u2022 Fargo, ND 58102 \u2022 (701) 555-1234 \u2022 Fax (701) 555-9876\r\noffice@acme.test \u2022 \u2022 acme.test", fields["InfoKeep"]);
        Assert.Equal("Due in 30 days", fields["Comment"]);
        Assert.Equal("Thank you", fields["Comment2"]);
        var images = StampedImages(creator.filename);
        // Sorted by width: the 50-wide watermark, the 80-wide logo and the 100-wide page image.
        Assert.Equal(new[] { 50, 80, 100 }, images.Select(i => i.Item1));
        // the watermark is drawn at 5 % opacity
        Assert.All(images[0].Item3, alpha => Assert.InRange(alpha, 12, 13));
        // the logo, 10 pt right of its box's centre, ends clear of the company's header
        float[] logo = ImagePlacements(creator.filename)[0];
        // The logo's right edge, its left plus its width, must not pass the left edge of either
        // header box.
        Assert.All(new[] { "Company", "InfoMail" }, f => Assert.True(logo[0] + logo[2] <= FieldBox(creator.filename, f)[0]));
    }

    [Theory]
    [InlineData(11, "Partner Co\r\n9 Elm Ave\r\nMinot, ND 58701")]
    [InlineData(6, "Partner Co\r\n9 Elm Ave\r\nMinot, ND 58701")]
    [InlineData(3, "Acme Grain\r\n1 Main St\r\nFargo, ND 58102")]
    public void StatementWithAPartnerIsMailedToThePartnerForCompanies11And6(int companyId, string mailto)
    {
        PlaceImage(Personal + "\\StatementImage.png", 100, 130);
        var creator = Creator();

        creator.CreateStatement(Company(companyId, null), Partner);

        var fields = Fields(creator.filename);
        Assert.Equal(mailto, fields["mailto"]);
        // no fax: the fax part is left out
        Assert.Equal("1 Main St \u2022 Fargo, ND 58102\r\n(701) 555-1234 \r\noffice@acme.test\r\nacme.test", fields["InfoMail"]);
    }

    [Fact]
    public void ServiceStatementReadsItsImageFromTheServiceFolderAndAlwaysNamesTheFax()
    {
        PlaceImage("C:\\ZalbeRex\\certs\\StatementImage.png", 110, 130);
        var creator = Creator();

        // The service statement reads its image from the fixed service folder. It prints the "Fax"
        // label even when the fax is empty, and with no partner it mails to the company itself,
        // despite id 6.
        creator.CreateStatementService(Company(6, null));
        var own = Fields(creator.filename);
        var ownImages = StampedImages(creator.filename);
        // The creator is reused, so filename now names this second statement; the first statement
        // was read before this call.
        creator.CreateStatementService(Company(6, null), Partner);
        var partner = Fields(creator.filename);

        Assert.Equal("1 Main St \u2022 Fargo, ND 58102\r\n(701) 555-1234 \u2022 Fax \r\noffice@acme.test\r\nacme.test", own["InfoMail"]);
        Assert.Equal("Acme Grain\r\n1 Main St\r\nFargo, ND 58102", own["mailto"]);
        Assert.Equal(new[] { 40, 50, 110 }, ownImages.Select(i => i.Item1));
        Assert.Equal("Partner Co\r\n9 Elm Ave\r\nMinot, ND 58701", partner["mailto"]);
    }

    [Fact]
    public void DetailStatementsStampTheirPageImageFromTheServiceOrTheLocalFolder()
    {
        PlaceImage("C:\\ZalbeRex\\certs\\DetailStatement97Image.png", 120, 160);
        PlaceImage(Personal + "\\DetailStatement98Image.png", 130, 160);
        var creator = Creator();

        // The detail number goes into the file name; the service variant reads its page image from
        // the service folder and the local variant from Personal.
        creator.CreateDetailStatement(Company(3, null), 97);
        string service = creator.filename;
        creator.CreateLocalDetailStatement(Company(3, null), 98);
        string local = creator.filename;

        Assert.StartsWith("statement97_", Path.GetFileName(service));
        Assert.StartsWith("statement98_", Path.GetFileName(local));
        Assert.Equal(new[] { 120 }, StampedImages(service).Select(i => i.Item1));
        Assert.Equal(new[] { 130 }, StampedImages(local).Select(i => i.Item1));
    }
}
