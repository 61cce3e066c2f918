/*
 * Builds in-memory grading reference data and the helpers that the grade and fee tests call. The
 * constructor creates the product, commodities, class, subclass and abbreviations. Through Caf and
 * Lim it gives the three Wheat abbreviations the same factor rows and limits, then stores
 * everything in the inherited GrainFactorData lists. Grade and Unofficial turn a map of factor id
 * to value into the string input and unit maps that GradeCalculator takes. Fees builds chained fee
 * rules and a default inspection, then prices it against a fresh Grain's type lists.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using GradeCalculation;
using POCO_Entities;

/// <summary>
/// Small reference data for grading: the commodity Wheat with its class Hard Red Spring Wheat and
/// subclass Dark Northern Spring Wheat (one ACC abbreviation each, the same factors and limits at
/// each level), and Barley with no factors at all.
/// </summary>
public class Grain : GrainFactorData
{
    /// <summary>
    /// These factor ids are the dictionary keys used throughout, and Units gives each one the unit
    /// string that UnitsOf passes on.
    /// </summary>
    public const long TW = 1, DKT = 2, M = 3, DKG = 4, IDK = 255, STONES = 521;
    static readonly Dictionary<long, string> Units = new Dictionary<long, string>
    { { TW, "lb/bu" }, { DKT, "%" }, { M, "%" }, { DKG, "%" }, { IDK, "ct" }, { STONES, "ct" } };

    public Commodity Wheat, Barley;
    public Class Hrs;
    public Subclass Dns;
    /// <summary>
    /// Caf and Lim append here as the constructor runs, and the same list objects become cafTypes
    /// and factorLimits.
    /// </summary>
    public List<CommodityAnalyticalFactor> Cafs = new List<CommodityAnalyticalFactor>();
    public List<Limit> Limits = new List<Limit>();

    public Grain()
    {
        // Sets the current thread's culture, so number text such as 57.5 or 1.33 in every test
        // that builds a Grain uses a point.
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
        var grain = new Product { ProductId = 1, Type = "Grain" };
        Wheat = new Commodity { CommodityId = 10, Name = "Wheat", Product = grain };
        Barley = new Commodity { CommodityId = 11, Name = "Barley", Product = grain };
        Hrs = new Class { ClassId = 20, Name = "Hard Red Spring Wheat", Abbreviation = "HRS", Commodity = Wheat };
        Dns = new Subclass { SubclassId = 30, Name = "Dark Northern Spring Wheat", Abbreviation = "DNS", Class = Hrs };
        // The first three abbreviations each point at one Wheat level by its id, and the fourth
        // belongs to Barley.
        var accs = new List<ACCAbbreviation>
        {
            new ACCAbbreviation { ACCAbbreviationId = 1, Abbreviation = "WHT", Name = "Wheat", CommodityId = 10 },
            new ACCAbbreviation { ACCAbbreviationId = 2, Abbreviation = "HRS", Name = "Hard Red Spring Wheat", ClassId = 20 },
            new ACCAbbreviation { ACCAbbreviationId = 3, Abbreviation = "DNS", Name = "Dark Northern Spring Wheat", SubclassId = 30 },
            new ACCAbbreviation { ACCAbbreviationId = 4, Abbreviation = "BAR", Name = "Barley", CommodityId = 11 },
        };
        // Take(3) leaves Barley's abbreviation without factor rows or limits, which the
        // nothing-graded test relies on.
        foreach (var acc in accs.Take(3))
        {
            Caf(acc, TW, "Required"); Caf(acc, DKT, "Required"); Caf(acc, M, "Optional"); Caf(acc, DKG, "Extra");
            long a = acc.ACCAbbreviationId;
            // Grade g's limit is element g - 1. TW must be at least 58 for grade 1, down to 50 for
            // grade 5, and DKT at most 2.0, up to 15.0.
            string[] tw = { "58", "57", "55", "53", "50" }, dkt = { "2.0", "4.0", "7.0", "10.0", "15.0" };
            for (int g = 1; g <= 5; g++)
            {
                Lim(a, TW, g.ToString(), "min", tw[g - 1], "HALF", "lb/bu");
                Lim(a, DKT, g.ToString(), "max", dkt[g - 1], "TENTH", "%");
            }
            // Rows with grade None carry no grade bound. They hold the moisture remark template,
            // the Tough special grade, the dockage template and the Checked remarks.
            Lim(a, M, "None", "", "", "TENTH", "%").Remarks = "Moisture %%value%%%";
            Lim(a, M, "None", "min", "13.6", "TENTH", "%").SpecialGrade = "Tough";
            Lim(a, DKG, "None", "", "", "TCTENTH", "%").SpecialGrade = "Dockage XX%";
            Lim(a, M, "None", "max", "20", "TENTH", "%").Remarks = "Checked";
            Lim(a, DKG, "None", "max", "20", "TCTENTH", "%").Remarks = "Checked";
            // Stones has one Sample row per unit, and IDK one per stage, chosen by the idkStage
            // argument.
            Lim(a, STONES, "Sample", "max", "4", "WHOLE", "ct");
            Lim(a, STONES, "Sample", "max", "0.1", "TENTH", "%");
            Lim(a, IDK, "Sample", "min_Stage1", "1", "WHOLE", "ct");
            Lim(a, IDK, "Sample", "min_Stage2", "3", "WHOLE", "ct");
        }
        Caf(accs[1], TW, "Required");          // a second class row for the same factor
        Caf(accs[2], IDK, "Optional");         // only the subclass lists IDK
        productTypes = new[] { grain };
        commodityTypes = new[] { Wheat, Barley };
        classTypes = new[] { Hrs };
        subclassTypes = new[] { Dns };
        accAbreviationTypes = accs;
        cafTypes = Cafs;
        factorLimits = Limits;
        // CertificateText templates use XX for the value and UU for the unit, and factors without
        // one add nothing to the certificate text.
        factors = new List<Factor>
        {
            new Factor { FactorId = TW, Abbreviation = "TW", Name = "Test Weight" },
            new Factor { FactorId = DKT, Abbreviation = "DKT", Name = "Total Damage" },
            new Factor { FactorId = M, Abbreviation = "M", Name = "Moisture", CertificateText = "Moisture XX UU" },
            new Factor { FactorId = DKG, Abbreviation = "DKG", Name = "Dockage" },
            new Factor { FactorId = IDK, Abbreviation = "IDK", Name = "Insect Damaged Kernels", CertificateText = "IDK" },
            new Factor { FactorId = STONES, Abbreviation = "STN", Name = "Stones", CertificateText = "Stones XX UU" },
        };
    }

    void Caf(ACCAbbreviation acc, long factor, string type)
    {
        Cafs.Add(new CommodityAnalyticalFactor { ACCAbbreviation = acc, FactorId = factor, Type = type, IsActive = true });
    }

    /// <summary>
    /// Returns the added limit, so the caller can set Remarks or SpecialGrade on it.
    /// </summary>
    Limit Lim(long acc, long factor, string grade, string minMax, string value, string precision, string unit)
    {
        var l = new Limit { ACCAbbreviationId = acc, FactorId = factor, Grade = grade, Min_Max = minMax, GradeLimitValue = value,
            Precision = precision, UnitOfMeasure = unit, IsActive = true };
        Limits.Add(l);
        return l;
    }

    /// <summary>The sample most tests grade: TW grade 2 (on a HALF midpoint), DKT grade 1, tough moisture, dockage.</summary>
    public static Dictionary<long, double> Sample()
    {
        return new Dictionary<long, double> { { TW, 57.25 }, { DKT, 1.5 }, { M, 14.2 }, { DKG, 1.26 } };
    }

    static Dictionary<long, string> Inputs(Dictionary<long, double> values)
    {
        // Values become invariant-culture strings, the typed-text form that the calculator also
        // takes.
        return values.ToDictionary(x => x.Key, x => x.Value.ToString(CultureInfo.InvariantCulture));
    }

    static Dictionary<long, string> UnitsOf(Dictionary<long, double> values)
    {
        // Throws KeyNotFoundException for any factor id missing from Units.
        return values.ToDictionary(x => x.Key, x => Units[x.Key]);
    }

    /// <summary>Grades as the certificate page does, against a Commodity, Class or Subclass.</summary>
    public GradeCalculator Grade(object type, Dictionary<long, double> values, bool forced = false, bool orBetter = false,
        string designation = null, long idkStage = 0, Dictionary<string, decimal> stones = null, List<string> special = null)
    {
        // Odor is always empty here, and null special or stones inputs become empty collections
        // before the call.
        var odor = new Dictionary<long, string>();
        special = special ?? new List<string>();
        stones = stones ?? new Dictionary<string, decimal>();
        // Chooses the constructor by runtime type. Anything that is neither a Subclass nor a Class
        // is cast to Commodity, which throws InvalidCastException for other types.
        if (type is Subclass)
            return new GradeCalculator((Subclass)type, values, Inputs(values), UnitsOf(values), odor, this, forced, orBetter, designation, idkStage, special, stones);
        if (type is Class)
            return new GradeCalculator((Class)type, values, Inputs(values), UnitsOf(values), odor, this, forced, orBetter, designation, idkStage, special, stones);
        return new GradeCalculator((Commodity)type, values, Inputs(values), UnitsOf(values), odor, this, forced, orBetter, designation, idkStage, special, stones);
    }

    /// <summary>Grades unofficially, as the certificate page does for a typed grain code.</summary>
    public GradeCalculator Unofficial(string code, Dictionary<long, double> values, string gradeInfo)
    {
        // A separate constructor overload takes the grain code and gradeInfo. Forced and or-better
        // are false, the designation is null, and no stones map is given.
        return new GradeCalculator(code, values, Inputs(values), UnitsOf(values), new Dictionary<long, string>(), this,
            false, false, null, gradeInfo, new List<string>());
    }

    public object Level(string level)
    {
        // Any value other than commodity or class yields the subclass.
        return level == "commodity" ? (object)Wheat : level == "class" ? (object)Hrs : Dns;
    }
}

/// <summary>Builders for fee rules and the inspection they price.</summary>
public static class Fees
{
    public static FeeDefinition Fee(int rule, string type, string name, decimal amount, string units = "EA")
    {
        // The rule number doubles as the FeeDefinitionId, and every rule starts active.
        return new FeeDefinition { FeeDefinitionId = rule, RuleNumber = rule, Type = type, FeeName = name, Amount = amount, Units = units, BoolActive = true };
    }

    public static FeeDefinition When(this FeeDefinition fee, string name, string value, bool active = true)
    {
        // When and Then add to the rule and return it, so a rule is built in one chained
        // expression, and conditions default to active.
        fee.FeeConditions.Add(new FeeCondition { Name = name, Value = value, BoolActive = active });
        return fee;
    }

    public static FeeDefinition Then(this FeeDefinition fee, string name, string value)
    {
        fee.FeeActions.Add(new FeeAction { Name = name, Value = value, BoolActive = true });
        return fee;
    }

    /// <summary>An official truck inspection for customer 9, class HRS (ACC 2), grade 2, one unit.</summary>
    public static Inspection Inspection(string cert = "Official", string ticket = "T100", string carrier = "Truck")
    {
        // ACC 2 with ClassId 20 matches the Hrs abbreviation in Grain, and the carrier's
        // GrainCarrierId is 5.
        var insp = new Inspection
        {
            InspectionId = 5, PanTicketNumber = ticket, GrainGrade = "2", GradeText = "U.S. No. 2 Hard Red Spring Wheat",
            Identification = "TRK 1", Quantity = 1, ServicePointId = 3, BoolUserFee = true,
            CertificateTypeServiceType = new CertificateTypeServiceType { SelectedCertificate = cert },
            CustomerConfig = new CustomerConfig { CustomerConfigId = 4, CustomerId = 9 },
            ACCAbbreviation = new ACCAbbreviation { ACCAbbreviationId = 2, Abbreviation = "HRS", ClassId = 20 },
        };
        if (carrier != null)
            insp.CompanyCarrierSampleMethod = new CompanyCarrierSampleMethod { CompanyCarrierSampleMethodId = 6, CarrierType = carrier, GrainCarrierId = 5 };
        return insp;
    }

    public static FeeCalculation.FeeCalculator Price(Inspection insp, List<FeeDefinition> fees, List<decimal> tax = null)
    {
        // A new Grain on each call supplies the abbreviation and type lists, which also sets the
        // thread culture again.
        var g = new Grain();
        return new FeeCalculation.FeeCalculator(insp, fees, g.accAbreviationTypes.ToList(), g.commodityTypes.ToList(),
            g.classTypes.ToList(), g.subclassTypes.ToList(), tax ?? new List<decimal>());
    }

    public static string Names(this FeeCalculation.FeeCalculator calc)
    {
        // An empty line item list gives an empty string, which the no-charge cases expect.
        return string.Join(",", calc.lineItemList.Select(x => x.Name));
    }
}
