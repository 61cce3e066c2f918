/*
 * Builds an invoice for one inspection, doing all of its work inside the constructor. It first
 * narrows the fee definitions to the Type that suits the reinspection marker or the certificate.
 * It then walks the active rules by RuleNumber, tests each rule's active conditions against the
 * inspection, and for every rule whose conditions all matched runs its actions to add, reorder or
 * remove entries in feesForInspection. Factor counters held in fields and locals are shared across
 * rules, so the conditions and actions of earlier rules change what later rules see. The collected
 * fees then become InvoiceLineItem rows, with a user fee on the first row and a sales-tax flag on
 * each, and the results are left in the public fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using POCO_Entities;

namespace FeeCalculation
{
    /// <summary>
    /// All work happens in the constructor; callers construct an instance and then read total,
    /// invoice, lineItemList and feesForInspection.
    /// </summary>
    public class FeeCalculator
    {
        /// <summary>
        /// Sum of the unit amounts of the non-null collected fees, before quantity is applied. For
        /// example, a fee of 5 with quantity 3 adds 5 here but 15 to InvoiceTotal.
        /// </summary>
        public decimal total;

        /// <summary>
        /// Fee definitions chosen by rule actions, in charge order. It may hold null entries when
        /// an add names a RuleNumber absent from the full list. The first non-null entry is the one
        /// that carries the user fee.
        /// </summary>
        public List<FeeDefinition> feesForInspection;
        /// <summary>
        /// Starts as the number of factor rows and is moved by the factorminus and factorplus
        /// conditions and by the factorminus action. The factor# and factor#min conditions read its
        /// current value, so rule order and condition order change their outcome.
        /// </summary>
        public Int64 factorCount;

        public Invoice invoice;

        /// <summary>
        /// One row per non-null entry of feesForInspection, in the same order.
        /// </summary>
        public List<InvoiceLineItem> lineItemList;

        /// <summary>
        /// Taken from the full list before any type filtering, so it is the Official delivery
        /// charge whatever certificate applies. It stays null when no such definition exists, and a
        /// null entry is skipped when line items are built.
        /// </summary>
        public FeeDefinition deliveryFee;

        /// <summary>
        /// Set by a matching sampleonly condition and never cleared. Once any rule tests it true,
        /// it changes the barge pricing of every line item, including items added by rules
        /// evaluated before.
        /// </summary>
        bool isSampleOnly;

        /// <summary>
        /// Left null when no salestax list is passed; every line item then gets SalesTax 0.
        /// </summary>
        public List<decimal> taxRate;

        /// <summary>
        /// PanTicketNumber, InspectionFactorDatas and CustomerConfig are read without null checks,
        /// so the inspection must have them set. The fee list must hold the definitions that add
        /// and cancel actions refer to by RuleNumber.
        /// </summary>
        public FeeCalculator(Inspection insp, List<FeeDefinition> fees, List<ACCAbbreviation> accList, List<Commodity> commodityList, List<Class> classList, List<Subclass> subclassList, List<decimal> salestax)
        {
            feesForInspection = new List<FeeDefinition>();
            lineItemList = new List<InvoiceLineItem>();

            // Blank defaults let the later Contains and StartsWith calls on GrainGrade and Units
            // run without null checks. These defaults are written back into the caller's
            // Inspection object.
            if (insp.GrainGrade == null)
            {
                insp.GrainGrade = "";
            }

            if (insp.Units == null)
            {
                insp.Units = "";
            }

            // Counts every factor row, whatever its DisplayType (Required, Extra or UserDefined).
            factorCount = insp.InspectionFactorDatas.Count;

            // Keeps a reference to the unfiltered list. Add and cancel actions look up RuleNumbers
            // here, so a rule may add a fee of any Type, including an inactive definition.
            List<FeeDefinition> originalFees = fees;

            if (salestax != null)
            {
                taxRate = salestax;
            }

            // The delivery charge is looked up only when delivery was requested; it is appended
            // after all rules have run.
            if ((bool)insp.BoolDelivery)
            {
                deliveryFee = fees.Where(x => x.FeeName == "Delivery Charge" && x.Type == "Official").FirstOrDefault();
            }

            // A ticket beginning or ending with Rx, or inspection type 2, counts as a reinspection
            // here and in the gradereinsp, reinsp and reinspection conditions. Only Reinspection
            // fees then remain. For example, ticket 'Rx1234' keeps just the Reinspection rules,
            // whatever certificate is chosen.
            if (insp.PanTicketNumber.StartsWith("Rx") || insp.PanTicketNumber.EndsWith("Rx") || insp.InspectionTypeId == 2)
            {
                fees = fees.Where(x => x.Type == "Reinspection").ToList();
            }
            else
            {
                // Maps each certificate name to a fee Type. A certificate not listed here leaves
                // the list unfiltered, so rules of every Type are then evaluated.
                switch (insp.CertificateTypeServiceType.SelectedCertificate)
                {
                    case "Official":
                    case "Official Sample Only":
                        fees = fees.Where(x => x.Type == "Official").ToList();
                        break;

                    case "Submitted":
                        fees = fees.Where(x => x.Type == "Submitted").ToList();
                        break;

                    case "Submitted Commodity":
                        fees = fees.Where(x => x.Type == "Submitted").ToList();
                        break;

                    // The Commodity and AMA variants share the Official fee set, but the official
                    // condition below still does not match them.
                    case "Official Commodity":
                    case "Official Commodity (AMA)":
                    case "Official Commodity (AMA) Sample Only":
                        fees = fees.Where(x => x.Type == "Official").ToList();
                        break;

                    case "Export":
                        fees = fees.Where(x => x.Type == "Official").ToList();
                        break;

                    case "Class X Weights (Official)":
                        fees = fees.Where(x => x.Type == "ClassX").ToList();
                        break;

                    case "Class Y Weights (Official)":
                        fees = fees.Where(x => x.Type == "ClassY").ToList();
                        break;

                    // Both OCIS certificates use the Commercial fees; the commercial condition
                    // below matches the same two names.
                    case "Official Commercial (OCIS)":
                    case "Submitted Commercial (OCIS)":
                        fees = fees.Where(x => x.Type == "Commercial").ToList();
                        break;

                    case "Stowage Exam (Official)":
                        fees = fees.Where(x => x.Type == "Stowage").ToList();
                        break;

                    case "Warehouse":
                        fees = fees.Where(x => x.Type == "Official").ToList();
                        break;

                    case "Unofficial":
                        fees = fees.Where(x => x.Type == "Unofficial").ToList();
                        break;

                    case "Classified Weights 1 and 2 (Unofficial)":
                        fees = fees.Where(x => x.Type == "Classified").ToList();
                        break;

                    case "Commodity Weights (AMA Official)":
                        fees = fees.Where(x => x.Type == "CommWght").ToList();
                        break;
                }
            }

            // Only active definitions go on to rule evaluation.
            fees = fees.Where(x => x.BoolActive == true).ToList();


            // Extra and UserDefined factors, minus those with the abbreviations excluded below.
            // For example, Extra factors PROT, DON and one other give 3 - 2 = 1.
            Int64 extraFactorCount = insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Count + insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Count;
            // Each exclusion counts the factors with one abbreviation in one display type. IDK and
            // DHV are subtracted only when their display is Extra; PROT, DON, OIL and AFLA are
            // subtracted for both Extra and UserDefined.
            Int64 excludedExtraFactorCount = insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "PROT").ToList().Count;
            
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "PROT").ToList().Count;
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "DON").ToList().Count;
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "DON").ToList().Count;
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "OIL").ToList().Count;
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "OIL").ToList().Count;
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "IDK").ToList().Count;
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "DHV").ToList().Count;
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "AFLA").ToList().Count;
            excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "AFLA").ToList().Count;
            // For ACC abbreviation id 8, the grain abbreviations listed below are also excluded,
            // in both Extra and UserDefined displays.
            if (insp.ACCAbbreviationId == 8)
            {
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "BLY").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "K").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "C").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "FLAX").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "O").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "RYE").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "S").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "SB").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "SF").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "TRIT").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "WHT").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "Extra").ToList().Where(x => x.Factor.Abbreviation == "OG").ToList().Count;

                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "BLY").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "K").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "C").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "FLAX").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "O").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "RYE").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "S").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "SB").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "SF").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "TRIT").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "WHT").ToList().Count;
                excludedExtraFactorCount += insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Where(x => x.Factor.Abbreviation == "OG").ToList().Count;

            }
            
            // This is the starting value; the extrafactorminus action can lower it further for
            // later rules.
            extraFactorCount = extraFactorCount - excludedExtraFactorCount;

            // Counts only UserDefined factors and never changes afterwards; the f2factor#
            // condition compares against it.
            Int64 factorExtra = insp.InspectionFactorDatas.Where(x => x.DisplayType == "UserDefined").ToList().Count;
            // Rules run in ascending RuleNumber. That order fixes the order in which actions build
            // feesForInspection and in which the shared counters change.
            foreach (FeeDefinition fee in fees.Where(x => x.BoolActive == true).OrderBy(x => x.RuleNumber))
            {
                // Gathers one true for each matched condition, and the rule fires only when this
                // count equals the number of active conditions. A condition that adds more than
                // one true, as graded can, also breaks that equality.
                List<bool> trueCount = new List<bool>();
                // Conditions are tested in the order FeeConditions yields them. This order matters
                // for factorminus and factorplus, which look at the matches made so far in the
                // same rule.
                foreach (FeeCondition condition in fee.FeeConditions.ToList().Where(x => x.BoolActive == true))
                {
                    // Inside this switch, continue moves on to the next condition and break leaves
                    // only the switch, so both end the test. A case adds to trueCount only when it
                    // matches.
                    switch (condition.Name.ToLower())
                    {

                        // Matches only the plain Official, Export and Official Sample Only
                        // certificates, not the Commodity or Commercial variants.
                        case "official":
                            if (insp.CertificateTypeServiceType.SelectedCertificate != "Official" && insp.CertificateTypeServiceType.SelectedCertificate != "Export" && insp.CertificateTypeServiceType.SelectedCertificate != "Official Sample Only")
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        case "submitted":

                            if (insp.CertificateTypeServiceType.SelectedCertificate != "Submitted")
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        // Compares the sample method id with the numeric condition value. A
                        // non-numeric Value makes Convert.ToInt64 throw; this applies to every
                        // case below that converts Value.
                        case "samplemethod":

                            if (insp.CompanyCarrierSampleMethod == null)
                            {
                                continue;
                            }
                            
                            if (insp.CompanyCarrierSampleMethod.SampleMethodId != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }
                            
                            trueCount.Add(true);
                            continue;

                        // Same numeric comparison as samplemethod, but against the grain carrier
                        // id of the sample method.
                        case "graincarrier":
                            if (insp.CompanyCarrierSampleMethod == null)
                            {
                                continue;
                            }

                            if (insp.CompanyCarrierSampleMethod.GrainCarrierId != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }
                            
                            trueCount.Add(true);
                            continue;

                        // A missing customer config fails this condition.
                        case "customer":

                            if (insp.CustomerConfig == null)
                            {
                                continue;
                            }

                            if (insp.CustomerConfig.CustomerId != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }
                            
                            trueCount.Add(true);
                            continue;

                        case "railcar":

                            if (!insp.Identification.Contains('@'))
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        case "exit":

                            break;

                        case "reinspfee":
                        case "weightcert":
                        case "indirection":
                        case "outdirection":
                        case "weightclass1":
                        case "weightclass2":

                            break;

                        // Text containing 'grade', in any case, matches once. Otherwise each of
                        // the digits 1 to 6 present in the text adds its own true. For example,
                        // 'U.S. No. 2' adds one, while a grade text holding both 2 and 3 adds two,
                        // so the rule's count no longer lines up one per condition.
                        case "graded":

                            if (insp.GrainGrade == null)
                            {
                                continue;
                            }

                            if (insp.GrainGrade.ToLower().Contains("grade"))
                            {
                                trueCount.Add(true);
                                continue;
                            }

                            char[] testNumbers = { '1', '2', '3', '4', '5', '6' };
                            foreach (char num in testNumbers)
                            {
                                if (insp.GrainGrade.Contains(num))
                                {
                                    trueCount.Add(true);
                                }
                            }

                            continue;

                        // The reverse of graded: it matches once only when the text has neither
                        // 'grade' nor any digit from 1 to 6. For example, an empty grade, set
                        // above when the grade was null, matches.
                        case "ungraded":
                            if (insp.GrainGrade.ToLower().Contains("grade"))
                            {
                                continue;
                            }

                            char[] testNumbers2 = { '1', '2', '3', '4', '5', '6' };
                            Boolean hasNumericGrade = false;
                            foreach (char num in testNumbers2)
                            {
                                if (insp.GrainGrade.Contains(num))
                                {
                                    hasNumericGrade = true;
                                }
                            }

                            if (hasNumericGrade)
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        // Needs a reinspection ticket and at least one factor with Required
                        // display that is marked reinspected.
                        case "gradereinsp":
                            if (!insp.PanTicketNumber.StartsWith("Rx") && !insp.PanTicketNumber.EndsWith("Rx") && insp.InspectionTypeId != 2)
                            {
                                continue;
                            }

                            Boolean hasReinspectedRequiredFactor = false;
                            foreach (InspectionFactorData factor in insp.InspectionFactorDatas)
                            {
                                if (factor.IsReinspected && factor.DisplayType == "Required" && factor.IsReinspected)
                                {
                                    hasReinspectedRequiredFactor = true;
                                    break;
                                }
                            }
                            
                            if (!hasReinspectedRequiredFactor)
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;


                        case "servicepoint":

                            if (insp.ServicePoint.Number != condition.Value)
                            {
                                continue;
                            }
                            
                            trueCount.Add(true);
                            continue;

                        // Uses the fixed count of all factor rows, unlike factor#, which reads the
                        // adjustable factorCount.
                        case "totalfactors":

                            if (insp.InspectionFactorDatas.Count != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }
                            
                            trueCount.Add(true);
                            continue;

                        // Counts, and lowers factorCount, only when an earlier condition of this
                        // rule has already matched. The decrement stays even if a later condition
                        // fails and the rule does not fire. For example, with 4 factors and
                        // conditions acc, factorminus, factor#=3: acc matches, factorCount becomes
                        // 3, and factor# then matches.
                        case "factorminus":

                            if (trueCount.Count <= 0)
                            {
                                continue;
                            }

                            factorCount = factorCount - 1;

                            trueCount.Add(true);

                            continue;

                        // Works like factorminus but raises factorCount by one.
                        case "factorplus":

                            if (trueCount.Count <= 0)
                            {
                                continue;
                            }

                            factorCount = factorCount + 1;

                            trueCount.Add(true);

                            continue;

                        // Matches when any factor row has a FactorId equal to Value. For a
                        // Reinspection-type rule that row must also be marked reinspected;
                        // otherwise the search moves on to the next row.
                        case "factor":

                            foreach (InspectionFactorData factor in insp.InspectionFactorDatas.ToList())
                            {
                                if (factor.FactorId == Convert.ToInt64(condition.Value))
                                {
                                    //Make sure reinspection check appropriate
                                    if (fee.Type.ToLower() == "reinspection")
                                    {
                                        if (factor.IsReinspected == false)
                                        {
                                            continue;
                                        }
                                    }

                                    trueCount.Add(true);
                                    break;
                                }

                            }

                            continue;

                        // Value is a comma-separated list of ids. Each id is tried against the ACC
                        // abbreviation id, directly and through its Class or Subclass, and then
                        // against the commodity id reached through Subclass.Class or through
                        // Class, stopping at the first hit. For example, Value '3,12' matches when
                        // the ACC id or the commodity id is 3 or 12.
                        case "acc":
                            string[] accIds = condition.Value.Split(',');

                            if (insp.ACCAbbreviation == null)
                            {
                                continue;
                            }

                            foreach (string accId in accIds)
                            {
                                if (insp.ACCAbbreviation.ClassId != null)
                                {
                                    Class tempClass = classList.Where(x => x.ClassId == insp.ACCAbbreviation.ClassId).FirstOrDefault();
                                    if (tempClass.Abbreviation == insp.ACCAbbreviation.Abbreviation && insp.ACCAbbreviationId == Convert.ToInt64(accId))
                                    {
                                        trueCount.Add(true);
                                        break;
                                    }
                                }

                                if (insp.ACCAbbreviation.SubclassId != null)
                                {
                                    Subclass tempSubclass = subclassList.Where(x => x.SubclassId == insp.ACCAbbreviation.SubclassId).FirstOrDefault();
                                    if (tempSubclass.Abbreviation == insp.ACCAbbreviation.Abbreviation && insp.ACCAbbreviationId == Convert.ToInt64(accId))
                                    {
                                        trueCount.Add(true);
                                        break;
                                    }
                                }

                                if (insp.ACCAbbreviationId == Convert.ToInt64(accId))
                                {
                                    trueCount.Add(true);
                                    break;
                                }

                                // Any exception in this commodity lookup, such as a null Subclass,
                                // Class or Commodity, is swallowed and this path simply does not
                                // match. The lookup also stores the found Subclass on
                                // insp.ACCAbbreviation.
                                try
                                {
                                    if (insp.ACCAbbreviation.SubclassId != null)
                                    {
                                        Subclass tempSubclass = subclassList.Where(x => x.SubclassId == insp.ACCAbbreviation.SubclassId).FirstOrDefault();
                                        insp.ACCAbbreviation.Subclass = tempSubclass;

                                    }
                                    if (insp.ACCAbbreviation.Subclass.Class.Commodity.CommodityId == Convert.ToInt64(accId))
                                    {
                                        trueCount.Add(true);
                                        break;
                                    }
                                }
                                catch { }


                                // The same commodity test, reached through Class instead; it
                                // writes the found Class back onto insp.ACCAbbreviation.
                                try
                                {
                                    if (insp.ACCAbbreviation.ClassId != null)
                                    {
                                        Class tempClass = classList.Where(x => x.ClassId == insp.ACCAbbreviation.ClassId).FirstOrDefault();
                                        insp.ACCAbbreviation.Class = tempClass;
                                    }
                                    if (insp.ACCAbbreviation.Class.Commodity.CommodityId == Convert.ToInt64(accId))
                                    {
                                        trueCount.Add(true);
                                        break;
                                    }
                                }
                                catch { }
                            }

                            continue;

                        // Needs a Cx marker at either end of the ticket, and BoolCxCharge must be
                        // exactly true; any other value fails.
                        case "corrected":

                            if (!insp.PanTicketNumber.StartsWith("Cx") && !insp.PanTicketNumber.EndsWith("Cx"))
                            {
                                continue;
                            }

                            if (insp.BoolCxCharge != true)
                            {
                                continue;
                            }
                            
                            trueCount.Add(true);
                            continue;

                        // Compares against the fixed count of UserDefined factors.
                        case "f2factor#":

                            if (factorExtra != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        // Exact match against the current factorCount, which earlier conditions
                        // and actions may have shifted.
                        case "factor#":
                            if (factorCount != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        // Matches at or above Value. For example, a factorCount of 5 with Value 3
                        // matches, and a factorCount of 2 does not.
                        case "factor#min":

                            if (factorCount < Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;


                        // Compares against the excluded-adjusted extra count, as lowered so far by
                        // any extrafactorminus actions.
                        case "extrafactor#":
                            if (extraFactorCount != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        // Counts the reinspected factors outside the Extra and UserDefined
                        // displays, and needs exactly Value of them.
                        case "rxfactor#":
                            Int64 validFactors = 0;

                            foreach (InspectionFactorData factor in insp.InspectionFactorDatas)
                            {
                                if (factor.IsReinspected && factor.DisplayType != "Extra" && factor.DisplayType != "UserDefined")
                                {
                                    validFactors = validFactors + 1;
                                }
                            }

                            if (validFactors != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        // A Value of '1' asks for BoolBasis true; any other text asks for false.
                        case "basis":

                            bool testBasis;
                            if (condition.Value == "1")
                            {
                                testBasis = true;
                            }
                            else
                            {
                                testBasis = false;
                            }

                            if (insp.BoolBasis != testBasis)
                            {
                                continue;
                            }

                            trueCount.Add(true);

                            continue;

                        // Value 1 matches any reinspection ticket (Rx at either end, or type 2).
                        // Value 0 matches only when InspectionTypeId is 2 and the ticket does not
                        // begin with Rx unless it also ends with Rx. For example, type 2 with
                        // ticket '1234' matches, but 'Rx1234' does not. Any other Value never
                        // matches.
                        case "reinspection":

                            if ((!insp.PanTicketNumber.StartsWith("Rx") && !insp.PanTicketNumber.EndsWith("Rx") && insp.InspectionTypeId != 2) || Convert.ToInt64(condition.Value) != 1)
                            {
                                if ((insp.PanTicketNumber.StartsWith("Rx") && !insp.PanTicketNumber.EndsWith("Rx")) || insp.InspectionTypeId != 2 || Convert.ToInt64(condition.Value) != 0)
                                {
                                    continue;
                                }
                            }

                            trueCount.Add(true);
                            continue;

                        // The same reinspection test, without using Value.
                        case "reinsp":

                            if (!insp.PanTicketNumber.StartsWith("Rx") && !insp.PanTicketNumber.EndsWith("Rx") && insp.InspectionTypeId != 2)
                            {
                                continue;
                            }

                            trueCount.Add(true);

                            continue;

                        case "commercial":
                            if (insp.CertificateTypeServiceType.SelectedCertificate != "Official Commercial (OCIS)" && insp.CertificateTypeServiceType.SelectedCertificate != "Submitted Commercial (OCIS)" )
                            {
                                continue;
                            }

                            trueCount.Add(true);

                            continue;


                        // A case-insensitive substring test of the trimmed Value against Remarks;
                        // blank or whitespace-only remarks never match.
                        case "remark":
                            
                            if(String.IsNullOrWhiteSpace(insp.Remarks))
                            {
                                continue;
                            }

                            if (!insp.Remarks.ToLower().Contains(condition.Value.Trim().ToLower()))
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        // Takes the first special-grade remark for factor id 10 and needs its
                        // trimmed text to equal the trimmed Value, with case counting.
                        case "aflaremark":
                            
                            var remark = insp.InspectionRemarksSpecialGrades.Where(x => x.FactorId == 10).FirstOrDefault();

                            if (remark == null)
                            {
                                continue;
                            }

                            if (remark.Remarks.Trim() != condition.Value.Trim())
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        // Needs Units starting with an upper-case 'B' and a positive Bushels
                        // value.
                        case "bushels":

                            if (!insp.Units.StartsWith("B"))
                            {
                                continue;
                            }

                            if (!insp.Bushels.HasValue)
                            {
                                continue;
                            }

                            if (!((double)insp.Bushels > 0) || !insp.Bushels.HasValue)
                            {
                                continue;
                            }

                            trueCount.Add(true);

                            continue;

                        // A consignee id is required and must equal the numeric Value.
                        case "consignee":

                            if (!insp.ConsigneeId.HasValue)
                            {
                                continue;
                            }

                            if (insp.ConsigneeId != Convert.ToInt64(condition.Value))
                            {
                                continue;
                            }

                            trueCount.Add(true);

                            continue;

                        case "blacklight":

                            if (insp.BoolBlackLight == null)
                            {
                                continue;
                            }

                            // This checks that the flag is set and that its value equals the
                            // condition value.
                            if (insp.BoolBlackLight != Convert.ToBoolean(condition.Value))
                            {
                                continue;
                            }

                            trueCount.Add(true);
                            continue;

                        //SAMPLE ONLY
                        case "sampleonly":

                            // Besides matching, this sets the isSampleOnly field, which changes
                            // barge pricing for the whole invoice even if this rule does not fire.
                            if (insp.CertificateTypeServiceType.SelectedCertificate.Contains("Sample Only"))
                            {
                                trueCount.Add(true);

                                isSampleOnly = true;
                            }

                            continue;

                    }

                }

                //CXCondition
                bool cxCheck = true;
                // A fee can only be blocked here when every one of its active conditions
                // produced a match. On a Cx ticket it is then blocked unless all of those
                // conditions are "corrected", so a corrected inspection is charged only by rules
                // built purely on the corrected check.
                if (trueCount.Count == fee.FeeConditions.Where(x => x.BoolActive == true).ToList().Count && trueCount.Count != 0)
                {
                    if (insp.PanTicketNumber.StartsWith("Cx") || insp.PanTicketNumber.EndsWith("Cx"))
                    {
                        foreach (FeeCondition condition in fee.FeeConditions.Where(x => x.BoolActive == true))
                        {
                            if (condition.Name.ToLower() != "corrected")
                            {
                                cxCheck = false;
                            }
                        }
                    }
                }

                //imported inspection condition
                bool importedCheck = true;
                // An imported inspection blocks every rule, so its invoice can hold at most the
                // delivery charge.
                if (insp.IsImported != null)
                {
                    if (insp.IsImported == true)
                    {
                        importedCheck = false;
                    }
                }

                // This check counts only active conditions, like the Cx check above. A rule
                // fires when each active condition added exactly one
                // true. An active condition of an unrecognised name, or one that only breaks out
                // ("exit", "weightcert" and the like), adds nothing, so a rule holding one can
                // never fire. A rule with no active conditions never fires either.
                if (trueCount.Count == fee.FeeConditions.Where(x => x.BoolActive == true).ToList().Count && trueCount.Count != 0)
                {

                    if (cxCheck == true)
                    {
                        if (importedCheck == true)
                        {

                            // Actions run in descending name order, so "pr" runs before "add" and
                            // the saved value is in place when "add" reads it. With the names
                            // shown, the order is reinsp, pr, callenix, factorminus, extrafactorminus,
                            // exit, clear, cancel, add. Clear and cancel therefore act before this
                            // rule's own add.
                            var actions = fee.FeeActions.Where(x => x.BoolActive == true).OrderByDescending(x => x.Name).ToList();
                            // Holds the value of a pr action until the next add consumes it, and
                            // starts empty for each rule.
                            string postAction = "";
                            foreach (FeeAction action in actions)
                            {
                                switch (action.Name.ToLower())
                                {

                                    // Recognised, but it has no effect.
                                    case "callenix":
                                        continue;

                                    // Looks up the fee by RuleNumber in the unfiltered list. With
                                    // a pending pr value of '3' the fee is put at the front;
                                    // otherwise it is appended. Either way the pending value is
                                    // cleared, so only the first add after pr is moved. An unknown
                                    // RuleNumber stores null, which is skipped later.
                                    case "add":
                                        if (postAction == "3")
                                        {
                                            feesForInspection.Insert(0, originalFees.Where(x => x.RuleNumber == Convert.ToInt64(action.Value)).FirstOrDefault());
                                            postAction = "";
                                        }
                                        else
                                        {
                                            feesForInspection.Add(originalFees.Where(x => x.RuleNumber == Convert.ToInt64(action.Value)).FirstOrDefault());
                                            postAction = "";
                                        }
                                        break;

                                    // 'ALL', in any case, empties the list. Otherwise only the
                                    // first entry for that RuleNumber is removed, and later
                                    // duplicates stay.
                                    case "cancel":

                                        if (action.Value.ToUpper() == "ALL")
                                        {
                                            feesForInspection.Clear();
                                            break;
                                        }

                                        feesForInspection.Remove(originalFees.Where(x => x.RuleNumber == Convert.ToInt64(action.Value)).FirstOrDefault());
                                        break;

                                    case "exit":
                                        //skip
                                        break;

                                    // Has the same effect as cancel ALL, whatever its Value.
                                    case "clear":
                                        feesForInspection.Clear();
                                        break;

                                    case "pr":
                                        postAction = action.Value;
                                        break;

                                    case "reinsp":
                                        //Skip
                                        break;

                                    // Lowers the count seen by the extrafactor# tests of later
                                    // rules.
                                    case "extrafactorminus":
                                        extraFactorCount = extraFactorCount - 1;
                                        break;

                                    // Lowers the count seen by the factor# and factor#min tests of
                                    // later rules.
                                    case "factorminus":
                                        factorCount = factorCount - 1;
                                        break;

                                }


                            }
                        }
                    }

                }

            }

            // Appended after all rules, so no clear or cancel action can remove it; it is skipped
            // for corrected (Cx) tickets.
            if ((bool)insp.BoolDelivery)
            {
                if (!insp.PanTicketNumber.StartsWith("Cx") && !insp.PanTicketNumber.EndsWith("Cx"))
                {
                    feesForInspection.Add(deliveryFee);
                }
            }

            // DateOfPost and the line item dates use local time at construction.
            invoice = new Invoice();
            invoice.CustomerId = insp.CustomerConfig.CustomerId;
            invoice.DateOfPost = DateTime.Now;
            invoice.ServicePointId = insp.ServicePointId;


            // Sum of Price times Quantity across the line items, which becomes InvoiceTotal. User
            // fees and sales tax are not added to it.
            decimal subTotal = 0;

            // Marks the first non-null fee, the only line item that can carry the user fee.
            bool first = true;

            //Convert the list into an invoice
            foreach (FeeDefinition fee in feesForInspection)
            {
                // Null entries, from unknown RuleNumbers or a missing delivery charge, are skipped
                // and produce no line item.
                if (fee != null)
                {
                    InvoiceLineItem lineItem = new InvoiceLineItem();
                    lineItem.ACCAbbreviationId = insp.ACCAbbreviationId;
                    lineItem.BoolUserFee = false;
                    lineItem.Date = DateTime.Now;
                    lineItem.Description = fee.FeeName;
                    lineItem.FeeDefinitionId = fee.FeeDefinitionId;
                    lineItem.Identification = insp.Identification;
                    lineItem.Invoice = invoice;
                    lineItem.Name = fee.FeeName;

                    // Starts as the flat definition amount; only barge fees priced per bushel
                    // (Units 'BU') change it.
                    decimal feeAmount = (decimal)fee.Amount;
                    if (fee.Units == "BU" && fee.FeeName.Contains("Barge"))
                    {                    
                        // Charges per started thousand bushels, plus a fixed 18.205 (1654.70
                        // rounded to 1655, times 0.011). For example, Amount 10 with 2,500
                        // bushels: 2 full thousands plus 1 for the remainder gives 3 units, so 30
                        // + 18.205 = 48.205, and Identification becomes '(2500) ' followed by the
                        // original text.
                        if (insp.Bushels != null && (double)insp.Bushels > 0 && insp.Bushels.HasValue && !isSampleOnly)
                        {
                            int thousandBushelUnits = (int)((double)insp.Bushels / 1000);

                            double? bushelRemainder = insp.Bushels % 1000;
                            if (bushelRemainder > 0)
                            {
                                thousandBushelUnits += 1;
                            }

                            feeAmount = (decimal)fee.Amount * thousandBushelUnits;
                            feeAmount += Math.Round((decimal)1654.70, 0, MidpointRounding.AwayFromZero) * 0.011M;

                            lineItem.Identification = "(" + insp.Bushels + ") " + lineItem.Identification;                      
                        }

                    }

                    // When sample-only is set, the per-thousand block above is skipped and the
                    // flat Amount just gets the same 18.205 added; for example, Amount 10 gives
                    // 28.205.
                    if (isSampleOnly && fee.Units == "BU" && fee.FeeName.Contains("Barge"))
                    {
                        feeAmount += Math.Round((decimal)1654.70, 0, MidpointRounding.AwayFromZero) * 0.011M;
                    }


                    total = total + feeAmount;




                    lineItem.Price = feeAmount;

                    // Composite inspections and plain Submitted certificates bill one unit;
                    // otherwise the inspection's quantity multiplies the price. For example, a
                    // price of 48.205 with quantity 2 gives a TotalAmount of 96.41.
                    if ((bool)insp.BoolComposite || insp.CertificateTypeServiceType.SelectedCertificate == "Submitted")
                    {
                        lineItem.Quantity = 1;
                    }
                    else
                    {
                        lineItem.Quantity = Convert.ToDecimal(insp.Quantity);
                    }
                    lineItem.TotalAmount = lineItem.Price * lineItem.Quantity;
                    lineItem.Units = fee.Units;

                    subTotal = subTotal + lineItem.TotalAmount;


                    // Only the first non-null fee gets the user fee, and only when the inspection
                    // asks for one; pr '3' actions decide which fee comes first.
                    if (first)
                    {
                        first = false;
                        if (insp.BoolUserFee == true)
                        {

                            // Graded means a digit from 1 to 6 in GrainGrade, or the exact text
                            // 'Sample Grade'. It only affects the quantity scaling below.
                            char[] testNumbers = { '1', '2', '3', '4', '5', '6' };
                            Boolean isGraded = false;
                            foreach (char num in testNumbers)
                            {
                                if (insp.GrainGrade.Contains(num))
                                {
                                    isGraded = true;
                                }
                            }

                            if (insp.GrainGrade == "Sample Grade")
                            {
                                isGraded = true;
                            }

                            // Without a carrier sample method, the fee is 24 times 0.011 = 0.264
                            // (23.95 rounded away from zero).
                            if (insp.CompanyCarrierSampleMethod == null)
                            {
                                lineItem.UserFeeAmount = Math.Round((decimal)23.95, 0, MidpointRounding.AwayFromZero) * 0.011M;
                            }
                            else
                            {
                                // CarrierType, in any case, selects the formula; unknown types and
                                // 'other' give 0. The fixed cases round their base to a whole
                                // number first, for example 99.79 becomes 100 times 0.011 = 1.1,
                                // and 24.49 becomes 24 times 0.057 = 1.368.
                                switch (insp.CompanyCarrierSampleMethod.CarrierType.ToLower())
                                {
                                    case "local":
                                    case "sacks":
                                    case "bags":
                                    case "totes":
                                        // Scales the bushels directly: 1,000 bushels give 1000
                                        // times 0.00045359237 times 0.011, about 0.00499. No
                                        // bushels gives 0.
                                        if (insp.Bushels != null)
                                        {
                                            lineItem.UserFeeAmount = (decimal)((insp.Bushels * 0.00045359237) * 0.011);
                                        }
                                        else
                                        {
                                            lineItem.UserFeeAmount = 0;
                                        }
                                        break;

                                    // The factor depends on words in GradeText: barley uses
                                    // 0.021772, wheat or soybeans use 0.0272155, and anything else
                                    // uses 0.0254. For example, 1,000 bushels of wheat give
                                    // 27.2155 times 0.011, about 0.29937.
                                    case "bins":
                                        Double tonnesPerBushel = 0;
                                        if (insp.GradeText.ToLower().Contains("barley"))
                                        {
                                            tonnesPerBushel = 0.021772;
                                        }
                                        else if (insp.GradeText.ToLower().Contains("wheat") || insp.GradeText.ToLower().Contains("soybeans"))
                                        {
                                            tonnesPerBushel = 0.0272155;
                                        }
                                        else
                                        {
                                            tonnesPerBushel = .0254;
                                        }

                                        if (insp.Bushels != null)
                                        {
                                            lineItem.UserFeeAmount = (decimal)((insp.Bushels * tonnesPerBushel) * 0.011);
                                        }

                                        // Null bushels leave the amount unset, and this step turns
                                        // it into 0.
                                        if (lineItem.UserFeeAmount == null)
                                        {
                                            lineItem.UserFeeAmount = 0;
                                        }

                                        break;

                                    case "truck":
                                        lineItem.UserFeeAmount = Math.Round((decimal)23.95, 0, MidpointRounding.AwayFromZero) * 0.011M;
                                        break;

                                    case "warehouse":
                                        lineItem.UserFeeAmount = 0;
                                        break;

                                    case "submitted":
                                        lineItem.UserFeeAmount = Math.Round((decimal)23.95, 0, MidpointRounding.AwayFromZero) * 0.011M;
                                        break;

                                    case "railcar":
                                    case "hopper":
                                        lineItem.UserFeeAmount = Math.Round((decimal)99.79, 0, MidpointRounding.AwayFromZero) * 0.011M;
                                        break;

                                    case "barge":
                                        lineItem.UserFeeAmount = Math.Round((decimal)1654.70, 0, MidpointRounding.AwayFromZero) * 0.011M;
                                        break;

                                    case "container":
                                        lineItem.UserFeeAmount = Math.Round((decimal)24.49, 0, MidpointRounding.AwayFromZero) * 0.057M;
                                        break;

                                    case "other":
                                    default:
                                        lineItem.UserFeeAmount = 0;
                                        break;
                                }
                            }

                            lineItem.BoolUserFee = true;

                            // The fee is scaled by Quantity for graded composite inspections, or
                            // for non-composite ones with a quantity above 1. For example, the
                            // 0.264 truck fee with quantity 3 on a non-composite inspection
                            // becomes 0.792.
                            if ((isGraded && (bool)insp.BoolComposite) || (insp.Quantity > 1 && (bool)insp.BoolComposite != true))
                            {
                                lineItem.UserFeeAmount = lineItem.UserFeeAmount * insp.Quantity;
                            }

                            // Rounded to five decimals, so 0.00498951607 becomes 0.00499.
                            lineItem.UserFeeAmount = Decimal.Round((decimal)lineItem.UserFeeAmount, 5);                            
                        }
                    }

                    // Each rate is applied to Price times Quantity and rounded to cents separately
                    // before summing. The sum only decides the SalesTax flag and is not stored.
                    // For example, a rate of 0.07 on 30 gives 2.10 and flag 1, while a rate of
                    // 0.001 on 1 rounds to 0.00 and gives flag 0.
                    decimal taxAmount = 0;

                    if (taxRate != null && taxRate.Count > 0)
                    {
                        foreach (decimal tax in taxRate)
                        {
                            taxAmount = taxAmount + (Decimal.Round(tax * (lineItem.Price * lineItem.Quantity), 2));
                        }

                        if (taxAmount > 0)
                        {
                            lineItem.SalesTax = 1;
                        }
                        else
                        {
                            lineItem.SalesTax = 0;
                        }
                    }
                    else
                    {
                        lineItem.SalesTax = 0;
                    }

                    // Adds this item's 0 or 1 flag, so SalesTaxTotal accumulates flags rather than
                    // tax amounts.
                    invoice.SalesTaxTotal = invoice.SalesTaxTotal + lineItem.SalesTax;

                    lineItemList.Add(lineItem);
                }
            }

            // Set once, after all items are built, from the extended amounts; the user fees and
            // the unit-price total field are not part of it.
            invoice.InvoiceTotal = subTotal;

        }

    }
}
