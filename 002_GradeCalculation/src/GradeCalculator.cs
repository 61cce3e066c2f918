/*
 * Computes a grade, grade text, remarks, special grades and certificate lines for one inspection
 * sample. It works from measured factor values and a set of limit definitions. Each constructor
 * resolves the subclass, class, commodity and product it is given. For official grading it then
 * runs DetermineGrade, which sends every factor through GetGradeInfo and keeps the worst numeric
 * grade; for unofficial grading it sends each supplied factor through GetGradeInfo directly.
 * GetGradeInfo writes into the shared GradeData and also sets instance flags and FactorDataList,
 * which SetOfficialGrade or SetUnofficialGrade read afterwards, so grading must finish before the
 * text is built.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using POCO_Entities;

namespace GradeCalculation
{
    /// <summary>
    /// All results stay on the instance after construction: gradeData holds the outcome,
    /// FactorDataList holds the formatted factor values, and the boolean flags record the special
    /// grades found. The constructors do all the work, so one instance serves one sample. Calling
    /// DetermineGrade again creates new dictionaries but keeps FactorDataList, the flags and
    /// IsRequiredsComplete from the earlier run.
    /// </summary>
    public class GradeCalculator
    {
        /// <summary>
        /// Set by GetGradeInfo when a passing None-grade limit yields the special grade Plump, and
        /// cleared when that same path meets any other special grade. SetOfficialGrade appends only
        /// the first true flag among isPlump, isHeavy and isExtraHeavy, checked in that order.
        /// </summary>
        public bool isPlump = false;
        /// <summary>
        /// isHeavy, isExtraHeavy, isLightSmutty and isSmutty are set from the collected
        /// SpecialGrade keys at the end of each non-double-stone GetGradeInfo call.
        /// </summary>
        public bool isHeavy = false;
        public bool isExtraHeavy = false;
        /// <summary>
        /// True only for the grain-code constructor. It makes GetGradeInfo take limits of any unit
        /// and allows the falling-number certificate line for factor 209.
        /// </summary>
        public bool isUnofficial = false;
        public bool isLightSmutty = false;
        public bool isSmutty = false;
        /// <summary>
        /// Starts true and is cleared by DetermineGrade when any required factor has no value.
        /// Nothing sets it back, so from then on the grade becomes the subclass, class or commodity
        /// name instead of a number.
        /// </summary>
        public bool IsRequiredsComplete = true;
        /// <summary>
        /// Gets one formatted entry per factor processed by GetGradeInfo, or two entries for factor
        /// 521 when CheckStones handles both stone units. SetOfficialGrade searches it for factors
        /// 289 and 562 to choose the Mixed Grain wording.
        /// </summary>
        public List<InspectionFactorData> FactorDataList = new List<InspectionFactorData>();
        /// <summary>
        /// Stone measurements keyed by unit. GetGradeInfo looks for the keys "ct" and "%", and
        /// CheckStones indexes both directly.
        /// </summary>
        public Dictionary<string, decimal> StonesValues = new Dictionary<string, decimal>();

        private Dictionary<long, double> _factorValues;
        /// <summary>
        /// Measured value per factor id. Its keys decide which factors get graded, and limits are
        /// compared against these raw values, not the rounded display values.
        /// </summary>
        public Dictionary<long, double> factorValues { get { return _factorValues; } set { _factorValues = value; } }
        private Dictionary<long, string> _factorOdorYesNo;
        /// <summary>
        /// Yes or No answer per factor id. Only the entry for factor 348 is read, and GetGradeInfo
        /// indexes it directly, so that entry must exist whenever factor 348 is graded.
        /// </summary>
        public Dictionary<long, string> factorOdorYesNo { get { return _factorOdorYesNo; } set { _factorOdorYesNo = value; } }
        private Dictionary<long, string> _factorValueInput;
        /// <summary>
        /// Text as entered, per factor id. FormatData shows it unchanged when a precision is N/A or
        /// not recognised, which includes the empty precision used on the first formatting pass.
        /// </summary>
        public Dictionary<long, string> factorValueInput { get { return _factorValueInput; } set { _factorValueInput = value; } }
        private Dictionary<long, string> _factorUnits;
        /// <summary>
        /// Unit per factor id. Both grading paths index it for every factor they grade, so each
        /// graded key of factorValues needs a unit here. Official grading matches it against limit
        /// units, ignoring case.
        /// </summary>
        public Dictionary<long, string> factorUnits { get { return _factorUnits; } set { _factorUnits = value; } }
        private Dictionary<long, long> _gradeDictionary;
        /// <summary>
        /// Numeric grade per factor id, filled by GetGradeInfo and overwritten each time a later
        /// limit for the same factor applies. DetermineGrade takes the largest value here as the
        /// overall grade.
        /// </summary>
        public Dictionary<long, long> gradeDictionary { get { return _gradeDictionary; } set { _gradeDictionary = value; } }
        /// <summary>
        /// The constructors assign the result here before SetOfficialGrade runs, because that
        /// method reads this field rather than a parameter.
        /// </summary>
        public GradeData gradeData;
        /// <summary>
        /// Source of every lookup: commodity, class, subclass and abbreviation types, factor
        /// definitions and their limits.
        /// </summary>
        public GrainFactorData allDefinitions;
        public Product product = null;
        public Commodity commodity = null;
        public Class class1 = null;
        public Subclass subclass = null;
        public bool isForcedToSampleGrade;
        public InspectionRemarksSpecialGrades inspecRemarksSpGr;
        /// <summary>
        /// Chooses which minimum limits apply to factor 255: 1 keeps min_Stage1 limits, while 2 and
        /// 100 keep min_Stage2 limits. Any other stage leaves the list unfiltered.
        /// </summary>
        private long IDKStage;
        /// <summary>
        /// Special-grade names picked by the caller. Both text builders add them to
        /// gradeData.SpecialGrade with the value -1, and they iterate the list, so it must not be
        /// null.
        /// </summary>
        private List<string> selectedSpecialGrades;

        /// <summary>
        /// Grades at commodity level. With a null commodity it returns before any lookup, which
        /// leaves gradeData null and skips SetIsGradedFlag.
        /// </summary>
        public GradeCalculator(Commodity Commodity, Dictionary<long, double> Factors, Dictionary<long, string> Input, Dictionary<long, string> Units, Dictionary<long, string> OdorYesorNo, GrainFactorData Definitions, bool IsForcedToSampleGrade, bool isGradeOrBetter, string orBetterTextDesignation, long idkStage, List<string> specialGradeList, Dictionary<string, decimal> Stones)
        {
            factorValues = Factors;
            factorValueInput = Input;
            factorUnits = Units;
            factorOdorYesNo = OdorYesorNo;
            allDefinitions = Definitions;
            isForcedToSampleGrade = IsForcedToSampleGrade;
            IDKStage = idkStage;
            selectedSpecialGrades = specialGradeList;
            StonesValues = Stones;
            commodity = Commodity;

            if (commodity == null)
            {
                return;
            }

            // The product comes from the first commodity-type record with the same id; it is null
            // when none matches.
            product = allDefinitions.commodityTypes.Where(x => x.CommodityId == commodity.CommodityId).Select(x => x.Product).FirstOrDefault();
            // DetermineGrade must run before SetOfficialGrade, which reads gradeData and the flags
            // that grading sets.
            gradeData = DetermineGrade();
            gradeData.OfficalGradeText = SetOfficialGrade(isGradeOrBetter, orBetterTextDesignation);
            // A forced sample replaces the Grade string only after the text is built;
            // SetOfficialGrade has already used the forced flag for its own wording.
            if (isForcedToSampleGrade)
            {
                gradeData.Grade = "Sample Grade";
            }
            // Or-better is assigned last, so in Grade it wins over a forced sample when both are
            // set.
            if (isGradeOrBetter)
            {
                gradeData.Grade = orBetterTextDesignation;
            }
            // Runs after both overrides, so isGraded reflects the final Grade string.
            SetIsGradedFlag(this.gradeData);

            
        }
        /// <summary>
        /// Grades at class level. class1 keeps the caller's object. The commodity is the one
        /// attached to the first class-type record with a matching ClassId, and the product follows
        /// from that commodity.
        /// </summary>
        public GradeCalculator(Class class0, Dictionary<long, double> Factors, Dictionary<long, string> Input, Dictionary<long, string> Units, Dictionary<long, string> OdorYesorNo, GrainFactorData Definitions, bool IsForcedToSampleGrade, bool isGradeOrBetter, string orBetterTextDesignation, long idkStage, List<string> specialGradeList, Dictionary<string, decimal> Stones)
        {
            factorValues = Factors;
            factorValueInput = Input;
            factorUnits = Units;
            factorOdorYesNo = OdorYesorNo;
            allDefinitions = Definitions;
            isForcedToSampleGrade = IsForcedToSampleGrade;
            IDKStage = idkStage;
            selectedSpecialGrades = specialGradeList;
            StonesValues = Stones;
            this.class1 = class0;
            commodity = allDefinitions.classTypes.Where(x => x.ClassId == class1.ClassId).Select(x => x.Commodity).FirstOrDefault();
            product = allDefinitions.commodityTypes.Where(x => x.CommodityId == commodity.CommodityId).Select(x => x.Product).FirstOrDefault();
            gradeData = DetermineGrade();
            gradeData.OfficalGradeText = SetOfficialGrade(isGradeOrBetter, orBetterTextDesignation);
            if (isForcedToSampleGrade)
            {
                gradeData.Grade = "Sample Grade";
            }
            if (isGradeOrBetter)
            {
                gradeData.Grade = orBetterTextDesignation;
            }
            SetIsGradedFlag(this.gradeData);
        }
        /// <summary>
        /// Grades at subclass level by walking from subclass to class to commodity to product
        /// through the type lists. Because subclass is set, DetermineGrade uses the subclass's own
        /// required, optional and extra factor lists.
        /// </summary>
        public GradeCalculator(Subclass Subclass, Dictionary<long, double> Factors, Dictionary<long, string> Input, Dictionary<long, string> Units, Dictionary<long, string> OdorYesorNo, GrainFactorData Definitions, bool IsForcedToSampleGrade, bool isGradeOrBetter, string orBetterTextDesignation, long idkStage, List<string> specialGradeList, Dictionary<string, decimal> Stones)
        {
            factorValues = Factors;
            factorValueInput = Input;
            factorUnits = Units;
            factorOdorYesNo = OdorYesorNo;
            allDefinitions = Definitions;
            isForcedToSampleGrade = IsForcedToSampleGrade;
            IDKStage = idkStage;
            selectedSpecialGrades = specialGradeList;
            StonesValues = Stones;
            this.subclass = Subclass;
            // The class comes from the first subclass-type record whose SubclassId matches the
            // given subclass.
            this.class1 = allDefinitions.subclassTypes.Where(x => x.SubclassId == subclass.SubclassId).Select(x => x.Class).FirstOrDefault();
            this.commodity = allDefinitions.classTypes.Where(x => x.ClassId == class1.ClassId).Select(x => x.Commodity).FirstOrDefault();
            product = allDefinitions.commodityTypes.Where(x => x.CommodityId == commodity.CommodityId).Select(x => x.Product).FirstOrDefault();
            gradeData = DetermineGrade();
            gradeData.OfficalGradeText = SetOfficialGrade(isGradeOrBetter, orBetterTextDesignation);
            if (isForcedToSampleGrade)
            {
                gradeData.Grade = "Sample Grade";
            }
            if (isGradeOrBetter)
            {
                gradeData.Grade = orBetterTextDesignation;
            }
            SetIsGradedFlag(this.gradeData);
        }
        /// <summary>
        /// Unofficial grading from a grain code. The grade text comes from the caller's gradeInfo
        /// rather than the limits, and no factor is treated as required. Grade changes only through
        /// a Sample limit, a forced sample or the or-better designation; otherwise it stays null.
        /// IDKStage stays 0 and StonesValues stays the empty initial dictionary, so factor 255
        /// keeps all its limits and the stone branch is never taken.
        /// </summary>
        public GradeCalculator(string grainCode, Dictionary<long, double> Factors, Dictionary<long, string> Input, Dictionary<long, string> Units, Dictionary<long, string> OdorYesorNo, GrainFactorData Definitions, bool IsForcedToSampleGrade, bool isGradeOrBetter, string orBetterTextDesignation, string gradeInfo, List<string> specialGradeList)
        {
            factorValues = Factors;
            factorValueInput = Input;
            factorUnits = Units;
            factorOdorYesNo = OdorYesorNo;
            allDefinitions = Definitions;
            isForcedToSampleGrade = IsForcedToSampleGrade;
            isUnofficial = true;
            selectedSpecialGrades = specialGradeList;
            // GradeData and its collections are created here because DetermineGrade, which
            // normally creates them, is not called on this path.
            gradeData = new GradeData();
            gradeDictionary = new Dictionary<long, long>();
            gradeData.SpecialGrade = new Dictionary<string, long>();
            gradeData.Remarks = new Dictionary<string,decimal>();
            gradeData.CertificateText = new List<string>();
            // Finds the abbreviation whose text equals grainCode. With none, no limits are found
            // for any factor and SetUnofficialGrade returns an empty string.
            ACCAbbreviation acc = allDefinitions.accAbreviationTypes.Where(x => x.Abbreviation == grainCode).FirstOrDefault();
            
            if (acc != null)
            {
                // These three checks do not exclude each other. When an abbreviation carries more
                // than one id, a later block overwrites the class, commodity and product set by an
                // earlier one, so the commodity id, checked last, decides commodity and product.
                if (acc.SubclassId != null)
                {
                    subclass = allDefinitions.subclassTypes.Where(x => x.SubclassId == acc.SubclassId).FirstOrDefault();
                    class1 = allDefinitions.subclassTypes.Where(x => x.SubclassId == subclass.SubclassId).Select(x => x.Class).FirstOrDefault();
                    commodity = allDefinitions.classTypes.Where(x => x.ClassId == class1.ClassId).Select(x => x.Commodity).FirstOrDefault();
                    product = allDefinitions.commodityTypes.Where(x => x.CommodityId == commodity.CommodityId).Select(x => x.Product).FirstOrDefault();
                }
                if (acc.ClassId != null)
                {
                    class1 = allDefinitions.classTypes.Where(x => x.ClassId == acc.ClassId).FirstOrDefault();
                    commodity = allDefinitions.classTypes.Where(x => x.ClassId == class1.ClassId).Select(x => x.Commodity).FirstOrDefault();
                    product = allDefinitions.commodityTypes.Where(x => x.CommodityId == commodity.CommodityId).Select(x => x.Product).FirstOrDefault();
                }
                if (acc.CommodityId != null)
                {
                    commodity = allDefinitions.commodityTypes.Where(x => x.CommodityId == acc.CommodityId).FirstOrDefault();
                    product = allDefinitions.commodityTypes.Where(x => x.CommodityId == commodity.CommodityId).Select(x => x.Product).FirstOrDefault();
                }
            }
            // Factor ids are copied into a list and graded in the dictionary's enumeration order.
            // Every supplied factor is graded, whatever role it has for the type.
            List<long> reportFactors = new List<long>();
            if (factorValues != null)
            {
                foreach (KeyValuePair<long,double> item in factorValues)
                {
                    reportFactors.Add(item.Key);
                }
            }
            
            foreach(long id in reportFactors)
            {
                if (factorValues.ContainsKey(id))
                {
                    gradeData = GetGradeInfo(id, factorUnits[id], acc, gradeData);                        
                }
            }
            // The text is built from gradeInfo. gradeDictionary is filled on this path but never
            // read.
            gradeData.OfficalGradeText = SetUnofficialGrade(acc, isGradeOrBetter, orBetterTextDesignation, gradeInfo);
            if (isForcedToSampleGrade)
            {
                gradeData.Grade = "Sample Grade";
            }
            if (isGradeOrBetter)
            {
                gradeData.Grade = orBetterTextDesignation;
            }
            SetIsGradedFlag(this.gradeData);
        }

        /// <summary>
        /// Builds a new GradeData from the factor lists of the most specific type that is set.
        /// Factors are graded in four passes: required, optional, extra, then any supplied factor
        /// the type does not list. Each pass grades only factors that have a value. GetGradeInfo
        /// appends special grades and remarks in call order, so this pass order fixes their
        /// insertion order and decides which factor can clear isPlump last.
        /// </summary>
        public GradeData DetermineGrade()
        {
            GradeData gradeData = new GradeData();
            // gradeDictionary is replaced here, so grades from an earlier call are not carried
            // over.
            gradeDictionary = new Dictionary<long, long>();
            gradeData.SpecialGrade = new Dictionary<string, long>();
            gradeData.Remarks = new Dictionary<string, decimal>();
            gradeData.CertificateText = new List<string>();
            GetFactors factors = new GetFactors(allDefinitions);
            List<long> requiredIDs;
            List<long> optionalIDs;
            List<long> extraIDs;
            ACCAbbreviation acc;
            // Subclass wins over class, and class over commodity. acc is the first abbreviation
            // tied to that same level, and every limit lookup for this sample uses it.
            if (subclass != null)
            {
                // GetFactors supplies the required, optional and extra factor id lists for the
                // chosen type.
                requiredIDs = factors.GetRequireds(subclass);
                optionalIDs = factors.GetOptionals(subclass);
                extraIDs = factors.GetExtras(subclass);
                acc = allDefinitions.accAbreviationTypes.Where(x => x.SubclassId == subclass.SubclassId).FirstOrDefault();
            }
            else if (class1 != null)
            {
                requiredIDs = factors.GetRequireds(class1);
                optionalIDs = factors.GetOptionals(class1);
                extraIDs = factors.GetExtras(class1);
                acc = allDefinitions.accAbreviationTypes.Where(x => x.ClassId == class1.ClassId).FirstOrDefault();
            }
            else
            {
               requiredIDs = factors.GetRequireds(commodity);
               optionalIDs = factors.GetOptionals(commodity);
               extraIDs = factors.GetExtras(commodity);
               acc = allDefinitions.accAbreviationTypes.Where(x => x.CommodityId == commodity.CommodityId).FirstOrDefault();
            }            
            // Supplied factors that appear in none of the three lists are collected so the last
            // pass still grades them.
            List<long> extraFactorList = new List<long>();
            foreach (KeyValuePair<long, double> kvp in factorValues)
            {
                if (!requiredIDs.Contains(kvp.Key) && !optionalIDs.Contains(kvp.Key) && !extraIDs.Contains(kvp.Key))
                {
                    extraFactorList.Add(kvp.Key);
                }
            }
            // Grades from all four passes go into the same gradeDictionary, so a factor graded in
            // any pass can raise the overall grade.
            foreach (long id in requiredIDs)
            {
                if (factorValues.ContainsKey(id))
                {
                    gradeData = GetGradeInfo(id, factorUnits[id], acc, gradeData);                    
                }
                else
                {
                    // A missing required factor does not stop grading. The other factors are still
                    // processed, and only the final grade string is replaced below.
                    IsRequiredsComplete = false;
                }
            }
            foreach (long id in optionalIDs)
            {
                if (factorValues.ContainsKey(id))
                {
                    gradeData = GetGradeInfo(id, factorUnits[id], acc, gradeData);
                }
            }
            foreach (long id in extraIDs)
            {
                if (factorValues.ContainsKey(id))
                {
                    gradeData = GetGradeInfo(id, factorUnits[id], acc, gradeData);
                }
            }
            foreach (long id in extraFactorList)
            {
                if (factorValues.ContainsKey(id))
                {
                    gradeData = GetGradeInfo(id, factorUnits[id], acc, gradeData);
                }
            }

            // A Sample limit met by any factor has already set Grade to Sample Grade, and this
            // check keeps it. Otherwise the highest numeric grade over all factors becomes the
            // grade; for example, per-factor grades 1, 3 and 2 give "3". With no factor graded the
            // result is "0", which SetOfficialGrade treats like a missing grade.
            if (gradeData.Grade != "Sample Grade")
            {
                long maxGradeValue = 0;
                // Only numeric grades reach this dictionary, because limits graded Sample or None
                // branch off before Convert.ToInt64.
                foreach (KeyValuePair<long, long> kvp in gradeDictionary)
                {
                    if (kvp.Value > maxGradeValue)
                    {
                        maxGradeValue = kvp.Value;
                    }
                }
                gradeData.Grade = maxGradeValue.ToString();
            }

            // The grade is replaced with the type name even after Sample Grade was set, so a
            // missing required factor always shows the name. SetOfficialGrade recognises this case
            // by comparing Grade with that same name.
            if (!IsRequiredsComplete)
            {
                if (subclass != null)
                {
                    gradeData.Grade = subclass.Name;
                }
                else if (class1 != null)
                {
                    gradeData.Grade = class1.Name;
                }
                else
                {
                    gradeData.Grade = commodity.Name;
                }
            }

            return gradeData;
        }
        /// <summary>
        /// Grades one factor and merges the outcome into data, which it also returns. It selects
        /// the matching active limits sorted by Grade as text, descending, which puts Sample and
        /// None ahead of the digits and higher numbers ahead of lower ones. For most limit kinds,
        /// each limit the value satisfies overwrites the factor's gradeDictionary entry, so the
        /// last satisfied limit, the lowest grade number, decides. Remarks and special grades from
        /// every satisfied limit are added. factorValues must hold factorID.
        /// </summary>
        public GradeData GetGradeInfo(long factorID, string units, ACCAbbreviation acc, GradeData data)
        {
            List<Limit> factorLimitList = new List<Limit>();
            // Official grading needs the limit's unit to match the factor's unit, compared
            // ignoring case; unofficial grading takes limits of any unit for the factor. Without
            // an abbreviation the list stays empty, and only formatting, certificate text and
            // flags are produced.
            if (!isUnofficial)
            {
                if (acc != null)
                {
                    factorLimitList = allDefinitions.factorLimits.Where(x => x.FactorId == factorID && x.ACCAbbreviationId == acc.ACCAbbreviationId && x.UnitOfMeasure.ToLower() == units.ToLower() && x.IsActive == true).OrderByDescending(x => x.Grade).ToList();
                }
            }
            else
            {
                if (acc != null)
                {
                    factorLimitList = allDefinitions.factorLimits.Where(x => x.FactorId == factorID && x.ACCAbbreviationId == acc.ACCAbbreviationId && x.IsActive == true).OrderByDescending(x => x.Grade).ToList();
                }
            }
                       
            // The factor definition is needed later for its certificate text and abbreviation, so
            // it is looked up even when no limit applies.
            Factor factor = allDefinitions.factors.Where(x => x.FactorId == factorID).FirstOrDefault();
            // For abbreviation 97 and factor 562, the limits are split by IsCustom. The custom
            // limits are kept only when factor 240 has a value and none of the listed factors that
            // are present exceeds it. For example, 240 = 5.0 with 67 = 4.2 and 168 = 6.1 leaves
            // only the non-custom limits, because 6.1 is above 5.0.
            if ((acc != null) && (acc.ACCAbbreviationId == 97) && (factorID == 562))
            {
                if (factorValues.ContainsKey(240))
                 {
                    bool glutenNotExceeded = true;
                    double glutenValue = factorValues[240];
                    List<double> foreignMaterials = new List<double>();
                    if(factorValues.ContainsKey(67))
                    {
                        foreignMaterials.Add(factorValues[67]);                            
                    }
                    if (factorValues.ContainsKey(168))
                    {
                        foreignMaterials.Add(factorValues[168]);                            
                    }
                    if (factorValues.ContainsKey(241))
                    {
                        foreignMaterials.Add(factorValues[241]);                            
                    }
                    if (factorValues.ContainsKey(236))
                    {
                        foreignMaterials.Add(factorValues[236]);                            
                    }
                    if (factorValues.ContainsKey(506))
                    {
                        foreignMaterials.Add(factorValues[506]);                            
                    }
                    if (factorValues.ContainsKey(526))
                    {
                        foreignMaterials.Add(factorValues[526]);                            
                    }
                    if (factorValues.ContainsKey(656))
                    {
                        foreignMaterials.Add(factorValues[656]);                            
                    }
                    if (factorValues.ContainsKey(655))
                    {
                        foreignMaterials.Add(factorValues[655]);                            
                    }
                    if (factorValues.ContainsKey(567))
                    {
                        foreignMaterials.Add(factorValues[567]);                            
                    }
                    // With none of the listed factors present, glutenNotExceeded stays true and the custom
                    // limits apply.
                    foreach (double item in foreignMaterials)
                    {
                        // A listed factor must be strictly above the factor 240 value to switch to
                        // the non-custom limits; an equal value keeps the custom ones.
                        if (item > glutenValue)
                        {
                            glutenNotExceeded = false;
                        }
                    }
                    if(glutenNotExceeded)
                    {
                        factorLimitList = factorLimitList.Where(x => x.IsCustom == true).ToList();
                    }
                    else
                    {
                        factorLimitList = factorLimitList.Where(x => x.IsCustom == false).ToList();
                    }
                 }
                 else
                 {
                     // Without a value for factor 240 there is nothing to compare against, so the
                     // non-custom limits are used.
                     factorLimitList = factorLimitList.Where(x => x.IsCustom == false).ToList();
                 }
                
            }

            // For factor 521 with any stone measurement, the normal limit list is replaced by the
            // abbreviation's active limits in the units present, ct and/or %, merged and re-sorted
            // by grade. This path reads acc.ACCAbbreviationId, so an abbreviation must exist.
            bool isDoubleStone = false;
            if((factorID == 521) && (StonesValues.Count > 0))
            {
                List<Limit> stonesLimits = new List<Limit>();
                if (StonesValues.ContainsKey("ct"))
                {
                    stonesLimits.AddRange(allDefinitions.factorLimits.Where(x => x.FactorId == factorID && x.ACCAbbreviationId == acc.ACCAbbreviationId && x.UnitOfMeasure.ToLower() == "ct" && x.IsActive == true).OrderByDescending(x => x.Grade).ToList());
                }
                if (StonesValues.ContainsKey("%"))
                {
                    stonesLimits.AddRange(allDefinitions.factorLimits.Where(x => x.FactorId == factorID && x.ACCAbbreviationId == acc.ACCAbbreviationId && x.UnitOfMeasure.ToLower() == "%" && x.IsActive == true).OrderByDescending(x => x.Grade).ToList());
                }
                factorLimitList = stonesLimits.OrderByDescending(x => x.Grade).ToList();
                // Two stone entries make a double stone. A single entry is graded by the normal
                // loop, using only that unit's limits.
                if(StonesValues.Count == 2)
                {
                    isDoubleStone = true;
                }
            }
            // The value is first formatted with an empty precision, which FormatData does not
            // recognise, so it returns the text as entered. The limit loop then reformats the
            // value with each limit's own precision.
            InspectionFactorData ifd = new InspectionFactorData();
            ifd.FactorId = factorID;
            ifd.Value = factorValues[factorID];
            ifd.Precision = "";
            ifd.DisplayValue = FormatData(ifd);

            InspectionRemarksSpecialGrades irsg = new InspectionRemarksSpecialGrades();
            irsg.FactorId = factorID;
            if(factorID == 348)
            {
                irsg.OdorYesNo = factorOdorYesNo[factorID];
            }
            // A blank entry is shown as "0". This value survives only when no limit follows,
            // because the loop reformats it.
            if (string.IsNullOrWhiteSpace(ifd.DisplayValue))
            {
                ifd.DisplayValue = "0";
            }

            // Factor 255 keeps only the minimum limits for the current stage. Stage 100 uses the
            // stage-2 limits, and any other stage keeps the whole list.
            if(factorID == 255)
            {
                if(IDKStage == 1)
                {
                    factorLimitList = factorLimitList.Where(x => x.Min_Max == "min_Stage1").ToList();
                }
                else if(IDKStage == 2)
                {
                    factorLimitList = factorLimitList.Where(x => x.Min_Max == "min_Stage2").ToList();
                }
                else if(IDKStage == 100)
                {
                    factorLimitList = factorLimitList.Where(x => x.Min_Max == "min_Stage2").ToList();
                }
            }

            // In the double-stone case CheckStones does the grading and writes directly into data
            // and FactorDataList. The normal loop, certificate text, flag update and this factor's
            // FactorDataList entry are all skipped.
            if (isDoubleStone)
            {
                CheckStones(factorLimitList, data);
            }
            else
            {
                // Each limit reformats the value with its own precision. As a result, the display
                // value ends up reflecting the last limit in the list, and so does ifd.Value
                // itself for half and third precisions. Comparisons below still use the raw
                // factorValues entry.
                foreach (Limit limit in factorLimitList)
                {   
                    ifd.Precision = limit.Precision;
                    ifd.DisplayValue = FormatData(ifd);
                    // When the entered text is blank under an N/A or unknown precision, the
                    // number's default string is shown instead.
                    if (string.IsNullOrWhiteSpace(ifd.DisplayValue))
                    {
                        ifd.DisplayValue = ifd.Value.ToString();
                    }
                    // A limit with a threshold is checked according to its Min_Max kind. A limit
                    // without one applies its remarks and special grade unconditionally in the
                    // final else branch.
                    if (!string.IsNullOrWhiteSpace(limit.GradeLimitValue))
                    {
                        // For stage minimums only the first such limit is examined: the break
                        // after this block leaves the loop whether or not the value reached the
                        // threshold.
                        if(limit.Min_Max == "min_Stage1" || limit.Min_Max == "min_Stage2")
                        {
                            if (factorValues[factorID] >= Convert.ToDouble(limit.GradeLimitValue))
                            {
                                // A Sample limit marks the whole result Sample Grade. A None limit
                                // in this branch records nothing. Any other Grade must parse as a
                                // whole number for Convert.ToInt64.
                                if (limit.Grade != "Sample")
                                {
                                    if (limit.Grade != "None")
                                    {
                                        // The factor's grade is overwritten if an earlier limit
                                        // set it and added otherwise. Remarks and special grades
                                        // are handled the same way in both arms.
                                        if (gradeDictionary.ContainsKey(factorID))
                                        {
                                            gradeDictionary[factorID] = Convert.ToInt64(limit.Grade);

                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                // A %%value%% placeholder is filled with the
                                                // formatted value, and the remark is stored with the
                                                // value as a decimal; other remarks are stored with
                                                // 0. A remark text that is already present is
                                                // skipped, so the same text from two limits or
                                                // factors appears once.
                                                string remark = limit.Remarks;
                                                if (limit.Remarks.Contains("%%value%%"))
                                                {
                                                    remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                    }
                                                }
                                                else
                                                {
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, 0);
                                                    }
                                                }
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                // XX in a special-grade name is filled with the
                                                // formatted value. Names must be unique across the
                                                // whole sample, because Dictionary.Add throws on a
                                                // key already present.
                                                string specialGradeName = limit.SpecialGrade;
                                                if (limit.SpecialGrade.Contains("XX"))
                                                {
                                                    specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                }
                                                data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                            }
                                        }
                                        else
                                        {
                                            gradeDictionary.Add(factorID, Convert.ToInt64(limit.Grade));
                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                string remark = limit.Remarks;
                                                if (limit.Remarks.Contains("%%value%%"))
                                                {
                                                    remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                    }
                                                }
                                                else
                                                {
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, 0);
                                                    }
                                                }
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                string specialGradeName = limit.SpecialGrade;
                                                if (limit.SpecialGrade.Contains("XX"))
                                                {
                                                    specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                }
                                                data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Sample Grade set here survives in DetermineGrade, which
                                    // skips the numeric maximum when it sees this value.
                                    data.Grade = "Sample Grade";
                                    if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                    {
                                        string remark = limit.Remarks;
                                        if (limit.Remarks.Contains("%%value%%"))
                                        {
                                            remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                            if (!data.Remarks.ContainsKey(remark))
                                            {
                                                data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                            }
                                        }
                                        else
                                        {
                                            if (!data.Remarks.ContainsKey(remark))
                                            {
                                                data.Remarks.Add(remark, 0);
                                            }
                                        }
                                    }
                                    if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                    {
                                        string specialGradeName = limit.SpecialGrade;
                                        if (limit.SpecialGrade.Contains("XX"))
                                        {
                                            specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                        }
                                        data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                    }
                                }
                            }
                            break;
                        }
                        else if (limit.Min_Max == "equal")
                        {
                            // Equal limits apply only when the raw value exactly matches the
                            // threshold as doubles; for example, a threshold of "0" matches only
                            // 0.0.
                            if (factorValues[factorID] == Convert.ToDouble(limit.GradeLimitValue))
                            {
                                // For factor 348, the matched limit object's Grade is rewritten
                                // from the odor answer before it is read: Yes makes it Sample and
                                // No makes it 1. Any other answer leaves the stored grade as it
                                // was.
                                if (factorID == 348)
                                {
                                    if (factorOdorYesNo[factorID] == "Yes")
                                    {
                                        limit.Grade = "Sample";
                                    }
                                    else if (factorOdorYesNo[factorID] == "No")
                                    {
                                        limit.Grade = "1";
                                    }
                                }
                                if (limit.Grade != "Sample")
                                {
                                    if (limit.Grade != "None")
                                    {
                                        if (gradeDictionary.ContainsKey(factorID))
                                        {
                                            gradeDictionary[factorID] = Convert.ToInt64(limit.Grade);

                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                string remark = limit.Remarks;
                                                if (limit.Remarks.Contains("%%value%%"))
                                                {
                                                    remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                    }
                                                }
                                                else
                                                {
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, 0);
                                                    }
                                                }
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                string specialGradeName = limit.SpecialGrade;
                                                if (limit.SpecialGrade.Contains("XX"))
                                                {
                                                    specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                }
                                                data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                            }
                                        }
                                        else
                                        {
                                            gradeDictionary.Add(factorID, Convert.ToInt64(limit.Grade));
                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                string remark = limit.Remarks;
                                                if (limit.Remarks.Contains("%%value%%"))
                                                {
                                                    remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                    }
                                                }
                                                else
                                                {
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, 0);
                                                    }
                                                }
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                string specialGradeName = limit.SpecialGrade;
                                                if (limit.SpecialGrade.Contains("XX"))
                                                {
                                                    specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                }
                                                data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    data.Grade = "Sample Grade";
                                    if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                    {
                                        string remark = limit.Remarks;
                                        if (limit.Remarks.Contains("%%value%%"))
                                        {
                                            remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                            if (!data.Remarks.ContainsKey(remark))
                                            {
                                                data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                            }
                                        }
                                        else
                                        {
                                            bool addIt = true;
                                            // For factor 348, a remark without a placeholder from
                                            // the limit whose threshold is "0" is not added under
                                            // a Sample result.
                                            if (limit.FactorId == 348 && limit.GradeLimitValue == "0")
                                            {
                                                addIt = false;
                                            }
                                            if (addIt)
                                            {
                                                if (!data.Remarks.ContainsKey(remark))
                                                {
                                                    data.Remarks.Add(remark, 0);
                                                }
                                            }
                                        }
                                    }
                                    if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                    {
                                        string specialGradeName = limit.SpecialGrade;
                                        if (limit.SpecialGrade.Contains("XX"))
                                        {
                                            specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                        }
                                        data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                    }
                                }
                            }
                        }
                        else if (limit.Min_Max == "max")
                        {
                            // Max limits. Take limits grade 3 max 7.0, grade 2 max 4.0 and grade 1
                            // max 2.0, visited in that order. A value of 3.5 sets grade 3, then
                            // grade 2, and exceeding the grade 1 limit changes nothing, so the
                            // factor grades 2. When a value exceeds a limit, that limit applies
                            // only if it is the only limit in the list.
                            if (factorValues[factorID] > Convert.ToDouble(limit.GradeLimitValue))
                            {
                                if (factorLimitList.Count() <= 1)
                                {
                                    if (limit.Grade != "Sample")
                                    {
                                        if (limit.Grade != "None")
                                        {
                                            if (gradeDictionary.ContainsKey(factorID))
                                            {
                                                gradeDictionary[factorID] = Convert.ToInt64(limit.Grade);

                                                if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                                {
                                                    string remark = limit.Remarks;
                                                    if (limit.Remarks.Contains("%%value%%"))
                                                    {
                                                        remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                        if (!data.Remarks.ContainsKey(remark))
                                                        {
                                                            data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (!data.Remarks.ContainsKey(remark))
                                                        {
                                                            data.Remarks.Add(remark, 0);
                                                        }
                                                    }
                                                }
                                                if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                                {
                                                    string specialGradeName = limit.SpecialGrade;
                                                    if (limit.SpecialGrade.Contains("XX"))
                                                    {
                                                        specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                    }
                                                    data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                                }
                                            }
                                            else
                                            {
                                                gradeDictionary.Add(factorID, Convert.ToInt64(limit.Grade));
                                                if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                                {
                                                    string remark = limit.Remarks;
                                                    if (limit.Remarks.Contains("%%value%%"))
                                                    {
                                                        remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                        if (!data.Remarks.ContainsKey(remark))
                                                        {
                                                            data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (!data.Remarks.ContainsKey(remark))
                                                        {
                                                            data.Remarks.Add(remark, 0);
                                                        }
                                                    }
                                                    
                                                }
                                                if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                                {
                                                    string specialGradeName = limit.SpecialGrade;
                                                    if (limit.SpecialGrade.Contains("XX"))
                                                    {
                                                        specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                    }
                                                    data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // In this None case, exceeding the lone limit adds no
                                            // Plump remark and no Plump or Thin special grade.
                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                string remark = limit.Remarks;
                                                if (remark != "Plump")
                                                {
                                                    if (limit.Remarks.Contains("%%value%%"))
                                                    {
                                                        remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                        if (!data.Remarks.ContainsKey(remark))
                                                        {
                                                            data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if (!data.Remarks.ContainsKey(remark))
                                                        {
                                                            data.Remarks.Add(remark, 0);
                                                        }
                                                    }
                                                }  
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                string specialGradeName = limit.SpecialGrade;
                                                if (specialGradeName != "Plump" && specialGradeName != "Thin")
                                                {
                                                    if (limit.SpecialGrade.Contains("XX"))
                                                    {
                                                        specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                    }
                                                    data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                                }
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Exceeding a lone Sample limit makes the whole result
                                        // Sample Grade, along with that limit's remarks and
                                        // special grade.
                                        data.Grade = "Sample Grade";
                                        if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                        {
                                            string remark = limit.Remarks;
                                            if (limit.Remarks.Contains("%%value%%"))
                                            {
                                                remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                if (!data.Remarks.ContainsKey(remark))
                                                {
                                                    data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                }
                                            }
                                            else
                                            {
                                                if (!data.Remarks.ContainsKey(remark))
                                                {
                                                    data.Remarks.Add(remark, 0);
                                                }
                                            }
                                        }
                                        if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                        {
                                            string specialGradeName = limit.SpecialGrade;
                                            if (limit.SpecialGrade.Contains("XX"))
                                            {
                                                specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                            }
                                            data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Within the threshold, this limit becomes the factor's current
                                // grade, and a later, stricter limit may still lower it.
                                if (limit.Grade != "Sample")
                                {
                                    if (limit.Grade != "None")
                                    {
                                        if (gradeDictionary.ContainsKey(factorID))
                                        {
                                            gradeDictionary[factorID] = Convert.ToInt64(limit.Grade);
                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                string remark = limit.Remarks;
                                                if (limit.Remarks.Contains("%%value%%"))
                                                {
                                                    remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                    }
                                                }
                                                else
                                                {
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, 0);
                                                    }
                                                }
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                string specialGradeName = limit.SpecialGrade;
                                                if (limit.SpecialGrade.Contains("XX"))
                                                {
                                                    specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                }
                                                data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                            }
                                        }
                                        else
                                        {
                                            gradeDictionary.Add(factorID, Convert.ToInt64(limit.Grade));
                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                string remark = limit.Remarks;
                                                if (limit.Remarks.Contains("%%value%%"))
                                                {
                                                    remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                    }
                                                }
                                                else
                                                {
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, 0);
                                                    }
                                                }
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                string specialGradeName = limit.SpecialGrade;
                                                if (limit.SpecialGrade.Contains("XX"))
                                                {
                                                    specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                }
                                                data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // A None limit within its threshold adds remarks and
                                        // special grades but no numeric grade. Plump sets isPlump
                                        // and any other special grade clears it. Factors 184 and
                                        // 220 do not add their non-Plump special grade to the
                                        // result, but they still clear the flag.
                                        if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                        {
                                            string remark = limit.Remarks;
                                            if (limit.Remarks.Contains("%%value%%"))
                                            {
                                                remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                if (!data.Remarks.ContainsKey(remark))
                                                {
                                                    data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                }
                                            }
                                            else
                                            {
                                                if (!data.Remarks.ContainsKey(remark))
                                                {
                                                    data.Remarks.Add(remark, 0);
                                                }
                                            }
                                        }
                                        if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                        {
                                            string specialGradeName = limit.SpecialGrade;
                                            if (limit.SpecialGrade.Contains("XX"))
                                            {
                                                specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                            }
                                            if(specialGradeName == "Plump")
                                            {
                                                this.isPlump = true;
                                                data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                            }
                                            else
                                            {
                                                if (factorID != 184 && factorID != 220)
                                                {
                                                    data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                                }
                                                this.isPlump = false;
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    data.Grade = "Sample Grade";
                                    if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                    {
                                        string remark = limit.Remarks;
                                        if (limit.Remarks.Contains("%%value%%"))
                                        {
                                            remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                            if (!data.Remarks.ContainsKey(remark))
                                            {
                                                data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                            }
                                        }
                                        else
                                        {
                                            if (!data.Remarks.ContainsKey(remark))
                                            {
                                                data.Remarks.Add(remark, 0);
                                            }
                                        }
                                    }
                                    if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                    {
                                        string specialGradeName = limit.SpecialGrade;
                                        if (limit.SpecialGrade.Contains("XX"))
                                        {
                                            specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                        }
                                        data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                    }
                                }
                            }
                        }
                        else
                        {
                            // Any other Min_Max value is treated as a minimum that the value must
                            // reach. With limits grade 3 min 50, grade 2 min 54 and grade 1 min
                            // 58, a value of 55 applies grade 3, then grade 2, fails at 58, and
                            // the factor grades 2.
                            if (factorValues[factorID] >= Convert.ToDouble(limit.GradeLimitValue))
                            {
                                if (limit.Grade != "Sample")
                                {
                                    if (limit.Grade != "None")
                                    {
                                        if (gradeDictionary.ContainsKey(factorID))
                                        {
                                            gradeDictionary[factorID] = Convert.ToInt64(limit.Grade);

                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                string remark = limit.Remarks;
                                                if (limit.Remarks.Contains("%%value%%"))
                                                {
                                                    remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                    }
                                                }
                                                else
                                                {
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, 0);
                                                    }
                                                }
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                string specialGradeName = limit.SpecialGrade;
                                                if (limit.SpecialGrade.Contains("XX"))
                                                {
                                                    specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                }
                                                data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                                // When Extra-Heavy comes through this arm, any Heavy
                                                // special grade already recorded is dropped, so only
                                                // Extra-Heavy remains.
                                                if (specialGradeName == "Extra-Heavy")
                                                {
                                                    data.SpecialGrade.Remove("Heavy");
                                                }
                                            }
                                        }
                                        else
                                        {
                                            gradeDictionary.Add(factorID, Convert.ToInt64(limit.Grade));
                                            if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                            {
                                                string remark = limit.Remarks;
                                                if (limit.Remarks.Contains("%%value%%"))
                                                {
                                                    remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                    }
                                                }
                                                else
                                                {
                                                    if (!data.Remarks.ContainsKey(remark))
                                                    {
                                                        data.Remarks.Add(remark, 0);
                                                    }
                                                }
                                            }
                                            if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                            {
                                                string specialGradeName = limit.SpecialGrade;
                                                if (limit.SpecialGrade.Contains("XX"))
                                                {
                                                    specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                                }
                                                
                                                    data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                                
                                            }
                                        }
                                    }
                                    else
                                    {
                                        if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                        {
                                            string remark = limit.Remarks;
                                            if (limit.Remarks.Contains("%%value%%"))
                                            {
                                                remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                                if (!data.Remarks.ContainsKey(remark))
                                                {
                                                    data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                                }
                                            }
                                            else
                                            {
                                                if (!data.Remarks.ContainsKey(remark))
                                                {
                                                    data.Remarks.Add(remark, 0);
                                                }
                                            }
                                        }
                                        if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                        {
                                            string specialGradeName = limit.SpecialGrade;
                                            if (limit.SpecialGrade.Contains("XX"))
                                            {
                                                specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                            }
                                            data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                        }
                                    }
                                }
                                else
                                {
                                    data.Grade = "Sample Grade";
                                    if (!string.IsNullOrWhiteSpace(limit.Remarks))
                                    {
                                        string remark = limit.Remarks;
                                        if (limit.Remarks.Contains("%%value%%"))
                                        {
                                            remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                            if (!data.Remarks.ContainsKey(remark))
                                            {
                                                data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                            }
                                        }
                                        else
                                        {
                                            if (!data.Remarks.ContainsKey(remark))
                                            {
                                                data.Remarks.Add(remark, 0);
                                            }
                                        }
                                    }
                                    if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                                    {
                                        string specialGradeName = limit.SpecialGrade;
                                        if (limit.SpecialGrade.Contains("XX"))
                                        {
                                            specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                                        }
                                        data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Limits with no threshold always contribute their remarks and special
                        // grade, but never a grade.
                        if (!string.IsNullOrWhiteSpace(limit.Remarks))
                        {
                            string remark = limit.Remarks;
                            if (limit.Remarks.Contains("%%value%%"))
                            {
                                remark = limit.Remarks.Replace("%%value%%", ifd.DisplayValue);
                                if (!data.Remarks.ContainsKey(remark))
                                {
                                    data.Remarks.Add(remark, Convert.ToDecimal(ifd.Value));
                                }
                            }
                            else
                            {
                                if (!data.Remarks.ContainsKey(remark))
                                {
                                    data.Remarks.Add(remark, 0);
                                }
                            }
                        }
                        if (!string.IsNullOrWhiteSpace(limit.SpecialGrade))
                        {
                            string specialGradeName = limit.SpecialGrade;
                            if (limit.SpecialGrade.Contains("XX"))
                            {
                                specialGradeName = limit.SpecialGrade.Replace("XX", ifd.DisplayValue);
                            }
                            data.SpecialGrade.Add(specialGradeName, limit.FactorId);
                        }
                    }
                }
            }
            

            // Certificate lines come only from factors whose definition has certificate text.
            // Factors 350, 390 and 522 add the text as it is, and 159, 216 and 614 add the
            // abbreviation. Factor 146 adds the text and also keeps it on the factor data.
            if (!isDoubleStone)
            {
                if (!string.IsNullOrWhiteSpace(factor.CertificateText))
                {
                    if ((factor.FactorId == 350) || (factor.FactorId == 390) || (factor.FactorId == 522))
                    {
                        // These checks are independent of each other and of the XX check below, so
                        // one factor can add more than one line.
                        data.CertificateText.Add(factor.CertificateText);
                    }
                    if (factor.FactorId == 159)
                    {
                        data.CertificateText.Add(factor.Abbreviation);
                    }
                    if (factor.FactorId == 216)
                    {
                        data.CertificateText.Add(factor.Abbreviation);
                    }
                    if (factor.FactorId == 614)
                    {
                        data.CertificateText.Add(factor.Abbreviation);
                    }
                    if (factor.FactorId == 146)
                    {
                        data.CertificateText.Add(factor.CertificateText);
                        ifd.CertificateText = factor.CertificateText;
                    }
                    // XX marks a template. Factor 209 under unofficial grading gets a
                    // falling-number line, and factor 376 gets a five-point percentage band. Every
                    // other factor has XX, MM and UU filled in.
                    if (factor.CertificateText.Contains("XX"))
                    {
                        if ((factor.FactorId == 209) && (isUnofficial))
                        {
                            // The falling-number line uses the raw value's default string rather
                            // than the formatted display value.
                            string certText = "Falling Number " + factorValues[209];
                            data.CertificateText.Add(certText);
                            ifd.CertificateText = certText;
                        }
                        else if(ifd.FactorId == 376)
                        {
                            // The band comes from the display value parsed as a whole number, so
                            // that factor's precision must produce an integer string. For example,
                            // "72" gives "Plump 71 to 75 percent.". A value above 100 adds an
                            // empty line.
                            int plumpPercent = Convert.ToInt32(ifd.DisplayValue);
                            string plump = "";
                            if (plumpPercent < 50)
                            {
                                plump = "Plump Below 50 percent.";
                            }
                            else if (plumpPercent <= 55)
                            {
                                plump = "Plump 50 to 55 percent.";                                
                            }
                            else if (plumpPercent <= 60)
                            {
                                plump = "Plump 56 to 60 percent.";                                
                            }
                            else if (plumpPercent <= 65)
                            {
                                plump = "Plump 61 to 65 percent.";                                
                            }
                            else if (plumpPercent <= 70)
                            {
                                plump = "Plump 66 to 70 percent.";                                
                            }
                            else if (plumpPercent <= 75)
                            {
                                plump = "Plump 71 to 75 percent.";                                
                            }
                            else if (plumpPercent <= 80)
                            {
                                plump = "Plump 76 to 80 percent.";                                
                            }
                            else if (plumpPercent <= 85)
                            {
                                plump = "Plump 81 to 85 percent.";                                
                            }
                            else if (plumpPercent <= 90)
                            {
                                plump = "Plump 86 to 90 percent.";
                            }
                            else if (plumpPercent <= 95)
                            {
                                plump = "Plump 91 to 95 percent.";
                            }
                            else if (plumpPercent <= 100)
                            {
                                plump = "Plump 96 to 100 percent.";
                            }
                            data.CertificateText.Add(plump);
                            ifd.CertificateText = plump;
                        }
                        else
                        {
                            string certText = factor.CertificateText.Replace("XX", ifd.DisplayValue);
                            // MM becomes a moisture-basis phrase for the SF and SAF abbreviations
                            // and is removed otherwise. UU becomes the factor's unit.
                            if (certText.Contains("MM"))
                            {
                                if (acc != null && acc.Abbreviation == "SF")
                                {
                                    certText = certText.Replace("MM", ", 10 percent moisture basis");
                                }
                                else if (acc != null && acc.Abbreviation == "SAF")
                                {
                                    certText = certText.Replace("MM", ", 8 percent moisture basis");
                                }
                                else
                                {
                                    certText = certText.Replace("MM", string.Empty);
                                }
                            }
                            if (certText.Contains("UU"))
                            {
                                certText = certText.Replace("UU", units);
                            }                            
                            data.CertificateText.Add(certText);
                            ifd.CertificateText = certText;
                        }
                    }
                    else if (factor.CertificateText == "IDK")
                    {
                        data.CertificateText.Add(factor.Abbreviation);
                    }
                }

                // The flags are read from every special grade collected so far, not just this
                // factor's, so isHeavy, isExtraHeavy and isSmutty never turn off once set. Smutty
                // overrides Light Smutty: it clears that flag and removes the key.
                if (data.SpecialGrade.ContainsKey("Heavy"))
                {
                    this.isHeavy = true;
                }
                if (data.SpecialGrade.ContainsKey("Extra-Heavy"))
                {
                    this.isExtraHeavy = true;
                }
                if (data.SpecialGrade.ContainsKey("Light Smutty"))
                {
                    this.isLightSmutty = true;
                }
                if(data.SpecialGrade.ContainsKey("Smutty"))
                {
                    isSmutty = true;
                    this.isLightSmutty = false;
                    if(data.SpecialGrade.ContainsKey("Light Smutty"))
                    {
                        data.SpecialGrade.Remove("Light Smutty");
                    }
                }
                // Every factor graded outside the double-stone case is recorded here, and
                // SetOfficialGrade searches this list later.
                FactorDataList.Add(ifd);
            }
            return data;
        }
        public GradeData GetRemarks(long factorID, ACCAbbreviation acc, GradeData data)
        {
            return data;
        }
        /// <summary>
        /// Builds the official grade text from gradeData and the flags. It writes U.S., then Sample
        /// Grade, the or-better designation, or No. and the grade, then the first set flag among
        /// Plump, Heavy and Extra-Heavy, then the type name. For example, grade 2 with isHeavy
        /// gives "U.S. No. 2 Heavy T" for type name T. It also adds the caller's special grades to
        /// gradeData.SpecialGrade and may change gradeData.Grade.
        /// </summary>
        public string SetOfficialGrade(bool isOrBetter, string gradeTextDesignation)
        {
            // The most specific type that is set supplies the name used in the text and compared
            // with Grade.
            string typeName = "";
            if (subclass != null)
            {
                typeName = subclass.Name;
            }
            else if (class1 != null)
            {
                typeName = class1.Name;
            }
            else
            {
                typeName = commodity.Name;
            }
            string officialGradeText = "U.S. ";

            // Sample wording wins over or-better. For Mixed Grain the No. part is left out
            // entirely, leaving only U.S. and the name.
            if (this.gradeData.Grade == "Sample Grade" || this.isForcedToSampleGrade)
            {
                if (isPlump)
                {
                    officialGradeText = officialGradeText + "Sample Grade Plump";
                }
                else if (isHeavy)
                {
                    officialGradeText = officialGradeText + "Sample Grade Heavy";
                }
                else if (isExtraHeavy)
                {
                    officialGradeText = officialGradeText + "Sample Grade Extra-Heavy";
                }
                else
                {
                    officialGradeText = officialGradeText + "Sample Grade";
                }
            }
            else if (isOrBetter)
            {
                if (isPlump)
                {
                    officialGradeText = officialGradeText + gradeTextDesignation + " Plump" ;
                }
                else if (isHeavy)
                {
                    officialGradeText = officialGradeText + gradeTextDesignation + " Heavy";
                }
                else if (isExtraHeavy)
                {
                    officialGradeText = officialGradeText + gradeTextDesignation + " Extra-Heavy";
                }
                else
                {
                    officialGradeText = officialGradeText + gradeTextDesignation;
                }
            }
            else
            {
                if (typeName != "Mixed Grain")
                {
                    if (isPlump)
                    {
                        officialGradeText = officialGradeText + "No. " + this.gradeData.Grade + " Plump";
                    }
                    else if (isHeavy)
                    {
                        officialGradeText = officialGradeText + "No. " + this.gradeData.Grade + " Heavy";
                    }
                    else if (isExtraHeavy)
                    {
                        officialGradeText = officialGradeText + "No. " + this.gradeData.Grade + " Extra-Heavy";
                    }
                    else
                    {
                        officialGradeText = officialGradeText + "No. " + this.gradeData.Grade;
                    }
                }
            }
            // The type name is always appended here, and the blocks below may then replace the
            // whole string.
            officialGradeText = officialGradeText + " " + typeName;
            // Grade equals the type name when a required factor was missing, and it is "0" when no
            // factor produced a numeric grade. In either case the text is rebuilt: Mixed Grain may
            // become a graded Mixed Grain, while other types lose the U.S. prefix and show only
            // their flag word before the name.
            if (typeName == gradeData.Grade || gradeData.Grade == "0")
            {
                if (typeName == "Mixed Grain")
                {
                    // Presence is judged from FactorDataList, which holds each factor GetGradeInfo
                    // processed, not from factorValues. With both factors, grade becomes "1", or
                    // the sample form when forced.
                    InspectionFactorData containsWheat = FactorDataList.Where(x => x.FactorId == 289).FirstOrDefault();
                    InspectionFactorData containsOats = FactorDataList.Where(x => x.FactorId == 562).FirstOrDefault();
                    if ((containsWheat != null) && (containsOats != null))
                    {
                        if (isForcedToSampleGrade)
                        {
                            officialGradeText = "U.S. Sample Grade Mixed Grain";
                            gradeData.Grade = "Sample Grade";
                        }
                        else
                        {
                            officialGradeText = "U.S. Mixed Grain";
                            gradeData.Grade = "1";
                        }
                    }
                    else
                    {
                        // Mixed Grain without both factors shows only its name, with no U.S.
                        // prefix and no flag word.
                        officialGradeText = typeName;
                    }
                }
                else
                {
                    officialGradeText = "";
                    if (isPlump)
                    {
                        officialGradeText = "Plump ";
                    }
                    else if (isHeavy)
                    {
                        officialGradeText = "Heavy ";
                    }
                    else if (isExtraHeavy)
                    {
                        officialGradeText = "Extra-Heavy ";
                    }
                    officialGradeText += typeName;
                }
            }
            // Caller-chosen special grades that were not already found are added with the value
            // -1. Grades produced by a limit carry the factor id as their value instead.
            foreach (string str in selectedSpecialGrades)
            {
                if (!gradeData.SpecialGrade.ContainsKey(str))
                {
                    gradeData.SpecialGrade.Add(str, -1);
                }
            }

            // Special grades are listed alphabetically with the Dockage entry moved to the end; if
            // several names contain Dockage, only the last one found is moved. Heavy, Extra-Heavy
            // and Plump are skipped because the prefix already shows them. For example, Tough,
            // Dockage 0.5 and Infested give ", Infested, Tough, Dockage 0.5".
            List<string> specialGradeList = gradeData.SpecialGrade.Keys.ToList();

            int idx = -1;
            string dockage = "";

            foreach (string item in specialGradeList)
            {
                if (item.Contains("Dockage"))
                {
                    dockage = item;
                    idx = specialGradeList.IndexOf(item);
                }
            }
            if (idx >= 0)
            {
                specialGradeList.RemoveAt(idx);
            }

            // List.Sort on strings compares using the current culture.
            specialGradeList.Sort();

            if (!string.IsNullOrWhiteSpace(dockage))
            {
                specialGradeList.Add(dockage);
            }

            foreach (string str in specialGradeList)
            {
                if ((str != "Heavy") && (str != "Extra-Heavy") && (str != "Plump"))
                {
                    officialGradeText = officialGradeText + ", " + str;
                }
            }

            // A grade that is just the type name, with no special grades at all, shows only the
            // type name.
            if (gradeData.Grade == typeName && specialGradeList.Count == 0)
            {
                officialGradeText = typeName;
            }

            return officialGradeText;
        }
        /// <summary>
        /// Builds the unofficial text from the caller's gradeInfo rather than a computed grade,
        /// using the abbreviation's name as the type name, then appends special grades the same way
        /// SetOfficialGrade does. With no abbreviation it returns an empty string and leaves
        /// gradeData.SpecialGrade untouched.
        /// </summary>
        public string SetUnofficialGrade(ACCAbbreviation acc, bool isOrBetter, string gradeTextDesignation, string gradeInfo)
        {
            if (acc != null)
            {
                string typeName = acc.Name;
                string officialGradeText = "U.S. ";
                // Grades 1 to 6 give U.S. No. n and the name, except that Mixed Grain gets no No.
                // part. Sample Grade and the handpicked or substandard designations are written
                // into the text as given. None gives the bare name, and any other value leaves
                // only the U.S. prefix.
                switch (gradeInfo)
                {
                    case "1":
                    case "2":
                    case "3":
                    case "4":
                    case "5":
                    case "6":
                        if (isOrBetter)
                        {
                            officialGradeText = officialGradeText + gradeTextDesignation + " " + typeName;
                        }
                        else
                        {
                            if (typeName != "Mixed Grain")
                            {
                                officialGradeText = officialGradeText + "No. " + gradeInfo + " " + typeName;
                            }
                            else
                            {
                                officialGradeText = officialGradeText + " " + typeName;
                            }
                        }
                        break;
                    case "Sample Grade":
                        officialGradeText = officialGradeText + gradeInfo + " " + typeName;
                        break;
                    case "None":
                        officialGradeText = typeName;
                        break;
                    case "Choice Handpicked":
                    case "Prime Handpicked":
                    case "Substandard":
                        officialGradeText = officialGradeText + " " + gradeInfo + " " + typeName;
                        break;
                    default:
                        break;
                }
                // Or-better replaces whatever the switch produced, so the designation wins for
                // every gradeInfo.
                if (isOrBetter)
                {
                    officialGradeText = "U.S. " + gradeTextDesignation + " " + typeName;
                }


                // As in SetOfficialGrade, the caller's special grades are added to
                // gradeData.SpecialGrade with the value -1 as a side effect.
                foreach (string str in selectedSpecialGrades)
                {
                    if (!gradeData.SpecialGrade.ContainsKey(str))
                    {
                        gradeData.SpecialGrade.Add(str, -1);
                    }
                }

                // Ordered as in SetOfficialGrade: alphabetically, with Dockage last and Heavy,
                // Extra-Heavy and Plump left out of the list.
                List<string> specialGradeList = gradeData.SpecialGrade.Keys.ToList();

                int idx = -1;
                string dockage = "";

                foreach (string item in specialGradeList)
                {
                    if (item.Contains("Dockage"))
                    {
                        dockage = item;
                        idx = specialGradeList.IndexOf(item);
                    }
                }
                if (idx >= 0)
                {
                    specialGradeList.RemoveAt(idx);
                }

                specialGradeList.Sort();

                if (!string.IsNullOrWhiteSpace(dockage))
                {
                    specialGradeList.Add(dockage);
                }

                foreach (string str in specialGradeList)
                {
                    if ((str != "Heavy") && (str != "Extra-Heavy") && (str != "Plump"))
                    {
                        officialGradeText = officialGradeText + ", " + str;
                    }
                }

                if (gradeData.Grade == typeName && specialGradeList.Count == 0)
                {
                    officialGradeText = typeName;
                }

                return officialGradeText;
            }
            return "";
        }

        /// <summary>
        /// Sets data.DisplayValue from data.Value according to data.Precision, compared ignoring
        /// case, and returns it. Half and third precisions also overwrite data.Value with the
        /// rounded number. N/A and any unknown precision, including an empty string, show the
        /// entered text from factorValueInput, which must hold the factor id. Precision must not be
        /// null, and number formatting uses the current culture.
        /// </summary>
        public string FormatData(InspectionFactorData data)
        {
            switch (data.Precision.ToUpper())
            {
                #region N/A
                case ("N/A"):
                    {
                        data.DisplayValue = factorValueInput[data.FactorId];
                    }
                    break;
                #endregion
                #region Half
                case ("HALF"):
                    {
                        // Rounds to the nearest half, with midpoints away from zero. 3.26 doubles
                        // to 6.52, rounds to 7 and halves to 3.5, while 3.24 doubles to 6.48,
                        // rounds to 6 and gives 3.0.
                        double halfValue = data.Value * 2;
                        halfValue = Math.Round(halfValue, MidpointRounding.AwayFromZero);
                        halfValue = halfValue / 2;
                        data.Value = halfValue;
                        data.DisplayValue = String.Format("{0:0.0}", data.Value);
                    }
                    break;
                #endregion
                #region Truncated Half
                case ("TCHALF"):
                    {

                        // Floors to the half below. 3.74 doubles to 7.48, floors to 7 and gives
                        // 3.5; negative values move further from zero.
                        double truncatedhalfValue = data.Value * 2;
                        truncatedhalfValue = Math.Floor(truncatedhalfValue);
                        truncatedhalfValue = truncatedhalfValue / 2;
                        data.Value = truncatedhalfValue;
                        data.DisplayValue = String.Format("{0:0.0}", data.Value);
                    }
                    break;
                #endregion
                #region Third(s)
                case ("THIRD"):
                case ("THIRDS"):
                    {
                        // Rounds to the nearest third. 2.5 triples to 7.5, rounds away from zero
                        // to 8, and 8 / 3 shows as 2.67.
                        double thirdValue = data.Value * 3;
                        thirdValue = Math.Round(thirdValue, MidpointRounding.AwayFromZero);
                        thirdValue = thirdValue / 3;
                        data.Value = thirdValue;
                        data.DisplayValue = String.Format("{0:0.00}", data.Value);
                    }
                    break;
                #endregion
                #region Whole Number
                case ("WHOLE"):
                    {
                        // Whole numbers are rounded by the format string, not truncated, and Value
                        // is left as it is.
                        data.DisplayValue = String.Format("{0:0}", data.Value);
                    }
                    break;
                #endregion
                #region Truncated Tenth(s)
                case ("TCTENTH"):
                case ("TCTENTHS"):
                    {
                        // Truncates to tenths through decimal. 12.39 becomes 123.9, floors to 123
                        // and shows as 12.3.
                        data.DisplayValue = String.Format("{0:0.0}", Math.Floor((decimal)data.Value * 10) / 10);
                    }
                    break;
                #endregion
                #region Tenth(s)
                case ("TENTH"):
                case ("TENTHS"):
                    {
                        // Rounds to tenths through the format string; for example, 12.36 shows as
                        // 12.4.
                        data.DisplayValue = String.Format("{0:0.0}", data.Value);
                    }
                    break;
                #endregion
                #region Truncated Hundredth(s)
                case ("TCHUNDREDTH"):
                case ("TCHUNDREDTHS"):
                    {
                        // Truncates to hundredths. 0.129 becomes 12.9, floors to 12 and shows as
                        // 0.12.
                        data.DisplayValue = String.Format("{0:0.00}", Math.Floor((decimal)data.Value * 100) / 100);
                    }
                    break;
                #endregion
                #region Hundredth(s)
                case ("HUNDREDTH"):
                case ("HUNDREDTHS"):
                    {
                        // Rounds to hundredths through the format string; for example, 0.126 shows
                        // as 0.13.
                        data.DisplayValue = String.Format("{0:0.00}", data.Value);
                    }
                    break;
                #endregion
                #region default
                default:
                    {
                        // An unknown precision, including the empty string from GetGradeInfo's
                        // first pass, falls back to the text as entered.
                        data.DisplayValue = factorValueInput[data.FactorId];
                    }
                    break;
                    #endregion
            }
            return data.DisplayValue;
        }

        /// <summary>
        /// Grades factor 521 when both a stone count and a stone percentage are supplied, so
        /// StonesValues must hold both keys and the list must hold a ct and a % limit. Only when
        /// both values reach their thresholds does the sample become Sample Grade. For example, 4
        /// stones against a limit of 3 with 0.1 % against 0.2 % does not.
        /// </summary>
        public void CheckStones(List<POCO_Entities.Limit> limits, GradeData data)
        {
            // Formatting and then parsing does the rounding: a count of 3.6 becomes "4" and then
            // 4, and the percentage is kept to tenths.
            decimal ctStone = Convert.ToDecimal(String.Format("{0:0}", StonesValues["ct"]));
            decimal percentStone = Convert.ToDecimal(String.Format("{0:0.0}", StonesValues["%"]));
            POCO_Entities.Limit ctLimit = limits.Where(x => x.UnitOfMeasure == "ct").FirstOrDefault();
            POCO_Entities.Limit percentLimit = limits.Where(x => x.UnitOfMeasure == "%").FirstOrDefault();
            
            if (ctStone >= Convert.ToDecimal(ctLimit.GradeLimitValue) && percentStone >= Convert.ToDecimal(percentLimit.GradeLimitValue))
            {
                data.Grade = "Sample Grade";
            }
            // The count entry comes first and the percentage entry second. Both share factor id
            // 521, are told apart by Units, and use their own limit's precision.
            InspectionFactorData countData = new InspectionFactorData();
            countData.FactorId = 521;
            countData.Value = Convert.ToDouble(StonesValues["ct"]);
            countData.Units = "ct";
            countData.Precision = ctLimit.Precision;
            // FormatData may overwrite Value here for half and third precisions, so the stored
            // entry can hold the rounded number.
            countData.DisplayValue = FormatData(countData);
            if (string.IsNullOrWhiteSpace(countData.DisplayValue))
            {
                countData.DisplayValue = countData.Value.ToString();
            }
            countData.CertificateText = StonesCertText(countData);
            data.CertificateText.Add(countData.CertificateText);
            this.FactorDataList.Add(countData);
            InspectionFactorData percentData = new InspectionFactorData();
            percentData.FactorId = 521;
            percentData.Value = Convert.ToDouble(StonesValues["%"]);
            percentData.Units = "%";
            percentData.Precision = percentLimit.Precision;
            percentData.DisplayValue = FormatData(percentData);
            if (string.IsNullOrWhiteSpace(percentData.DisplayValue))
            {
                percentData.DisplayValue = percentData.Value.ToString();
            }
            percentData.CertificateText = StonesCertText(percentData);
            data.CertificateText.Add(percentData.CertificateText);
            this.FactorDataList.Add(percentData);
        }

        /// <summary>
        /// Fills factor 521's certificate template for one stone entry: XX takes the display value
        /// and UU the entry's unit. UU is replaced only when XX was present, and a template without
        /// XX is returned unchanged.
        /// </summary>
        public string StonesCertText(POCO_Entities.InspectionFactorData ifd)
        {
            // The factor 521 definition is looked up on each call, and its certificate text must
            // not be null.
            Factor factor = allDefinitions.factors.Where(x => x.FactorId == 521).FirstOrDefault();
            string certText = factor.CertificateText;
            if (factor.CertificateText.Contains("XX"))
            {
                certText = factor.CertificateText.Replace("XX", ifd.DisplayValue);
                if (certText.Contains("UU"))
                {
                    certText = certText.Replace("UU", ifd.Units);
                }
                
            }
            return certText;
        }

        /// <summary>
        /// Marks the result graded when Grade contains "grade" in any case, as in Sample Grade, or
        /// any digit from 1 to 6. So "2" counts, while "0" and a bare type name without such text
        /// do not. A null or blank grade gives false.
        /// </summary>
        public void SetIsGradedFlag(GradeData gradeData)
        {
            if (!string.IsNullOrWhiteSpace(gradeData.Grade))
            {
                bool isGraded = false;
                if (gradeData.Grade.ToLower().Contains("grade"))
                {
                   isGraded = true;
                }
                else
                {
                    // Each digit is tested by containment, so any grade text holding one of them
                    // counts, and "10" would count through its 1.
                    char[] grades = new char[] { '1', '2', '3', '4', '5', '6' };
                    foreach (char val in grades)
                    {
                        if (gradeData.Grade.Contains(val))
                        {
                            isGraded = true;
                        }
                    }
                }
                gradeData.isGraded = isGraded;
            }
            else
            {
                gradeData.isGraded = false;
            }
        }
    }
}
