/*
 * Prices an inspection against rule lists built with the Fees helpers and checks the resulting
 * line items and invoice. Each test takes the default inspection from Fees.Inspection and attaches
 * FeeDefinition rules. A rule's When conditions must hold, and its Then actions add, cancel,
 * reorder or adjust fees. Price runs the calculator and Names reads the outcome. The cases cover
 * certificate type, active and inactive conditions, cancelling, priority, carried factor counts,
 * corrected and imported inspections, and the user fee per carrier type.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using POCO_Entities;
using Xunit;
using static Fees;

public class FeeCalculatorTests
{
    [Fact]
    public void PricesAnInspection()
    {
        var insp = Inspection();
        insp.Quantity = 2;
        insp.BoolDelivery = true;
        // Rule 1's conditions all hold for the default inspection, and rule 1 adds itself. Rule 2
        // has no conditions or actions yet still appears as the second line. Rule 3 needs a
        // submitted certificate and stays out.
        var fees = new List<FeeDefinition>
        {
            Fee(1, "Official", "Grade Inspection", 20m).When("official", "1").When("acc", "2").Then("add", "1"),
            Fee(2, "Official", "Delivery Charge", 5m),
            Fee(3, "Submitted", "Submitted Grade", 15m).When("submitted", "1").Then("add", "3"),
        };

        var calc = Price(insp, fees, new List<decimal> { 0.06m });

        Assert.Equal("Grade Inspection,Delivery Charge", calc.Names());
        var first = calc.lineItemList[0];
        // With quantity 2, the price of 20 gives a total of 40. The ACC id and identification come
        // from the inspection.
        Assert.Equal(new object[] { 20m, 2m, 40m, 1, 2L, "TRK 1", 1m }, new object[] { first.Price, first.Quantity, first.TotalAmount,
            first.FeeDefinitionId, first.ACCAbbreviationId, first.Identification, first.SalesTax });
        Assert.True(first.BoolUserFee);
        Assert.Equal(0.528m, first.UserFeeAmount);   // truck: 24 x 0.011, times the quantity
        Assert.False(calc.lineItemList[1].BoolUserFee);
        Assert.Equal(10m, calc.lineItemList[1].TotalAmount);
        // InvoiceTotal sums the extended totals, 40 + 10 = 50, while calc.total sums the unit
        // prices, 20 + 5 = 25.
        Assert.Equal(50m, calc.invoice.InvoiceTotal);
        Assert.Equal(2m, calc.invoice.SalesTaxTotal);
        Assert.Equal(25m, calc.total);
        Assert.Equal(9, calc.invoice.CustomerId);
        Assert.Equal(3, calc.invoice.ServicePointId);
        Assert.Equal(calc.lineItemList, calc.invoice.InvoiceLineItems);
    }

    [Theory]
    [InlineData("Submitted", "T1", "S")]
    [InlineData("Official", "Rx7", "R")]
    public void FeeTypeFollowsCertificateTypeAndRxTicket(string cert, string ticket, string charged)
    {
        var fees = new List<FeeDefinition>
        {
            Fee(1, "Official", "O", 1m).When("customer", "9").Then("add", "1"),
            Fee(2, "Submitted", "S", 1m).When("customer", "9").Then("add", "2"),
            Fee(3, "Reinspection", "R", 1m).When("customer", "9").Then("add", "3"),
        };

        // An Official certificate with ticket Rx7 is priced as Reinspection. Only the rule typed
        // for the resulting fee type adds its fee.
        Assert.Equal(charged, Price(Inspection(cert, ticket), fees).Names());
    }

    [Theory]
    [InlineData(true, "")]
    [InlineData(false, "O")]
    public void ARuleFiresOnlyWhenAllItsActiveConditionsHold(bool carrierConditionActive, string charged)
    {
        // The inspection's carrier has GrainCarrierId 5, so an active condition asking for 77
        // blocks the rule, while an inactive one is ignored.
        var fees = new List<FeeDefinition>
        {
            Fee(1, "Official", "O", 1m).When("customer", "9").When("graincarrier", "77", carrierConditionActive).Then("add", "1"),
        };

        Assert.Equal(charged, Price(Inspection(), fees).Names());
    }

    [Theory]
    [InlineData(false, "")]
    [InlineData(true, "O")]
    public void BlacklightConditionComparesTheFlagsValue(bool blacklight, string charged)
    {
        var insp = Inspection();
        insp.BoolBlackLight = blacklight;
        // The condition value is the text true, matched against the BoolBlackLight flag.
        var fees = new List<FeeDefinition> { Fee(1, "Official", "O", 1m).When("blacklight", "true").Then("add", "1") };

        Assert.Equal(charged, Price(insp, fees).Names());
    }

    [Theory]
    [InlineData("1", "B,D")]
    [InlineData("ALL", "D")]
    public void CancelRemovesOneRuleOrAllBeforeTheRulesOwnAdd(string cancel, string charged)
    {
        // Rule 3 adds rule 4, D, and cancels either rule 1 or, with ALL, every fee added so far.
        // That leaves B,D or only D.
        var fees = new List<FeeDefinition>
        {
            Fee(1, "Official", "A", 1m).When("customer", "9").Then("add", "1"),
            Fee(2, "Official", "B", 1m).When("customer", "9").Then("add", "2"),
            Fee(3, "Official", "C", 1m).When("customer", "9").Then("add", "4").Then("cancel", cancel),
            Fee(4, "Official", "D", 1m),
        };

        Assert.Equal(charged, Price(Inspection(), fees).Names());
    }

    [Fact]
    public void PriorityThreePutsTheAddedFeeFirstWithTheUserFee()
    {
        // The pr action with value 3 on rule 2 moves B ahead of A. The user fee goes with the
        // first line, so B has it and A does not.
        var fees = new List<FeeDefinition>
        {
            Fee(1, "Official", "A", 1m).When("customer", "9").Then("add", "1"),
            Fee(2, "Official", "B", 1m).When("customer", "9").Then("add", "2").Then("pr", "3"),
        };

        var calc = Price(Inspection(), fees);

        Assert.Equal("B,A", calc.Names());
        Assert.Equal(new[] { true, false }, calc.lineItemList.Select(x => x.BoolUserFee));
    }

    [Fact]
    public void FactorMinusCarriesOverToLaterRules()
    {
        var insp = Inspection();
        // Three Required factor rows give a factor count of 3. Rule 1's factorminus lowers it to 2
        // without adding a fee, so rule 2's factor# 2 condition then holds.
        for (int i = 0; i < 3; i++)
            insp.InspectionFactorDatas.Add(new InspectionFactorData { FactorId = i + 1, DisplayType = "Required" });
        var fees = new List<FeeDefinition>
        {
            Fee(1, "Official", "A", 1m).When("customer", "9").Then("factorminus", ""),
            Fee(2, "Official", "B", 1m).When("factor#", "2").Then("add", "2"),
        };

        Assert.Equal("B", Price(insp, fees).Names());
    }

    [Theory]
    [InlineData("Cx1", false, "Correction")]
    [InlineData("T1", true, "Delivery Charge")]
    public void CorrectedAndImportedInspections(string ticket, bool imported, string charged)
    {
        var insp = Inspection(ticket: ticket);
        insp.BoolDelivery = true;
        insp.BoolCxCharge = true;
        insp.IsImported = imported;
        // Rule A would fire on its own. The single expected name shows that a Cx ticket with
        // BoolCxCharge charges only the correction, and an imported inspection only the delivery
        // charge.
        var fees = new List<FeeDefinition>
        {
            Fee(1, "Official", "A", 1m).When("customer", "9").When("graincarrier", "77", false).Then("add", "1"),
            Fee(2, "Official", "Correction", 1m).When("corrected", "").Then("add", "2"),
            Fee(3, "Official", "Delivery Charge", 1m),
        };

        Assert.Equal(charged, Price(insp, fees).Names());
    }

    [Theory]
    [InlineData(null, null, null, "0.264")]
    [InlineData("Hopper", null, null, "1.1")]
    [InlineData("Container", null, null, "1.368")]
    [InlineData("Warehouse", null, null, "0")]
    [InlineData("Local", 1000.0, null, "0.00499")]
    [InlineData("Bins", 1000.0, "U.S. No. 1 Barley", "0.23949")]
    [InlineData("Bins", 1000.0, "U.S. No. 2 Corn", "0.2794")]
    public void UserFeeByCarrier(string carrier, double? bushels, string gradeText, string fee)
    {
        // A null carrier leaves the inspection without a CompanyCarrierSampleMethod, yet it is
        // still priced 0.264, the same as a truck.
        var insp = Inspection(carrier: carrier);
        insp.Bushels = bushels;
        insp.GradeText = gradeText;
        var fees = new List<FeeDefinition> { Fee(1, "Official", "A", 1m).When("customer", "9").Then("add", "1") };

        Assert.Equal(decimal.Parse(fee, CultureInfo.InvariantCulture), Price(insp, fees).lineItemList[0].UserFeeAmount);
    }

    [Theory]
    [InlineData("2", "0.792")]
    [InlineData("", "0.264")]
    public void CompositesAreBilledOnceAndScaleTheUserFeeOnlyWhenGraded(string grade, string fee)
    {
        var insp = Inspection();
        insp.BoolComposite = true;
        insp.Quantity = 3;
        insp.GrainGrade = grade;
        // A composite is billed once, at quantity 1 and the price of 7. With grade 2 the user fee
        // is 3 x 0.264 = 0.792, and with no grade it stays at 0.264.
        var fees = new List<FeeDefinition> { Fee(1, "Official", "A", 7m).When("customer", "9").Then("add", "1") };

        var line = Price(insp, fees).lineItemList[0];

        Assert.Equal(1m, line.Quantity);
        Assert.Equal(7m, line.TotalAmount);
        Assert.Equal(decimal.Parse(fee, CultureInfo.InvariantCulture), line.UserFeeAmount);
    }

    [Fact]
    public void BargeFeesAreChargedPerStartedThousandBushels()
    {
        var insp = Inspection(carrier: "Barge");
        // The 2500 bushels count as three started thousands, and the bushel count is put in front
        // of the identification.
        insp.Bushels = 2500;
        var fees = new List<FeeDefinition> { Fee(1, "Official", "Barge Inspection", 10m, "BU").When("customer", "9").Then("add", "1") };

        // Price replaces a null tax list with an empty one, so both the line's sales tax and the
        // invoice tax total come out 0.
        var calc = Price(insp, fees, null);
        var line = calc.lineItemList[0];

        Assert.Equal(48.205m, line.Price);   // 3 x 10 plus 1655 x 0.011
        Assert.Equal(18.205m, line.UserFeeAmount);
        Assert.Equal("(2500) TRK 1", line.Identification);
        Assert.Equal(0m, line.SalesTax);
        Assert.Equal(0m, calc.invoice.SalesTaxTotal);
    }
}
