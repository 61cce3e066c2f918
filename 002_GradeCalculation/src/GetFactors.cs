/*
 * Lists the distinct analytical factor ids that the loaded definitions attach to a commodity,
 * class or subclass, split by the Type labels "Required", "Optional" and "Extra". Each of the nine
 * lookups filters cafTypes on one id of the row's ACCAbbreviation plus one label, then copies
 * FactorIds into a list, skipping ones already present. The only shared state is allDefinitions,
 * which the constructor sets and the lookups only read, so the lookups can be called in any order.
 */
using POCO_Entities;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GradeCalculation
{
    public class GetFactors
    {
        /// <summary>
        /// Every lookup reads from this field, and it is public, so replacing it changes what later
        /// calls return.
        /// </summary>
        public GrainFactorData allDefinitions;
        public GetFactors(GrainFactorData Definitions)
        {
            allDefinitions = Definitions;
        }

        /// <summary>
        /// The result comes from rows of type "Required" whose ACCAbbreviation.CommodityId equals
        /// the commodity's id. Ids keep first-seen order with duplicates dropped, and the list is
        /// empty when no row matches.
        /// </summary>
        public List<long> GetRequireds(Commodity c)
        {
            List<long> LongReturns = new List<long>();
            // The non-null test stops a row with no commodity id from matching a commodity whose
            // own id is null, because lifted == treats two nulls as equal. The label comparison is
            // exact and case-sensitive, so "required" would not match.
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.CommodityId == c.CommodityId && x.ACCAbbreviation.CommodityId != null && x.Type == "Required"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                // Contains scans the list and keeps only the first occurrence, so FactorIds 5, 7,
                // 5 yield [5, 7].
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }

        /// <summary>
        /// Same as the Required lookup for a commodity, but it keeps rows labelled "Optional".
        /// </summary>
        public List<long> GetOptionals(Commodity c)
        {
            List<long> LongReturns = new List<long>();
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.CommodityId == c.CommodityId && x.ACCAbbreviation.CommodityId != null && x.Type == "Optional"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }

        /// <summary>
        /// Same pattern with the label "Extra". A factor id can appear in more than one of the
        /// three lists if rows with different labels share it.
        /// </summary>
        public List<long> GetExtras(Commodity c)
        {
            List<long> LongReturns = new List<long>();
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.CommodityId == c.CommodityId && x.ACCAbbreviation.CommodityId != null && x.Type == "Extra"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }

        /// <summary>
        /// This class-level variant matches on ACCAbbreviation.ClassId and ignores the commodity
        /// and subclass ids on the row.
        /// </summary>
        public List<long> GetRequireds(Class c)
        {
            List<long> LongReturns = new List<long>();
            // As with commodities, the null check keeps rows without a class id from matching a
            // class whose id is null.
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.ClassId == c.ClassId && x.ACCAbbreviation.ClassId != null && x.Type == "Required"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }

        public List<long> GetOptionals(Class c)
        {
            List<long> LongReturns = new List<long>();
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.ClassId == c.ClassId && x.ACCAbbreviation.ClassId != null && x.Type == "Optional"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }

        public List<long> GetExtras(Class c)
        {
            List<long> LongReturns = new List<long>();
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.ClassId == c.ClassId && x.ACCAbbreviation.ClassId != null && x.Type == "Extra"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }

        /// <summary>
        /// This subclass-level variant matches rows only by ACCAbbreviation.SubclassId, so a row
        /// that carries just a class or commodity id is not returned.
        /// </summary>
        public List<long> GetRequireds(Subclass s)
        {
            List<long> LongReturns = new List<long>();
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.SubclassId == s.SubclassId && x.ACCAbbreviation.SubclassId != null && x.Type == "Required"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }

        public List<long> GetOptionals(Subclass s)
        {
            List<long> LongReturns = new List<long>();
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.SubclassId == s.SubclassId && x.ACCAbbreviation.SubclassId != null && x.Type == "Optional"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }

        /// <summary>
        /// Each call builds a new list, so callers may change the result without affecting later
        /// lookups.
        /// </summary>
        public List<long> GetExtras(Subclass s)
        {
            List<long> LongReturns = new List<long>();
            var returns = allDefinitions.cafTypes.Where(x => (x.ACCAbbreviation.SubclassId == s.SubclassId && x.ACCAbbreviation.SubclassId != null && x.Type == "Extra"));
            foreach (CommodityAnalyticalFactor row in returns)
            {
                if (!LongReturns.Contains(row.FactorId))
                {
                    LongReturns.Add(row.FactorId);
                }
            }
            return LongReturns;
        }
    }
}
