/*
 * Bundles eight collections of entity objects into one object with public settable properties and
 * no logic of its own.
 */
using System.Collections.Generic;
using POCO_Entities;

namespace GradeCalculation
{
    public class GrainFactorData
    {
        /// <summary>
        /// Each property stays null until a caller sets it, so callers must check for null before
        /// enumerating.
        /// </summary>
        public IEnumerable<Product> productTypes { get; set; }
        public IEnumerable<Commodity> commodityTypes { get; set; }
        public IEnumerable<Class> classTypes { get; set; }
        public IEnumerable<Subclass> subclassTypes { get; set; }
        public IEnumerable<ACCAbbreviation> accAbreviationTypes { get; set; }
        public IEnumerable<CommodityAnalyticalFactor> cafTypes { get; set; }
        public IEnumerable<Limit> factorLimits { get; set; }
        public IEnumerable<Factor> factors { get; set; }
    }

}
