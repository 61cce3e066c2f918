/*
 * Holds one report as nested plain objects: a header of string fields plus four sections. Each
 * section is a flat set of auto-properties named by a conveyance prefix (truck, rail, barge, ship,
 * container, local, sacked, submitted) and a suffix for the kind of count. No member has logic,
 * validation or a constructor. Every long and decimal therefore starts at zero, and every string
 * and section starts as null until a caller assigns it. The top-level class only references the
 * sections; callers fill and read them property by property.
 */
namespace POCO_Entities.CALLENIX922Report
{
    /// <summary>
    /// Top-level container whose seven string properties form the header and whose four section
    /// properties each point to a separate object. A new instance has all four sections null, so
    /// code that reads a section must assign or null-check it first. Because the sections are
    /// reference-type properties, assigning one section object to two reports makes both see the
    /// same counts.
    /// </summary>
    public class CALLENIX922Report
    {
        /// <summary>
        /// MonthYear and Date are plain strings, so nothing here parses or checks their format.
        /// Sorting them orders text, not calendar dates, and any date arithmetic needs the caller
        /// to convert them first.
        /// </summary>
        public string MonthYear { get; set; }
        /// <summary>
        /// The code and the names below are independent strings; nothing ties ServicePointCode to
        /// ServicePointName or to any other header field.
        /// </summary>
        public string ServicePointCode { get; set; }
        public string FieldOfficeName { get; set; }
        public string OfficialAgencyName { get; set; }
        public string ServicePointName { get; set; }
        public string Name { get; set; }
        public string Date { get; set; }
        /// <summary>
        /// The four sections are unrelated objects with no shared totals, so a change to one
        /// section's counts is not reflected in any other.
        /// </summary>
        public InspectionReport InspectionReport { get; set; }
        public OfficialCriteriaReport OfficialCriteriaReport { get; set; }
        public WeighingReport WeighingReport { get; set; }
        public WeighingOnlyReport WeighingOnlyReport { get; set; }
    }

    /// <summary>
    /// Inspection counts come in 52 properties: eight suffixes each for truck, rail, barge and
    /// container, one for ship, seven each for local and sacked, and five for submitted. The groups
    /// are not symmetric, so code that pairs every prefix with every suffix must skip combinations
    /// that have no property. For example, ship_FullGrade and submitted_SampleOnly do not exist.
    /// </summary>
    public class InspectionReport
    {
        /// <summary>
        /// Truck, rail, barge, ship and container values are long whole-number counts with no upper
        /// or lower bound enforced, so a negative value is stored as given.
        /// </summary>
        public long truck_FullGrade { get; set; }
        public long truck_FactorOnly { get; set; }
        public long truck_OfficialCriteriaOnly { get; set; }
        public long truck_OfficialCommercialInspectionService { get; set; }
        public long truck_WarehousemanSample { get; set; }
        public long truck_Reinspection { get; set; }
        public long truck_SampleOnly { get; set; }
        public long truck_StowageExminationOnly { get; set; }
        public long rail_FullGrade { get; set; }
        public long rail_FactorOnly { get; set; }
        public long rail_OfficialCriteriaOnly { get; set; }
        public long rail_OfficialCommercialInspectionService { get; set; }
        public long rail_WarehousemanSample { get; set; }
        public long rail_Reinspection { get; set; }
        public long rail_SampleOnly { get; set; }
        public long rail_StowageExminationOnly { get; set; }
        public long barge_FullGrade { get; set; }
        public long barge_FactorOnly { get; set; }
        public long barge_OfficialCriteriaOnly { get; set; }
        public long barge_OfficialCommercialInspectionService { get; set; }
        public long barge_WarehousemanSample { get; set; }
        public long barge_Reinspection { get; set; }
        public long barge_SampleOnly { get; set; }
        public long barge_StowageExminationOnly { get; set; }
        /// <summary>
        /// Ship has only this one inspection property; all other suffixes exist for truck, rail,
        /// barge and container but not for ship.
        /// </summary>
        public long ship_StowageExminationOnly { get; set; }
        public long container_FullGrade { get; set; }
        public long container_FactorOnly { get; set; }
        public long container_OfficialCriteriaOnly { get; set; }
        public long container_OfficialCommercialInspectionService { get; set; }
        public long container_WarehousemanSample { get; set; }
        public long container_Reinspection { get; set; }
        public long container_SampleOnly { get; set; }
        public long container_StowageExminationOnly { get; set; }
        /// <summary>
        /// Local and sacked values are decimal rather than long, so they can hold fractional
        /// amounts. Mixing them with the long groups in arithmetic promotes the long operand to
        /// decimal, so 3L + 2.5m gives 5.5m. Neither group has a StowageExminationOnly property.
        /// </summary>
        public decimal local_FullGrade { get; set; }
        public decimal local_FactorOnly { get; set; }
        public decimal local_OfficialCriteriaOnly { get; set; }
        public decimal local_OfficialCommercialInspectionService { get; set; }
        public decimal local_WarehousemanSample { get; set; }
        public decimal local_Reinspection { get; set; }
        public decimal local_SampleOnly { get; set; }
        /// <summary>
        /// Sacked mirrors local: the same seven suffixes, all decimal.
        /// </summary>
        public decimal sacked_FullGrade { get; set; }
        public decimal sacked_FactorOnly { get; set; }
        public decimal sacked_OfficialCriteriaOnly { get; set; }
        public decimal sacked_OfficialCommercialInspectionService { get; set; }
        public decimal sacked_WarehousemanSample { get; set; }
        public decimal sacked_Reinspection { get; set; }
        public decimal sacked_SampleOnly { get; set; }
        /// <summary>
        /// Submitted counts are long and cover only five suffixes; WarehousemanSample, SampleOnly
        /// and StowageExminationOnly have no submitted property here.
        /// </summary>
        public long submitted_FullGrade { get; set; }
        public long submitted_FactorOnly { get; set; }
        public long submitted_OfficialCriteriaOnly { get; set; }
        public long submitted_OfficialCommercialInspectionService { get; set; }
        public long submitted_Reinspection { get; set; }
    }

    /// <summary>
    /// Official-criteria counts form a full grid of 175 properties, all long. The same 25 suffixes
    /// repeat for each of seven prefixes: truck, rail, barge, container, local, sacked and
    /// submitted. Unlike InspectionReport, local and sacked are whole numbers here and there is no
    /// ship group. Copying a local or sacked value from InspectionReport into this class needs an
    /// explicit cast, which truncates: (long)2.7m gives 2.
    /// </summary>
    public class OfficialCriteriaReport
    {
        /// <summary>
        /// Each prefix block lists the same 25 suffixes. Adding a criterion means adding one
        /// property to each of the seven blocks, or the grid has a gap for that prefix.
        /// </summary>
        public long truck_Aflatoxin { get; set; }
        public long truck_BarleyProtein { get; set; }
        public long truck_CornOil { get; set; }
        public long truck_CornProtein { get; set; }
        public long truck_CornStarch { get; set; }
        /// <summary>
        /// CornProteinOilStarch is stored separately from CornProtein, CornOil and CornStarch;
        /// nothing here derives it from them or them from it. The same holds for SoybeanOilProtein
        /// against SoybeanOil and SoybeanProtein.
        /// </summary>
        public long truck_CornProteinOilStarch { get; set; }
        public long truck_CornPresenceOfWaxy { get; set; }
        public long truck_CornStressCracked { get; set; }
        public long truck_Deoxynivalenol { get; set; }
        public long truck_Fumonisin { get; set; }
        public long truck_OatsSizing { get; set; }
        public long truck_SoybeanOil { get; set; }
        public long truck_SoybeanProtein { get; set; }
        public long truck_SoybeanOilProtein { get; set; }
        public long truck_SoybeanCrackedSeedcoats { get; set; }
        public long truck_SoybeanHilumPurity { get; set; }
        public long truck_SoybeanSeedCount { get; set; }
        public long truck_SoybeanSeedSizing { get; set; }
        public long truck_SoybeanShriveledWrinkled { get; set; }
        public long truck_Starlink { get; set; }
        public long truck_SunflowerOil { get; set; }
        public long truck_WetGluten { get; set; }
        public long truck_WheatHardness { get; set; }
        public long truck_WheatProtein { get; set; }
        public long truck_Zearalenone { get; set; }
        public long rail_Aflatoxin { get; set; }
        public long rail_BarleyProtein { get; set; }
        public long rail_CornOil { get; set; }
        public long rail_CornProtein { get; set; }
        public long rail_CornStarch { get; set; }
        public long rail_CornProteinOilStarch { get; set; }
        public long rail_CornPresenceOfWaxy { get; set; }
        public long rail_CornStressCracked { get; set; }
        public long rail_Deoxynivalenol { get; set; }
        public long rail_Fumonisin { get; set; }
        public long rail_OatsSizing { get; set; }
        public long rail_SoybeanOil { get; set; }
        public long rail_SoybeanProtein { get; set; }
        public long rail_SoybeanOilProtein { get; set; }
        public long rail_SoybeanCrackedSeedcoats { get; set; }
        public long rail_SoybeanHilumPurity { get; set; }
        public long rail_SoybeanSeedCount { get; set; }
        public long rail_SoybeanSeedSizing { get; set; }
        public long rail_SoybeanShriveledWrinkled { get; set; }
        public long rail_Starlink { get; set; }
        public long rail_SunflowerOil { get; set; }
        public long rail_WetGluten { get; set; }
        public long rail_WheatHardness { get; set; }
        public long rail_WheatProtein { get; set; }
        public long rail_Zearalenone { get; set; }
        public long barge_Aflatoxin { get; set; }
        public long barge_BarleyProtein { get; set; }
        public long barge_CornOil { get; set; }
        public long barge_CornProtein { get; set; }
        public long barge_CornStarch { get; set; }
        public long barge_CornProteinOilStarch { get; set; }
        public long barge_CornPresenceOfWaxy { get; set; }
        public long barge_CornStressCracked { get; set; }
        public long barge_Deoxynivalenol { get; set; }
        public long barge_Fumonisin { get; set; }
        public long barge_OatsSizing { get; set; }
        public long barge_SoybeanOil { get; set; }
        public long barge_SoybeanProtein { get; set; }
        public long barge_SoybeanOilProtein { get; set; }
        public long barge_SoybeanCrackedSeedcoats { get; set; }
        public long barge_SoybeanHilumPurity { get; set; }
        public long barge_SoybeanSeedCount { get; set; }
        public long barge_SoybeanSeedSizing { get; set; }
        public long barge_SoybeanShriveledWrinkled { get; set; }
        public long barge_Starlink { get; set; }
        public long barge_SunflowerOil { get; set; }
        public long barge_WetGluten { get; set; }
        public long barge_WheatHardness { get; set; }
        public long barge_WheatProtein { get; set; }
        public long barge_Zearalenone { get; set; }
        public long container_Aflatoxin { get; set; }
        public long container_BarleyProtein { get; set; }
        public long container_CornOil { get; set; }
        public long container_CornProtein { get; set; }
        public long container_CornStarch { get; set; }
        public long container_CornProteinOilStarch { get; set; }
        public long container_CornPresenceOfWaxy { get; set; }
        public long container_CornStressCracked { get; set; }
        public long container_Deoxynivalenol { get; set; }
        public long container_Fumonisin { get; set; }
        public long container_OatsSizing { get; set; }
        public long container_SoybeanOil { get; set; }
        public long container_SoybeanProtein { get; set; }
        public long container_SoybeanOilProtein { get; set; }
        public long container_SoybeanCrackedSeedcoats { get; set; }
        public long container_SoybeanHilumPurity { get; set; }
        public long container_SoybeanSeedCount { get; set; }
        public long container_SoybeanSeedSizing { get; set; }
        public long container_SoybeanShriveledWrinkled { get; set; }
        public long container_Starlink { get; set; }
        public long container_SunflowerOil { get; set; }
        public long container_WetGluten { get; set; }
        public long container_WheatHardness { get; set; }
        public long container_WheatProtein { get; set; }
        public long container_Zearalenone { get; set; }
        /// <summary>
        /// Local and sacked criteria are long here, whereas InspectionReport and the weighing
        /// sections store local and sacked values as decimal.
        /// </summary>
        public long local_Aflatoxin { get; set; }
        public long local_BarleyProtein { get; set; }
        public long local_CornOil { get; set; }
        public long local_CornProtein { get; set; }
        public long local_CornStarch { get; set; }
        public long local_CornProteinOilStarch { get; set; }
        public long local_CornPresenceOfWaxy { get; set; }
        public long local_CornStressCracked { get; set; }
        public long local_Deoxynivalenol { get; set; }
        public long local_Fumonisin { get; set; }
        public long local_OatsSizing { get; set; }
        public long local_SoybeanOil { get; set; }
        public long local_SoybeanProtein { get; set; }
        public long local_SoybeanOilProtein { get; set; }
        public long local_SoybeanCrackedSeedcoats { get; set; }
        public long local_SoybeanHilumPurity { get; set; }
        public long local_SoybeanSeedCount { get; set; }
        public long local_SoybeanSeedSizing { get; set; }
        public long local_SoybeanShriveledWrinkled { get; set; }
        public long local_Starlink { get; set; }
        public long local_SunflowerOil { get; set; }
        public long local_WetGluten { get; set; }
        public long local_WheatHardness { get; set; }
        public long local_WheatProtein { get; set; }
        public long local_Zearalenone { get; set; }
        public long sacked_Aflatoxin { get; set; }
        public long sacked_BarleyProtein { get; set; }
        public long sacked_CornOil { get; set; }
        public long sacked_CornProtein { get; set; }
        public long sacked_CornStarch { get; set; }
        public long sacked_CornProteinOilStarch { get; set; }
        public long sacked_CornPresenceOfWaxy { get; set; }
        public long sacked_CornStressCracked { get; set; }
        public long sacked_Deoxynivalenol { get; set; }
        public long sacked_Fumonisin { get; set; }
        public long sacked_OatsSizing { get; set; }
        public long sacked_SoybeanOil { get; set; }
        public long sacked_SoybeanProtein { get; set; }
        public long sacked_SoybeanOilProtein { get; set; }
        public long sacked_SoybeanCrackedSeedcoats { get; set; }
        public long sacked_SoybeanHilumPurity { get; set; }
        public long sacked_SoybeanSeedCount { get; set; }
        public long sacked_SoybeanSeedSizing { get; set; }
        public long sacked_SoybeanShriveledWrinkled { get; set; }
        public long sacked_Starlink { get; set; }
        public long sacked_SunflowerOil { get; set; }
        public long sacked_WetGluten { get; set; }
        public long sacked_WheatHardness { get; set; }
        public long sacked_WheatProtein { get; set; }
        public long sacked_Zearalenone { get; set; }
        /// <summary>
        /// Submitted has all 25 criteria here, whereas InspectionReport gives submitted only five
        /// suffixes.
        /// </summary>
        public long submitted_Aflatoxin { get; set; }
        public long submitted_BarleyProtein { get; set; }
        public long submitted_CornOil { get; set; }
        public long submitted_CornProtein { get; set; }
        public long submitted_CornStarch { get; set; }
        public long submitted_CornProteinOilStarch { get; set; }
        public long submitted_CornPresenceOfWaxy { get; set; }
        public long submitted_CornStressCracked { get; set; }
        public long submitted_Deoxynivalenol { get; set; }
        public long submitted_Fumonisin { get; set; }
        public long submitted_OatsSizing { get; set; }
        public long submitted_SoybeanOil { get; set; }
        public long submitted_SoybeanProtein { get; set; }
        public long submitted_SoybeanOilProtein { get; set; }
        public long submitted_SoybeanCrackedSeedcoats { get; set; }
        public long submitted_SoybeanHilumPurity { get; set; }
        public long submitted_SoybeanSeedCount { get; set; }
        public long submitted_SoybeanSeedSizing { get; set; }
        public long submitted_SoybeanShriveledWrinkled { get; set; }
        public long submitted_Starlink { get; set; }
        public long submitted_SunflowerOil { get; set; }
        public long submitted_WetGluten { get; set; }
        public long submitted_WheatHardness { get; set; }
        public long submitted_WheatProtein { get; set; }
        public long submitted_Zearalenone { get; set; }
    }

    /// <summary>
    /// Weighing counts use a suffix made of a class (ClassX or ClassY) and a direction (Inbound,
    /// Outbound, Export, Other). Truck, rail, barge and container have five each: ClassX Inbound,
    /// Outbound and Export, plus ClassY Inbound and Outbound. Ship has three, local two and sacked
    /// seven, 32 in all. Only local and sacked have Other, and no group has ClassY_Export.
    /// </summary>
    public class WeighingReport
    {
        public long truck_ClassX_Inbound { get; set; }
        public long truck_ClassX_Outbound { get; set; }
        public long truck_ClassX_Export { get; set; }
        public long truck_ClassY_Inbound { get; set; }
        public long truck_ClassY_Outbound { get; set; }
        public long rail_ClassX_Inbound { get; set; }
        public long rail_ClassX_Outbound { get; set; }
        public long rail_ClassX_Export { get; set; }
        public long rail_ClassY_Inbound { get; set; }
        public long rail_ClassY_Outbound { get; set; }
        public long barge_ClassX_Inbound { get; set; }
        public long barge_ClassX_Outbound { get; set; }
        public long barge_ClassX_Export { get; set; }
        public long barge_ClassY_Inbound { get; set; }
        public long barge_ClassY_Outbound { get; set; }
        /// <summary>
        /// Ship has no Inbound property in either class, here or in WeighingOnlyReport.
        /// </summary>
        public long ship_ClassX_Outbound { get; set; }
        public long ship_ClassX_Export { get; set; }
        public long ship_ClassY_Outbound { get; set; }
        public long container_ClassX_Inbound { get; set; }
        public long container_ClassX_Outbound { get; set; }
        public long container_ClassX_Export { get; set; }
        public long container_ClassY_Inbound { get; set; }
        public long container_ClassY_Outbound { get; set; }
        /// <summary>
        /// Local and sacked weighing values are decimal. Local carries only the Other direction, so
        /// local inbound, outbound or export amounts have no property in this section.
        /// </summary>
        public decimal local_ClassX_Other { get; set; }
        public decimal local_ClassY_Other { get; set; }
        public decimal sacked_ClassX_Inbound { get; set; }
        public decimal sacked_ClassX_Outbound { get; set; }
        public decimal sacked_ClassX_Export { get; set; }
        public decimal sacked_ClassX_Other { get; set; }
        public decimal sacked_ClassY_Inbound { get; set; }
        public decimal sacked_ClassY_Outbound { get; set; }
        public decimal sacked_ClassY_Other { get; set; }
    }
    /// <summary>
    /// Same layout as WeighingReport plus rail_ClassX_Other and container_ClassX_Other, 34
    /// properties in all. The two classes share no base type, so copying between them goes member
    /// by member, and those two extra values have no target in WeighingReport.
    /// </summary>
    public class WeighingOnlyReport
    {
        public long truck_ClassX_Inbound { get; set; }
        public long truck_ClassX_Outbound { get; set; }
        public long truck_ClassX_Export { get; set; }
        public long truck_ClassY_Inbound { get; set; }
        public long truck_ClassY_Outbound { get; set; }

        public long rail_ClassX_Inbound { get; set; }
        public long rail_ClassX_Outbound { get; set; }
        public long rail_ClassX_Export { get; set; }
        /// <summary>
        /// This and container_ClassX_Other are the only Other properties outside local and sacked,
        /// and both are ClassX only.
        /// </summary>
        public long rail_ClassX_Other { get; set; }
        public long rail_ClassY_Inbound { get; set; }
        public long rail_ClassY_Outbound { get; set; }

        public long barge_ClassX_Inbound { get; set; }
        public long barge_ClassX_Outbound { get; set; }
        public long barge_ClassX_Export { get; set; }
        public long barge_ClassY_Inbound { get; set; }
        public long barge_ClassY_Outbound { get; set; }

        public long ship_ClassX_Outbound { get; set; }
        public long ship_ClassX_Export { get; set; }
        public long ship_ClassY_Outbound { get; set; }

        public long container_ClassX_Inbound { get; set; }
        public long container_ClassX_Outbound { get; set; }
        public long container_ClassX_Export { get; set; }
        public long container_ClassX_Other { get; set; }
        public long container_ClassY_Inbound { get; set; }
        public long container_ClassY_Outbound { get; set; }

        /// <summary>
        /// Decimal, as in WeighingReport, so local and sacked amounts keep fractions while the
        /// other groups stay whole numbers.
        /// </summary>
        public decimal local_ClassX_Other { get; set; }
        public decimal local_ClassY_Other { get; set; }

        public decimal sacked_ClassX_Inbound { get; set; }
        public decimal sacked_ClassX_Outbound { get; set; }
        public decimal sacked_ClassX_Export { get; set; }
        public decimal sacked_ClassX_Other { get; set; }
        public decimal sacked_ClassY_Inbound { get; set; }
        public decimal sacked_ClassY_Outbound { get; set; }
        public decimal sacked_ClassY_Other { get; set; }
    }
}
