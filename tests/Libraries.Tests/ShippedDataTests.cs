/*
 * Loads reference lists deserialized from the Data folder next to the test binaries, wires their
 * navigation properties by id, and grades fixed entered values for three barley grain codes. The
 * factor boxes are the chosen abbreviation's active rows that have a DisplayOrder. Only their
 * factors are entered, each with its own units. The calculator is built at the most specific level
 * the abbreviation names.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization.Formatters.Binary;
using GradeCalculation;
using POCO_Entities;
using Xunit;

/// <summary>
/// The program's shipped Data lists, read and joined as MainWindow.LoadResourcesBackground does, grade a sample entered
/// in the factor boxes the certificate page lays out for each grain code.
/// </summary>
public class ShippedDataTests
{
    static List<T> Read<T>(string file)
    {
        // Opens the file read-only, and the using block disposes the stream after Deserialize. The
        // result must be a List of T, or the cast throws.
        using (var reading = File.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", file), FileMode.Open, FileAccess.Read))
            return (List<T>)new BinaryFormatter().Deserialize(reading);
    }

    [Theory]
    [InlineData("BARLEY", "Barley")]
    [InlineData("6RB", "Six-rowed Barley")]
    [InlineData("6RMB", "Six-rowed Malting Barley")]
    public void ASampleOfTheShippedGrainIsGradedAtEachGrainCode(string code, string typeName)
    {
        var products = Read<Product>("Products.xml");
        var commodities = Read<Commodity>("Commodities.xml");
        var classes = Read<Class>("Classes.xml");
        var subclasses = Read<Subclass>("Subclasses.xml");
        // SingleOrDefault leaves a navigation null when no row has the id and throws when more
        // than one does.
        subclasses.ForEach(s => s.Class = classes.SingleOrDefault(x => x.ClassId == s.ClassId));
        classes.ForEach(c => c.Commodity = commodities.SingleOrDefault(x => x.CommodityId == c.CommodityId));
        commodities.ForEach(c => c.Product = products.SingleOrDefault(x => x.ProductId == c.ProductId));
        var accs = Read<ACCAbbreviation>("ACCAbbreviations.xml");
        foreach (var acc in accs)
        {
            if (acc.CommodityId.HasValue) acc.Commodity = commodities.SingleOrDefault(x => x.CommodityId == acc.CommodityId);
            if (acc.ClassId.HasValue) acc.Class = classes.SingleOrDefault(x => x.ClassId == acc.ClassId);
            if (acc.SubclassId.HasValue) acc.Subclass = subclasses.SingleOrDefault(x => x.SubclassId == acc.SubclassId);
        }
        var cafs = Read<CommodityAnalyticalFactor>("CAFs.xml");
        var factors = Read<Factor>("Factors.xml");
        // CAFs use FirstOrDefault, so a repeated id takes the first row.
        cafs.ForEach(c => { c.Factor = factors.FirstOrDefault(x => x.FactorId == c.FactorId); c.ACCAbbreviation = accs.FirstOrDefault(x => x.ACCAbbreviationId == c.ACCAbbreviationId); });
        var data = new GrainFactorData { productTypes = products, commodityTypes = commodities, classTypes = classes, subclassTypes = subclasses,
            accAbreviationTypes = accs, cafTypes = cafs, factors = factors, factorLimits = Read<Limit>("Limits.xml") };

        // Single throws unless exactly one abbreviation has the code.
        var grain = accs.Single(x => x.Abbreviation == code);
        var entered = new Dictionary<string, double> { { "TW", 45.5 }, { "DK", 1.2 }, { "FM", 0.8 }, { "BN", 3.1 }, { "M", 14.8 } };
        var boxes = cafs.Where(x => x.ACCAbbreviation == grain && x.IsActive && x.DisplayOrder != null).ToList();
        // Each box's factor abbreviation must be one of the five entered keys, or the lookup
        // throws KeyNotFoundException. ToDictionary also throws on a repeated FactorId.
        var values = boxes.ToDictionary(x => x.FactorId, x => entered[x.Factor.Abbreviation]);
        var input = values.ToDictionary(x => x.Key, x => x.Value.ToString());
        var units = boxes.ToDictionary(x => x.FactorId, x => x.UnitsAbbreviation);
        var special = new List<string>();
        var stones = new Dictionary<string, decimal>();
        // Odor is passed as null and the designation as an empty string.
        var calc = grain.Subclass != null ? new GradeCalculator(grain.Subclass, values, input, units, null, data, false, false, "", 0, special, stones)
            : grain.Class != null ? new GradeCalculator(grain.Class, values, input, units, null, data, false, false, "", 0, special, stones)
            : new GradeCalculator(grain.Commodity, values, input, units, null, data, false, false, "", 0, special, stones);

        // TW 45.5 is grade 2, the other graded factors grade 1; moisture above 14.5 % is Tough.
        Assert.Equal(5, boxes.Count);
        Assert.True(calc.gradeData.isGraded);
        Assert.Equal("U.S. No. 2 " + typeName + ", Tough", calc.gradeData.OfficalGradeText);
        Assert.Equal(6, Read<Grade>("Grades.xml").Count(x => x.ACCAbbreviationId == grain.ACCAbbreviationId));
    }
}
