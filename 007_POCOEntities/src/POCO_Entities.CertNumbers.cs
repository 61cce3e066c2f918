/*
 * Keeps certificate-number records consistent in memory with the inspection company and the
 * inspection they belong to, using only property setters. Each class follows the same pattern.
 * Assigning a navigation property stores the new reference first. A private fixup method then
 * unlinks the record from the previous object and links it to the new one, either in the company's
 * collection or in the inspection's single reference. A plain company id mirrors the company
 * reference: setting the reference copies its id, and setting an id that disagrees with the
 * attached company drops that company.
 */
using System;
using System.Collections.Generic;

namespace POCO_Entities
{
    /// <summary>
    /// A VELTALIN certificate number. It links to one inspection company by both an id and an object
    /// reference, and to at most one inspection. Each setter updates the other end: the company's
    /// CertNumberCIOWAs list and the inspection's CertNumberVELTALIN.
    /// </summary>
    public class CertNumberVELTALIN
    {
        /// <summary>
        /// Backing value for InspectionCompanyId. It can hold an id while _inspectionCompany is
        /// null. It also keeps its last value when the company is set to null, because
        /// FixupInspectionCompany copies an id only when a company is present.
        /// </summary>
        private int _inspectionCompanyId;
        /// <summary>
        /// Backing reference for InspectionCompany. It is written before FixupInspectionCompany
        /// runs, so any setter reached during the fixup already sees the new company.
        /// </summary>
        private InspectionCompany _inspectionCompany;
        /// <summary>
        /// Backing reference for Inspection. The inspection side holds a single back reference, not
        /// a collection, so the link is one to one.
        /// </summary>
        private Inspection _inspection;

        /// <summary>
        /// Key of this record, a plain auto-property; none of the linking code below reads or
        /// writes it.
        /// </summary>
        public virtual long CertNumberVELTALINId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                // Writing the current id again returns here without looking at the company
                // reference, even when no company is attached. Repeated writes of one value
                // therefore have no side effects.
                if (_inspectionCompanyId != value)
                {
                    // A company whose id disagrees with the new value is dropped before the id is
                    // stored. Example: with company 5 attached, assigning 7 sets InspectionCompany
                    // to null, which removes this record from company 5's CertNumberCIOWAs, and
                    // then the field becomes 7. If the attached company's id were already 7, the
                    // reference would be kept.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    // Stored after the possible detach. The detach path never writes the id, so
                    // this assignment decides the final value.
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                // Compared by reference, not by Equals. Assigning the same company object again
                // does nothing, while a different object with equal data still counts as a change
                // and is relinked.
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    // The old company is kept so the fixup can take this record out of that
                    // company's collection after the field points elsewhere.
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    // When the fixup assigns InspectionCompanyId, that setter finds an attached
                    // company whose id equals the value. It therefore does not clear the
                    // reference, and the chain of calls stops after one step.
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        /// <summary>
        /// Setting null detaches this record. The former inspection's CertNumberVELTALIN is cleared
        /// only if it pointed here.
        /// </summary>
        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                // The reference check also stops the two sides from calling each other without
                // end. If the inspection's setter assigns this record back here, the field already
                // holds that inspection and this setter returns at once.
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        /// <summary>
        /// Keeps the one-to-many link matched on both sides: remove from the old company, add to
        /// the new one, then align the id. Example: moving from company 3 to company 8 leaves this
        /// record only in company 8's CertNumberCIOWAs, with InspectionCompanyId 8.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Removal is tried only when the record is present. A company that never listed this
            // record is left unchanged.
            if (previousValue != null && previousValue.CertNumberCIOWAs.Contains(this))
            {
                previousValue.CertNumberCIOWAs.Remove(this);
            }

            // When the new company is null the method stops after the removal. The id is not
            // reset, so InspectionCompanyId keeps the former company's id.
            if (InspectionCompany != null)
            {
                // Guards against duplicates. A company that already lists this record, for
                // instance because the record was added to its collection directly, does not get a
                // second entry.
                if (!InspectionCompany.CertNumberCIOWAs.Contains(this))
                {
                    InspectionCompany.CertNumberCIOWAs.Add(this);
                }
                // Writes only when the ids differ, so attaching a company whose id already matches
                // makes no extra setter call.
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            // The old inspection is cleared only while it still points at this record. If it
            // already holds another CertNumberVELTALIN, that link is left as it is.
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberVELTALIN, this))
            {
                previousValue.CertNumberVELTALIN = null;
            }

            // For null, the clearing step above is the whole effect, and no other object is
            // touched.
            if (Inspection != null)
            {
                // For a non-null inspection this is always written, replacing whatever VELTALIN
                // record it held before. This method does not change that displaced record's own
                // Inspection field.
                Inspection.CertNumberVELTALIN = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberENIDs list
    /// and the inspection's CertNumberENID.
    /// </summary>
    public class CertNumberENID
    {
        /// <summary>
        /// Plays the same role as in CertNumberVELTALIN: an id that can be set on its own, before
        /// or without any company object.
        /// </summary>
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        /// <summary>
        /// Identifier of this record; it plays no part in the linking logic.
        /// </summary>
        public virtual long CertNumberENIDId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // Example: with company 2 attached, assigning 4 first sets InspectionCompany
                    // to null, which takes this record out of company 2's CertNumberENIDs. Only
                    // after that is 4 stored.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    // Captured before the field changes; without it the fixup could not find the
                    // company to remove this record from.
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // First half of a move. The record leaves the old company's CertNumberENIDs before it
            // joins the new one, so it is never listed by both.
            if (previousValue != null && previousValue.CertNumberENIDs.Contains(this))
            {
                previousValue.CertNumberENIDs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberENIDs.Contains(this))
                {
                    InspectionCompany.CertNumberENIDs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    // Goes through the public setter rather than the field. Because the attached
                    // company's id equals the value, that setter keeps the reference and only
                    // stores the number.
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            // A previous inspection that already points to a different ENID record is left alone,
            // so detaching here cannot break that newer link.
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberENID, this))
            {
                previousValue.CertNumberENID = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberENID = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberFARWs list
    /// and the inspection's CertNumberFARW.
    /// </summary>
    public class CertNumberFARW
    {
        /// <summary>
        /// Mirrors the attached company's id whenever a company is set; while none is set it is an
        /// independent value.
        /// </summary>
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberFARWId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // Null is assigned through the property, not the field, so the full fixup runs
                    // and the company's CertNumberFARWs loses this record.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                // Null is a valid value here. When a company was attached, assigning null counts
                // as a change and runs the removal half of the fixup.
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Works even if other code has already edited the old company's collection. If this
            // record is no longer listed there, no removal is attempted.
            if (previousValue != null && previousValue.CertNumberFARWs.Contains(this))
            {
                previousValue.CertNumberFARWs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                // Adding checks membership first, so the collection holds this record at most
                // once, however often the link is set.
                if (!InspectionCompany.CertNumberFARWs.Contains(this))
                {
                    InspectionCompany.CertNumberFARWs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberFARW, this))
            {
                previousValue.CertNumberFARW = null;
            }

            if (Inspection != null)
            {
                // Sets the inspection's single FARW reference, so the record and the inspection
                // now refer to each other.
                Inspection.CertNumberFARW = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberFREMs list
    /// and the inspection's CertNumberFREM.
    /// </summary>
    public class CertNumberFREM
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberFREMId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                // Equal values end here. Example: with the id already 6, assigning 6 again never
                // looks at the company reference.
                if (_inspectionCompanyId != value)
                {
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    // Order matters here. The field is updated before the fixup, so when
                    // InspectionCompanyId is set inside it, that setter compares against the new
                    // company and does not clear it.
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Uses the company captured before the change; the current property already returns
            // the new company or null.
            if (previousValue != null && previousValue.CertNumberFREMs.Contains(this))
            {
                previousValue.CertNumberFREMs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberFREMs.Contains(this))
                {
                    InspectionCompany.CertNumberFREMs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    // Example: a record holding id 0 and no company gets a company whose id is 9.
                    // The record is added to that company's CertNumberFREMs, and
                    // InspectionCompanyId changes from 0 to 9.
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            // Clears the old inspection's FREM link only while that link is still this record.
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberFREM, this))
            {
                previousValue.CertNumberFREM = null;
            }

            if (Inspection != null)
            {
                // Gives the new inspection its back reference. Any FREM record it held before is
                // simply replaced on the inspection side.
                Inspection.CertNumberFREM = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberHASTs list
    /// and the inspection's CertNumberHAST.
    /// </summary>
    public class CertNumberHAST
    {
        /// <summary>
        /// Holds the company id for this record. After a company is attached, it is overwritten
        /// with that company's id.
        /// </summary>
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberHASTId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // Compares against the attached company's own id, not against the old value of
                    // this field. A field that has drifted from the company is therefore still
                    // handled by this check.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                // Assigning a company that is already attached leaves both its collection and the
                // id untouched.
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Step one of the relink: take this record out of the old company's CertNumberHASTs
            // when it is listed there.
            if (previousValue != null && previousValue.CertNumberHASTs.Contains(this))
            {
                previousValue.CertNumberHASTs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberHASTs.Contains(this))
                {
                    InspectionCompany.CertNumberHASTs.Add(this);
                }
                // Example: attaching company 12 while the field holds 3 rewrites it to 12.
                // Attaching company 3 leaves it as is.
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberHAST, this))
            {
                // The old inspection loses its HAST link only if it still refers to this exact
                // object.
                previousValue.CertNumberHAST = null;
            }

            if (Inspection != null)
            {
                // Points the newly assigned inspection at this record.
                Inspection.CertNumberHAST = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberIDAHOes
    /// list and the inspection's CertNumberIDAHO.
    /// </summary>
    public class CertNumberIDAHO
    {
        /// <summary>
        /// Company id for this record. Changing it to a value that differs from the attached
        /// company's id detaches that company.
        /// </summary>
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberIDAHOId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        // Detaches through the property so the record also leaves the company's
                        // CertNumberIDAHOes. Writing the field alone would leave a stale entry
                        // there.
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                // A change of company, including to or from null, is the only path that reaches
                // the fixup.
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // The company collection here is CertNumberIDAHOes. Both removal and addition go
            // through Contains, so each is a no-op when already satisfied.
            if (previousValue != null && previousValue.CertNumberIDAHOes.Contains(this))
            {
                previousValue.CertNumberIDAHOes.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberIDAHOes.Contains(this))
                {
                    InspectionCompany.CertNumberIDAHOes.Add(this);
                }
                // Realigns the id after a company is attached. Attaching a company with id 0 to a
                // record holding 0 writes nothing.
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            // Detaching from an inspection that has since taken another IDAHO record does not
            // clear that record.
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberIDAHO, this))
            {
                previousValue.CertNumberIDAHO = null;
            }

            if (Inspection != null)
            {
                // Completes the one-to-one link on the inspection's CertNumberIDAHO.
                Inspection.CertNumberIDAHO = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberIOGIs list
    /// and the inspection's CertNumberIOGI.
    /// </summary>
    public class CertNumberIOGI
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberIOGIId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // A company whose id matches the new value stays attached. Only a mismatch
                    // forces the detach.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    // Keeps the former company so FixupInspectionCompany can update its
                    // CertNumberIOGIs after the change.
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Removal from the former company comes first, so a move between two companies leaves
            // exactly one entry, in the new one.
            if (previousValue != null && previousValue.CertNumberIOGIs.Contains(this))
            {
                previousValue.CertNumberIOGIs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberIOGIs.Contains(this))
                {
                    // Appends to the new company's collection only when missing. A link
                    // established earlier from the company side is reused rather than duplicated.
                    InspectionCompany.CertNumberIOGIs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberIOGI, this))
            {
                // Only the old inspection's IOGI reference is cleared here, and only if it still
                // refers to this record.
                previousValue.CertNumberIOGI = null;
            }

            if (Inspection != null)
            {
                // Gives the new inspection its IOGI back reference.
                Inspection.CertNumberIOGI = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberJAMEs list
    /// and the inspection's CertNumberJAME.
    /// </summary>
    public class CertNumberJAME
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberJAMEId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // Example: the record has company 1 and receives id 1 again. The outer check
                    // already returned, so this line only matters for a real change such as 1 to
                    // 2, which detaches company 1.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    // Saved old value; FixupInspectionCompany needs it to update that company's
                    // CertNumberJAMEs.
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.CertNumberJAMEs.Contains(this))
            {
                // Drops this record from the former company's CertNumberJAMEs.
                previousValue.CertNumberJAMEs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberJAMEs.Contains(this))
                {
                    InspectionCompany.CertNumberJAMEs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    // After this write, InspectionCompanyId and
                    // InspectionCompany.InspectionCompanyId are equal for as long as the company
                    // stays attached and its id does not change.
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberJAME, this))
            {
                // Clears the former inspection's JAME link, guarded so that a link already moved
                // to another record survives.
                previousValue.CertNumberJAME = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberJAME = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberKEOKs list
    /// and the inspection's CertNumberKEOK.
    /// </summary>
    public class CertNumberKEOK
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberKEOKId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                // Id changes are handled here, and any company reference that no longer matches is
                // released before the number is kept.
                if (_inspectionCompanyId != value)
                {
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    // The old company is needed after the field write, so it is copied first.
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.CertNumberKEOKs.Contains(this))
            {
                // Takes this record out of the previous company's CertNumberKEOKs.
                previousValue.CertNumberKEOKs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberKEOKs.Contains(this))
                {
                    // Puts this record into the new company's CertNumberKEOKs unless it is already
                    // there.
                    InspectionCompany.CertNumberKEOKs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberKEOK, this))
            {
                // Resets the former inspection's CertNumberKEOK to null, but only if it still
                // holds this record.
                previousValue.CertNumberKEOK = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberKEOK = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberLINCs list
    /// and the inspection's CertNumberLINC.
    /// </summary>
    public class CertNumberLINC
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberLINCId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        // Example: with company 10 attached, assigning 11 releases company 10 and
                        // stores 11. The record is then no longer in any company's CertNumberLINCs
                        // through this path.
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    // The previous company is remembered so it can lose this record from its
                    // CertNumberLINCs.
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.CertNumberLINCs.Contains(this))
            {
                previousValue.CertNumberLINCs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                // The membership test prevents a second copy when the company already lists this
                // record.
                if (!InspectionCompany.CertNumberLINCs.Contains(this))
                {
                    InspectionCompany.CertNumberLINCs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    // Keeps the id equal to the attached company's id.
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberLINC, this))
            {
                // Clears the former inspection's LINC reference if it still points here.
                previousValue.CertNumberLINC = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberLINC = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberMINOTs
    /// list and the inspection's CertNumberMINOT.
    /// </summary>
    public class CertNumberMINOT
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberMINOTId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // Same rule as the other classes: a mismatch with the attached company's id
                    // detaches it before the new id is stored.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Removes this record from the old company's CertNumberMINOTs when present there.
            if (previousValue != null && previousValue.CertNumberMINOTs.Contains(this))
            {
                previousValue.CertNumberMINOTs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberMINOTs.Contains(this))
                {
                    InspectionCompany.CertNumberMINOTs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    // Example: with company 4 attached and the field still at 0, this line sets
                    // the field to 4.
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberMINOT, this))
            {
                // A former inspection whose MINOT link already points to another record is not
                // touched.
                previousValue.CertNumberMINOT = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberMINOT = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberNDGIs list
    /// and the inspection's CertNumberBRIROTOR.
    /// </summary>
    public class CertNumberBRIROTOR
    {
        /// <summary>
        /// Company id for this record, kept equal to the attached company's id by the setters
        /// below.
        /// </summary>
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberBRIROTORId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // This class moves between companies' CertNumberNDGIs collections. The old company's
            // collection is the one edited here.
            if (previousValue != null && previousValue.CertNumberNDGIs.Contains(this))
            {
                previousValue.CertNumberNDGIs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberNDGIs.Contains(this))
                {
                    // Adds this record to the new company's CertNumberNDGIs when missing.
                    InspectionCompany.CertNumberNDGIs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberBRIROTOR, this))
            {
                // Clears the former inspection's CertNumberBRIROTOR only while it still refers to
                // this record.
                previousValue.CertNumberBRIROTOR = null;
            }

            if (Inspection != null)
            {
                // Sets the new inspection's CertNumberBRIROTOR to this record.
                Inspection.CertNumberBRIROTOR = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberNPGIs list
    /// and the inspection's CertNumberNPGI.
    /// </summary>
    public class CertNumberNPGI
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberNPGIId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // A company with a different id is released through the property, so its
                    // CertNumberNPGIs is updated as well.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Takes this record out of the old company's CertNumberNPGIs if listed.
            if (previousValue != null && previousValue.CertNumberNPGIs.Contains(this))
            {
                previousValue.CertNumberNPGIs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberNPGIs.Contains(this))
                {
                    InspectionCompany.CertNumberNPGIs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    // Example: attaching company 21 to a record whose id field holds 20 sets the
                    // field to 21.
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberNPGI, this))
            {
                // The former inspection's NPGI reference is reset only when it still names this
                // record.
                previousValue.CertNumberNPGI = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberNPGI = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberOMAHAs
    /// list and the inspection's CertNumberOMAHA.
    /// </summary>
    public class CertNumberOMAHA
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberOMAHAId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // Example: with company 14 attached, assigning 15 detaches company 14 and its
                    // CertNumberOMAHAs before 15 is stored.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Leaves the old company's CertNumberOMAHAs without this record.
            if (previousValue != null && previousValue.CertNumberOMAHAs.Contains(this))
            {
                previousValue.CertNumberOMAHAs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberOMAHAs.Contains(this))
                {
                    // Ensures a single entry for this record in the new company's
                    // CertNumberOMAHAs.
                    InspectionCompany.CertNumberOMAHAs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberOMAHA, this))
            {
                // Clears the old inspection's CertNumberOMAHA only while it still points here.
                previousValue.CertNumberOMAHA = null;
            }

            if (Inspection != null)
            {
                Inspection.CertNumberOMAHA = this;
            }
        }
    }

    /// <summary>
    /// Same linking rules as CertNumberVELTALIN. The other ends are the company's CertNumberSPRNGs
    /// list and the inspection's CertNumberSPRNG.
    /// </summary>
    public class CertNumberSPRNG
    {
        private int _inspectionCompanyId;
        private InspectionCompany _inspectionCompany;
        private Inspection _inspection;

        public virtual long CertNumberSPRNGId { get; set; }

        public virtual int InspectionCompanyId
        {
            get { return _inspectionCompanyId; }
            set
            {
                if (_inspectionCompanyId != value)
                {
                    // Same release-then-store order as the other classes. The company is dropped
                    // first, so its CertNumberSPRNGs no longer lists this record when the new id
                    // is written.
                    if (InspectionCompany != null && InspectionCompany.InspectionCompanyId != value)
                    {
                        InspectionCompany = null;
                    }
                    _inspectionCompanyId = value;
                }
            }
        }

        public virtual InspectionCompany InspectionCompany
        {
            get { return _inspectionCompany; }
            set
            {
                // Reference comparison; re-assigning the attached company is a no-op.
                if (!ReferenceEquals(_inspectionCompany, value))
                {
                    var previousValue = _inspectionCompany;
                    _inspectionCompany = value;
                    FixupInspectionCompany(previousValue);
                }
            }
        }

        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }

        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            // Removes this record from the previous company's CertNumberSPRNGs when present.
            if (previousValue != null && previousValue.CertNumberSPRNGs.Contains(this))
            {
                previousValue.CertNumberSPRNGs.Remove(this);
            }

            if (InspectionCompany != null)
            {
                if (!InspectionCompany.CertNumberSPRNGs.Contains(this))
                {
                    InspectionCompany.CertNumberSPRNGs.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    // Aligns the id with the new company. If the ids already match, nothing is
                    // written.
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }

        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.CertNumberSPRNG, this))
            {
                // Resets the former inspection's SPRNG link only if it is still this record.
                previousValue.CertNumberSPRNG = null;
            }

            if (Inspection != null)
            {
                // Links the new inspection back to this record, completing the one-to-one pair.
                Inspection.CertNumberSPRNG = this;
            }
        }
    }
}
