/*
 * Grades the small Grain data set and checks what the calculator produces: grade, official grade
 * text, remarks, special grades, certificate text and formatted factor values. Most tests grade
 * Grain.Sample through Grain.Grade at one level, sometimes with a factor removed or changed, or
 * with forced, or-better, stone or IDK stage inputs. Others use the unofficial grain-code path,
 * FormatData on its own, and the GetFactors lists. xUnit creates a new instance for each test, so
 * each test gets its own data.
 */
using System.Collections.Generic;
using System.Linq;
using GradeCalculation;
using POCO_Entities;
using Xunit;

public class GradeCalculatorTests
{
    readonly Grain data = new Grain();

    [Theory]
    [InlineData("commodity", "Wheat")]
    [InlineData("class", "Hard Red Spring Wheat")]
    [InlineData("subclass", "Dark Northern Spring Wheat")]
    public void GradesASampleAgainstEachLevel(string level, string typeName)
    {
        // Every level carries the same limits, so the three rows differ only in the type name.
        // Infested is passed as a special grade with no factor behind it.
        var calc = data.Grade(data.Level(level), Grain.Sample(), special: new List<string> { "Infested" });

        // TW 57.25 is grade 2 and DKT 1.5 grade 1: the worst grade wins.
        Assert.Equal("2", calc.gradeData.Grade);
        // The text lists the grade and then the special grades. Infested comes from the list,
        // Tough from moisture 14.2 against its 13.6 limit, and Dockage from its template with 1.26
        // cut to 1.2.
        Assert.Equal("U.S. No. 2 " + typeName + ", Infested, Tough, Dockage 1.2%", calc.gradeData.OfficalGradeText);
        // M and DKG both pass a no-grade max limit remarked "Checked": it is kept once, at 0.
        Assert.Equal(new Dictionary<string, decimal> { { "Moisture 14.2%", 14.2m }, { "Checked", 0m } }, calc.gradeData.Remarks);
        // Special grades map to the factor that caused them, and Infested, which has none, gets
        // -1.
        Assert.Equal(Grain.M, calc.gradeData.SpecialGrade["Tough"]);
        Assert.Equal(-1L, calc.gradeData.SpecialGrade["Infested"]);
        // The factor template Moisture XX UU becomes the value and unit with a space before the %,
        // while the remark template puts the % right after the value.
        Assert.Equal(new[] { "Moisture 14.2 %" }, calc.gradeData.CertificateText);
        // HALF rounds the midpoint away from zero and keeps the rounded value; TCTENTH cuts the text only.
        Assert.Equal(new[] { "1:57.5:57.5", "2:1.5:1.5", "3:14.2:14.2", "4:1.2:1.26" },
            calc.FactorDataList.Select(x => x.FactorId + ":" + x.DisplayValue + ":" + x.Value));
        Assert.True(calc.IsRequiredsComplete);
        Assert.True(calc.gradeData.isGraded);
    }

    [Fact]
    public void NothingGradedGivesZeroAndTheTypeName()
    {
        // Barley has no factor rows, so an empty sample yields grade 0, the bare name as text, and
        // no graded flag.
        var calc = data.Grade(data.Barley, new Dictionary<long, double>());

        Assert.Equal("0", calc.gradeData.Grade);
        Assert.Equal("Barley", calc.gradeData.OfficalGradeText);
        Assert.False(calc.gradeData.isGraded);
    }

    [Fact]
    public void AMissingRequiredFactorMakesTheGradeTheTypeName()
    {
        var sample = Grain.Sample();
        sample.Remove(Grain.TW);

        var calc = data.Grade(data.Hrs, sample);

        Assert.False(calc.IsRequiredsComplete);
        // Without TW, a required factor, the grade field holds the class name instead of a number.
        // The text drops the U.S. No. prefix but keeps the special grades.
        Assert.Equal("Hard Red Spring Wheat", calc.gradeData.Grade);
        Assert.Equal("Hard Red Spring Wheat, Tough, Dockage 1.2%", calc.gradeData.OfficalGradeText);
        Assert.False(calc.gradeData.isGraded);
    }

    [Theory]
    [InlineData(true, false, "Sample Grade", "U.S. Sample Grade Hard Red Spring Wheat")]
    [InlineData(false, true, "No. 2 or better", "U.S. No. 2 or better Hard Red Spring Wheat")]
    // Both set: "or better" wins the grade, while the text was already built as Sample Grade.
    [InlineData(true, true, "No. 2 or better", "U.S. Sample Grade Hard Red Spring Wheat")]
    public void ForcedSampleGradeAndOrBetter(bool forced, bool orBetter, string grade, string text)
    {
        // TW 58 and DKT 1 alone grade 1, so any other grade comes from the forced and or-better
        // flags.
        var sample = new Dictionary<long, double> { { Grain.TW, 58 }, { Grain.DKT, 1 } };

        var calc = data.Grade(data.Hrs, sample, forced, orBetter, "No. 2 or better");

        Assert.Equal(grade, calc.gradeData.Grade);
        Assert.Equal(text, calc.gradeData.OfficalGradeText);
        Assert.True(calc.gradeData.isGraded);
    }

    [Theory]
    [InlineData("TCHALF", 2.99, "2.5", 2.5)]
    [InlineData("THIRD", 1.3, "1.33", 4 / 3.0)]
    public void FormatDataRoundsAtTheLimitsPrecision(string precision, double value, string shown, double kept)
    {
        // The full sample is graded only to get a calculator; the factor row is built separately
        // for DKT.
        var calc = data.Grade(data.Hrs, Grain.Sample());
        var ifd = new InspectionFactorData { FactorId = Grain.DKT, Value = value, Precision = precision };

        Assert.Equal(shown, calc.FormatData(ifd));
        // FormatData also writes back into Value: 2.99 with TCHALF drops to 2.5, and 1.3 with
        // THIRD becomes 4/3, shown as 1.33.
        Assert.Equal(kept, ifd.Value, 10);
    }

    [Theory]
    [InlineData(5, 0.2, "Sample Grade")]
    [InlineData(5, 0.04, "2")]
    [InlineData(3, 0.2, "2")]
    public void StonesMakeSampleGradeOnlyWhenCountAndPercentBothPassTheirLimits(int count, double percent, string grade)
    {
        var sample = Grain.Sample();
        sample[Grain.STONES] = count;
        // Stones carries two limits, max 4 ct and max 0.1 %. Only 5 ct with 0.2 % exceeds both,
        // and the calculator keeps one factor row per unit.
        var stones = new Dictionary<string, decimal> { { "ct", count }, { "%", (decimal)percent } };

        var calc = data.Grade(data.Hrs, sample, stones: stones);

        Assert.Equal(grade, calc.gradeData.Grade);
        Assert.Equal(new[] { "ct", "%" }, calc.FactorDataList.Where(x => x.FactorId == Grain.STONES).Select(x => x.Units));
        Assert.Contains("Stones " + count + " ct", calc.gradeData.CertificateText);
    }

    [Fact]
    public void OneStonesUnitIsGradedByItsOwnLimit()
    {
        var sample = Grain.Sample();
        sample[Grain.STONES] = 5;

        // With only the count supplied, 5 ct over the 4 ct limit is enough on its own for Sample
        // Grade.
        var calc = data.Grade(data.Hrs, sample, stones: new Dictionary<string, decimal> { { "ct", 5 } });

        Assert.Equal("Sample Grade", calc.gradeData.Grade);
        Assert.Equal("U.S. Sample Grade Hard Red Spring Wheat, Tough, Dockage 1.2%", calc.gradeData.OfficalGradeText);
    }

    [Theory]
    [InlineData(1, "Sample Grade")]
    [InlineData(2, "2")]
    [InlineData(100, "2")]
    public void IdkStageChoosesTheStageLimits(long stage, string grade)
    {
        var sample = Grain.Sample();
        sample[Grain.IDK] = 2;

        // Two IDK reach the stage 1 limit of 1 and make Sample Grade. Stage 2's limit of 3 is not
        // reached, and stage 100 also grades 2.
        var calc = data.Grade(data.Dns, sample, idkStage: stage);

        Assert.Equal(grade, calc.gradeData.Grade);
        Assert.Contains("IDK", calc.gradeData.CertificateText);
    }

    [Fact]
    public void GradesUnofficiallyFromAGrainCode()
    {
        // The grain code is looked up in the abbreviation list, and the designation 2 supplies the
        // grade number in the text.
        var calc = data.Unofficial("HRS", Grain.Sample(), "2");

        Assert.Equal("U.S. No. 2 Hard Red Spring Wheat, Tough, Dockage 1.2%", calc.gradeData.OfficalGradeText);
        Assert.Equal(14.2m, calc.gradeData.Remarks["Moisture 14.2%"]);
        Assert.Equal(new long[] { 1, 2, 3, 4 }, calc.FactorDataList.Select(x => x.FactorId));
        Assert.Same(data.Hrs, calc.class1);
        Assert.Same(data.Wheat, calc.commodity);
    }

    [Theory]
    [InlineData("HRS", "Sample Grade", "U.S. Sample Grade Hard Red Spring Wheat")]
    [InlineData("HRS", "None", "Hard Red Spring Wheat")]
    [InlineData("XYZ", "2", "")]
    public void UnofficialGradeTextFollowsTheDesignation(string code, string gradeInfo, string text)
    {
        // An unknown code such as XYZ gives an empty text, and None leaves just the type name.
        var calc = data.Unofficial(code, new Dictionary<long, double>(), gradeInfo);

        Assert.Equal(text, calc.gradeData.OfficalGradeText);
        // The designation is text only: no grade is set, so the sample is not graded.
        Assert.False(calc.gradeData.isGraded);
    }

    [Fact]
    public void GetFactorsListsEachLevelsOwnRows()
    {
        var factors = new GetFactors(data);

        Assert.Equal(new long[] { 1, 2 }, factors.GetRequireds(data.Wheat));
        Assert.Equal(new long[] { 3 }, factors.GetOptionals(data.Wheat));
        Assert.Equal(new long[] { 4 }, factors.GetExtras(data.Wheat));
        Assert.Equal(new long[] { 1, 2 }, factors.GetRequireds(data.Hrs));   // the second TW row is dropped
        Assert.Equal(new long[] { 3 }, factors.GetOptionals(data.Hrs));
        // Each level reports only the rows attached to its own abbreviation: Dns adds IDK to the
        // optionals, and Barley has none.
        Assert.Equal(new long[] { 3, 255 }, factors.GetOptionals(data.Dns));
        Assert.Equal(new long[] { 4 }, factors.GetExtras(data.Dns));
        Assert.Empty(factors.GetRequireds(data.Barley));
    }
}
