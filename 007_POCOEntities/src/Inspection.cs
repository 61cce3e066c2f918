/*
 * Holds one inspection record as plain properties and keeps its links to related entities
 * consistent from both sides. Each many-to-one link pairs a key property with a reference
 * property. Setting the reference runs a private Fixup method that moves this inspection between
 * the related entities' Inspections lists and copies the related key in. Setting the key drops a
 * reference whose key no longer matches. The shared _settingFK flag lets the two sides call each
 * other without a key being cleared mid-change, and Clone builds a copy that shares most related
 * entities with the source.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace POCO_Entities
{
    /// <summary>
    /// Scalar state lives in auto-properties or simple backing fields. Link state is split between
    /// key fields, reference fields and lazily created child collections, all declared after the
    /// properties. The key setters and the reference Fixup methods call into each other, so a
    /// change to either side of a link lands on both. A new instance starts with every reference
    /// null, every key at its default, and every field-backed flag at false.
    /// </summary>
    public class Inspection: ICloneable
    {
        /// <summary>
        /// Starts at false rather than null, so a new inspection reports false for this flag until
        /// told otherwise. The property still accepts null, so callers can't assume a value is
        /// present. The other flags with a private field behave the same way; the flags written as
        /// auto-properties, such as BoolGIPSA, start at null.
        /// </summary>
        private Nullable<bool> _boolUserFee = false;
        /// <summary>
        /// A plain key with no link logic. Clone copies it, so a copy carries the same InspectionId
        /// as its source.
        /// </summary>
        public virtual int InspectionId
        {
            get;
            set;
        }
    
        public virtual string PanTicketNumber
        {
            get;
            set;
        }
    
        /// <summary>
        /// The date and time properties that follow are nullable and start at null. Nothing here
        /// relates one to another, so none of them checks order, for example that a sample date
        /// comes before a certificate date.
        /// </summary>
        public virtual Nullable<System.DateTime> DateOfSample
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> DateOfService
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> DateOfEntry
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> DateOfCertificate
        {
            get;
            set;
        }
    
        /// <summary>
        /// Reads and writes the backing field directly with no check or side effect. The field, not
        /// the property type, is what makes the initial value false instead of null.
        /// </summary>
        public virtual Nullable<bool> BoolUserFee
        {
            get
            {
                return _boolUserFee;
            }
            set
            {
                _boolUserFee = value;
            }
        }
    
        private Nullable<bool> _boolTop = false;
        /// <summary>
        /// Same pattern as BoolUserFee: field-backed, initially false, and null can still be
        /// stored.
        /// </summary>
        public virtual Nullable<bool> BoolTop
        {
            get
            {
                return _boolTop;
            }
            set
            {
                _boolTop = value;
            }
        }
    
        private Nullable<bool> _boolDelivery = false;
        public virtual Nullable<bool> BoolDelivery
        {
            get
            {
                return _boolDelivery;
            }
            set
            {
                _boolDelivery = value;
            }
        }
    
        private Nullable<bool> _boolComposite = false;
        public virtual Nullable<bool> BoolComposite
        {
            get
            {
                return _boolComposite;
            }
            set
            {
                _boolComposite = value;
            }
        }
    
        private Nullable<bool> _boolBilled = false;
        public virtual Nullable<bool> BoolBilled
        {
            get
            {
                return _boolBilled;
            }
            set
            {
                _boolBilled = value;
            }
        }
    
        private Nullable<bool> _boolPrinted = false;
        public virtual Nullable<bool> BoolPrinted
        {
            get
            {
                return _boolPrinted;
            }
            set
            {
                _boolPrinted = value;
            }
        }
    
        private Nullable<bool> _boolProofed = false;
        public virtual Nullable<bool> BoolProofed
        {
            get
            {
                return _boolProofed;
            }
            set
            {
                _boolProofed = value;
            }
        }
    
        public virtual string PermitNumber
        {
            get;
            set;
        }
    
        public virtual string Identification
        {
            get;
            set;
        }
    
        public virtual string GrainGrade
        {
            get;
            set;
        }
    
        public virtual string Remarks
        {
            get;
            set;
        }
    
        /// <summary>
        /// Nullable, so an absent quantity reads as null rather than zero. No range is enforced, so
        /// negative values are stored as given.
        /// </summary>
        public virtual Nullable<int> Quantity
        {
            get;
            set;
        }
    
        public virtual string CertificateNumber
        {
            get;
            set;
        }
    
        public virtual string CompleteRemarks
        {
            get;
            set;
        }
    
        public virtual string GradeText
        {
            get;
            set;
        }
    
        /// <summary>
        /// Nullable long with no range check; null and zero are distinct values here.
        /// </summary>
        public virtual Nullable<long> FeeCB
        {
            get;
            set;
        }
    
        public virtual string EnteredBy
        {
            get;
            set;
        }
    
        /// <summary>
        /// Stored as a nullable double, so fractional amounts are kept as given and null means no
        /// value at all.
        /// </summary>
        public virtual Nullable<double> Bushels
        {
            get;
            set;
        }
    
        public virtual string CorrectionDueTo
        {
            get;
            set;
        }
    
        public virtual Nullable<long> ExportUnits
        {
            get;
            set;
        }
    
        public virtual string DownloadKey
        {
            get;
            set;
        }
    
        public virtual string PurposeCode
        {
            get;
            set;
        }
    
        /// <summary>
        /// An auto-property, unlike the field-backed flags above, so a new inspection reports null
        /// here rather than false.
        /// </summary>
        public virtual Nullable<bool> BoolGIPSA
        {
            get;
            set;
        }
    
        public virtual string Movement
        {
            get;
            set;
        }
    
        public virtual string OldCertificateNumber
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> DateOfObsolete
        {
            get;
            set;
        }
    
        /// <summary>
        /// Field-backed like the other flags, so a new inspection starts with false here while
        /// DateOfObsolete starts at null; nothing ties the two together.
        /// </summary>
        private Nullable<bool> _boolObsolete = false;
        public virtual Nullable<bool> BoolObsolete
        {
            get
            {
                return _boolObsolete;
            }
            set
            {
                _boolObsolete = value;
            }
        }
    
        /// <summary>
        /// Holds the key for the Consignee link. It is written only by the ConsigneeId setter, and
        /// FixupConsignee reaches it through that setter.
        /// </summary>
        private Nullable<int> _consigneeId;
        /// <summary>
        /// Nullable key for the Consignee link. Clearing the reference also clears this key,
        /// through the else branch in FixupConsignee.
        /// </summary>
        public virtual Nullable<int> ConsigneeId
        {
            get
            {
                return _consigneeId;
            }
            set
            {
                // The try/finally makes sure _settingFK is lowered again even if clearing the
                // reference throws partway through the Fixup.
                try
                {
                    // Raised before the reference can be cleared. FixupConsignee checks it and
                    // skips nulling the key, because the new key is about to be stored. Example:
                    // key 5 with Consignee id 5, then ConsigneeId = 7. The reference is set to
                    // null and the Fixup removes this inspection from that consignee's list. The
                    // flag stops the key becoming null, and the key ends at 7 with the reference
                    // null.
                    _settingFK = true;
                    // Comparison on nullable ints, so null against 7 counts as a change while null
                    // against null does not. Assigning the current value does nothing, and the
                    // attached reference is kept.
                    if (_consigneeId != value)
                    {
                        // The reference is kept only when its own key already equals the new
                        // value. This covers the call FixupConsignee makes when it copies the
                        // reference's key in: there the keys match, so the reference survives.
                        if (Consignee != null && Consignee.ConsigneeId != value)
                        {
                            // Goes through the Consignee setter, so FixupConsignee runs and takes
                            // this inspection out of the old consignee's Inspections list.
                            Consignee = null;
                        }
                        // Stored last, after any reference clearing, so the Fixup's null-key
                        // branch can't overwrite it.
                        _consigneeId = value;
                    }
                }
                finally
                {
                    // Lowered to false here, not restored to an earlier value, so the flag is only
                    // up for the span of this setter.
                    _settingFK = false;
                }
            }
        }
    
        private int _servicePointId;
        /// <summary>
        /// Non-nullable key: a new inspection starts at 0. FixupServicePoint has no branch that
        /// resets this key, so setting ServicePoint to null leaves the last key in place. Example:
        /// key 3 with the reference cleared still reads 3.
        /// </summary>
        public virtual int ServicePointId
        {
            get
            {
                return _servicePointId;
            }
            // Same sequence as the ConsigneeId setter: raise the flag, drop a reference whose key
            // differs, store the value, lower the flag. The reference's own ServicePointId is
            // compared, so only a mismatch clears it.
            set
            {
                try
                {
                    _settingFK = true;
                    if (_servicePointId != value)
                    {
                        if (ServicePoint != null && ServicePoint.ServicePointId != value)
                        {
                            ServicePoint = null;
                        }
                        _servicePointId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        private long _aCCAbbreviationId;
        /// <summary>
        /// Non-nullable long key with the same rules as ServicePointId. It starts at 0 and keeps
        /// its value when the ACCAbbreviation reference is cleared.
        /// </summary>
        public virtual long ACCAbbreviationId
        {
            get
            {
                return _aCCAbbreviationId;
            }
            // Compares against the ACCAbbreviationId of the attached reference. An equal value
            // leaves the reference alone, a different one detaches it through its setter before
            // the new key is stored.
            set
            {
                try
                {
                    _settingFK = true;
                    if (_aCCAbbreviationId != value)
                    {
                        if (ACCAbbreviation != null && ACCAbbreviation.ACCAbbreviationId != value)
                        {
                            ACCAbbreviation = null;
                        }
                        _aCCAbbreviationId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        private Nullable<int> _companyCarrierSampleMethodId;
        /// <summary>
        /// Nullable key, so FixupCompanyCarrierSampleMethod nulls it when the reference is cleared
        /// outside this setter. Inside this setter the raised flag prevents that.
        /// </summary>
        public virtual Nullable<int> CompanyCarrierSampleMethodId
        {
            get
            {
                return _companyCarrierSampleMethodId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_companyCarrierSampleMethodId != value)
                    {
                        if (CompanyCarrierSampleMethod != null && CompanyCarrierSampleMethod.CompanyCarrierSampleMethodId != value)
                        {
                            CompanyCarrierSampleMethod = null;
                        }
                        _companyCarrierSampleMethodId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        private int _certificateTypeServiceTypeId;
        /// <summary>
        /// Non-nullable key. It starts at 0 and is left unchanged when the
        /// CertificateTypeServiceType reference is set to null.
        /// </summary>
        public virtual int CertificateTypeServiceTypeId
        {
            get
            {
                return _certificateTypeServiceTypeId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_certificateTypeServiceTypeId != value)
                    {
                        if (CertificateTypeServiceType != null && CertificateTypeServiceType.CertificateTypeServiceTypeId != value)
                        {
                            CertificateTypeServiceType = null;
                        }
                        _certificateTypeServiceTypeId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        private int _inspectionTypeId;
        /// <summary>
        /// Non-nullable key with the same rules: default 0, kept when InspectionType is cleared,
        /// and it drops the reference only when that reference's key differs.
        /// </summary>
        public virtual int InspectionTypeId
        {
            get
            {
                return _inspectionTypeId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_inspectionTypeId != value)
                    {
                        if (InspectionType != null && InspectionType.InspectionTypeId != value)
                        {
                            InspectionType = null;
                        }
                        _inspectionTypeId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        /// <summary>
        /// Plain bool auto-property, so it can't hold null and starts at false.
        /// </summary>
        public virtual bool BoolBasis
        {
            get;
            set;
        }
    
        private int _customerConfigId;
        /// <summary>
        /// Non-nullable key for the CustomerConfig link. It is compared with
        /// CustomerConfig.CustomerConfigId and kept when that reference is cleared.
        /// </summary>
        public virtual int CustomerConfigId
        {
            get
            {
                return _customerConfigId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_customerConfigId != value)
                    {
                        if (CustomerConfig != null && CustomerConfig.CustomerConfigId != value)
                        {
                            CustomerConfig = null;
                        }
                        _customerConfigId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        private int _customerConfigLocationId;
        /// <summary>
        /// Key for the second link to the CustomerConfig type. It is checked against the location
        /// object's CustomerConfigId, because that type has no separate location key. Example: key
        /// 4 with a location whose CustomerConfigId is 4, then set to 6. The location reference is
        /// dropped and the key becomes 6.
        /// </summary>
        public virtual int CustomerConfigLocationId
        {
            get
            {
                return _customerConfigLocationId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_customerConfigLocationId != value)
                    {
                        // Matches FixupCustomerConfigLocation, which copies
                        // CustomerConfigLocation.CustomerConfigId into this key. The two checks
                        // agree, so a linked location is not dropped by its own key copy.
                        if (CustomerConfigLocation != null && CustomerConfigLocation.CustomerConfigId != value)
                        {
                            CustomerConfigLocation = null;
                        }
                        _customerConfigLocationId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        private int _inspectionCompanyConfigId;
        /// <summary>
        /// Non-nullable key for InspectionCompanyConfig: default 0, and left in place when the
        /// reference is cleared.
        /// </summary>
        public virtual int InspectionCompanyConfigId
        {
            get
            {
                return _inspectionCompanyConfigId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_inspectionCompanyConfigId != value)
                    {
                        if (InspectionCompanyConfig != null && InspectionCompanyConfig.InspectionCompanyConfigId != value)
                        {
                            InspectionCompanyConfig = null;
                        }
                        _inspectionCompanyConfigId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        public virtual Nullable<int> SampleDepth
        {
            get;
            set;
        }
    
        /// <summary>
        /// Field-backed flag, so it starts at false; null can still be assigned later.
        /// </summary>
        private Nullable<bool> _boolForceToSampleGrade = false;
        public virtual Nullable<bool> BoolForceToSampleGrade
        {
            get
            {
                return _boolForceToSampleGrade;
            }
            set
            {
                _boolForceToSampleGrade = value;
            }
        }
    
        private Nullable<int> _exportCountryId;
        /// <summary>
        /// Nullable key. FixupExportCountry resets it to null when the ExportCountry reference is
        /// cleared from outside this setter.
        /// </summary>
        public virtual Nullable<int> ExportCountryId
        {
            get
            {
                return _exportCountryId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_exportCountryId != value)
                    {
                        if (ExportCountry != null && ExportCountry.ExportCountryId != value)
                        {
                            ExportCountry = null;
                        }
                        _exportCountryId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        /// <summary>
        /// Plain bool auto-property, so it starts at false and can't be null, unlike the nullable
        /// flags around it.
        /// </summary>
        public virtual bool BoolFree
        {
            get;
            set;
        }
    
        private Nullable<int> _resultSentLogId;
        /// <summary>
        /// Nullable key for ResultSentLog, reset to null by FixupResultSentLog when the reference
        /// is cleared directly.
        /// </summary>
        public virtual Nullable<int> ResultSentLogId
        {
            get
            {
                return _resultSentLogId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_resultSentLogId != value)
                    {
                        if (ResultSentLog != null && ResultSentLog.ResultSentLogId != value)
                        {
                            ResultSentLog = null;
                        }
                        _resultSentLogId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        /// <summary>
        /// Nullable long with no range check. It is independent of Bushels and Quantity; nothing
        /// here converts one into another.
        /// </summary>
        public virtual Nullable<long> NetWeight
        {
            get;
            set;
        }
    
        public virtual string WeightClass
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> StartDateTime
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> EndDateTime
        {
            get;
            set;
        }
    
        public virtual string WeighMaster
        {
            get;
            set;
        }
    
        private Nullable<int> _inspectorId;
        /// <summary>
        /// Nullable key for the Inspector link. It follows the ConsigneeId pattern: cleared with
        /// the reference, but protected by the flag while this setter runs.
        /// </summary>
        public virtual Nullable<int> InspectorId
        {
            get
            {
                return _inspectorId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_inspectorId != value)
                    {
                        if (Inspector != null && Inspector.InspectorId != value)
                        {
                            Inspector = null;
                        }
                        _inspectorId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        private Nullable<bool> _boolIDWSubmitted = false;
        public virtual Nullable<bool> BoolIDWSubmitted
        {
            get
            {
                return _boolIDWSubmitted;
            }
            set
            {
                _boolIDWSubmitted = value;
            }
        }
    
        private Nullable<long> _consigneeResultSentLogId;
        /// <summary>
        /// Nullable long key, compared with ConsigneeResultSentLog.ConsigneeResultSentLogId and
        /// nulled by its Fixup when the reference is cleared directly.
        /// </summary>
        public virtual Nullable<long> ConsigneeResultSentLogId
        {
            get
            {
                return _consigneeResultSentLogId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_consigneeResultSentLogId != value)
                    {
                        if (ConsigneeResultSentLog != null && ConsigneeResultSentLog.ConsigneeResultSentLogId != value)
                        {
                            ConsigneeResultSentLog = null;
                        }
                        _consigneeResultSentLogId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        private Nullable<bool> _boolStowageExam = false;
        public virtual Nullable<bool> BoolStowageExam
        {
            get
            {
                return _boolStowageExam;
            }
            set
            {
                _boolStowageExam = value;
            }
        }
    
        private Nullable<long> _certificateNotificationId;
        /// <summary>
        /// Nullable long key for CertificateNotification. It is set to null when that reference is
        /// removed outside this setter.
        /// </summary>
        public virtual Nullable<long> CertificateNotificationId
        {
            get
            {
                return _certificateNotificationId;
            }
            set
            {
                try
                {
                    _settingFK = true;
                    if (_certificateNotificationId != value)
                    {
                        if (CertificateNotification != null && CertificateNotification.CertificateNotificationId != value)
                        {
                            CertificateNotification = null;
                        }
                        _certificateNotificationId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
    
        public virtual string Units
        {
            get;
            set;
        }
    
        public virtual bool BoolBottomNotSampled
        {
            get;
            set;
        }
    
        public virtual Nullable<bool> BoolRxAllOther
        {
            get;
            set;
        }
    
        public virtual Nullable<bool> BoolCxCharge
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> DateOfOldCert
        {
            get;
            set;
        }
    
        private Nullable<bool> _boolSpecified = false;
        public virtual Nullable<bool> BoolSpecified
        {
            get
            {
                return _boolSpecified;
            }
            set
            {
                _boolSpecified = value;
            }
        }
    
        private Nullable<bool> _boolSurrendered = false;
        public virtual Nullable<bool> BoolSurrendered
        {
            get
            {
                return _boolSurrendered;
            }
            set
            {
                _boolSurrendered = value;
            }
        }
    
        /// <summary>
        /// Non-nullable, so a new inspection holds default(DateTime), DateTime.MinValue, until
        /// assigned. Clone copies the value as is rather than stamping a new time.
        /// </summary>
        public virtual System.DateTime LastModified
        {
            get;
            set;
        }
    
        public virtual Nullable<bool> BoolBlackLight
        {
            get;
            set;
        }
    
        public virtual Nullable<bool> IsImported
        {
            get;
            set;
        }
    
        public virtual Nullable<bool> IsReProcessed
        {
            get;
            set;
        }
    
        public virtual string PrintedAt
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> DownloadDate
        {
            get;
            set;
        }
    
        public virtual Nullable<System.DateTime> DateIDWSubmitted
        {
            get;
            set;
        }
    
        public virtual string IDWFilename
        {
            get;
            set;
        }
    

        /// <summary>
        /// Many-to-one reference. Its setter stores the new object and then runs FixupConsignee
        /// with the old one, which keeps the consignee's Inspections list and ConsigneeId in step.
        /// </summary>
        public virtual Consignee Consignee
        {
            get
            {
                return _consignee;
            }
            set
            {
                // Assigning the object already held does nothing, so the Fixup never runs for a
                // repeat assignment. It also makes the Fixup's own callbacks end here instead of
                // looping.
                if (!ReferenceEquals(_consignee, value))
                {
                    var previousValue = _consignee;
                    // The field is stored before the Fixup runs, so the Fixup reads the new object
                    // through the property. Any callback from the other side that assigns the same
                    // object hits the reference check above and returns.
                    _consignee = value;
                    FixupConsignee(previousValue);
                }
            }
        }

        /// <summary>
        /// Same store-then-Fixup pattern, but its Fixup never clears ServicePointId, because that
        /// key is non-nullable.
        /// </summary>
        public virtual ServicePoint ServicePoint
        {
            get
            {
                return _servicePoint;
            }
            set
            {
                if (!ReferenceEquals(_servicePoint, value))
                {
                    var previousValue = _servicePoint;
                    _servicePoint = value;
                    FixupServicePoint(previousValue);
                }
            }
        }

        public virtual ACCAbbreviation ACCAbbreviation
        {
            get
            {
                return _aCCAbbreviation;
            }
            set
            {
                if (!ReferenceEquals(_aCCAbbreviation, value))
                {
                    var previousValue = _aCCAbbreviation;
                    _aCCAbbreviation = value;
                    FixupACCAbbreviation(previousValue);
                }
            }
        }

        /// <summary>
        /// The child collection is created on first read, with FixupInspectionFactorDatas attached
        /// to its change event. Items added later are pointed at this inspection, and items removed
        /// are detached if they still point here.
        /// </summary>
        public virtual FixupCollection<InspectionFactorData> InspectionFactorDatas
        {
            get
            {
                // Lazy creation means merely reading the property, as Clone does on the source,
                // leaves an empty collection in the field afterwards.
                if (_inspectionFactorDatas == null)
                {
                    var newCollection = new FixupCollection<InspectionFactorData>();
                    newCollection.CollectionChanged += FixupInspectionFactorDatas;
                    _inspectionFactorDatas = newCollection;
                }
                return _inspectionFactorDatas;
            }
            set
            {
                // Swapping in the same collection object does nothing, so the handler is never
                // attached twice to one collection.
                if (!ReferenceEquals(_inspectionFactorDatas, value))
                {
                    var previousValue = _inspectionFactorDatas;
                    if (previousValue != null)
                    {
                        // Detached from the old collection so later changes there no longer touch
                        // this inspection. Items left in it keep whatever Inspection they had; the
                        // swap does not re-point them.
                        previousValue.CollectionChanged -= FixupInspectionFactorDatas;
                    }
                    _inspectionFactorDatas = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        // Only later changes fire the handler. Items already inside the new
                        // collection are not pointed at this inspection by the assignment, and
                        // Clone relies on that for Invoices.
                        newValue.CollectionChanged += FixupInspectionFactorDatas;
                    }
                }
            }
        }

        /// <summary>
        /// Store-then-Fixup reference for CompanyCarrierSampleMethod. Clearing it also nulls
        /// CompanyCarrierSampleMethodId unless the key setter is the caller.
        /// </summary>
        public virtual CompanyCarrierSampleMethod CompanyCarrierSampleMethod
        {
            get
            {
                return _companyCarrierSampleMethod;
            }
            set
            {
                if (!ReferenceEquals(_companyCarrierSampleMethod, value))
                {
                    var previousValue = _companyCarrierSampleMethod;
                    _companyCarrierSampleMethod = value;
                    FixupCompanyCarrierSampleMethod(previousValue);
                }
            }
        }

        /// <summary>
        /// Lazily created like InspectionFactorDatas, with FixupInspectionRemarksSpecialGrades
        /// keeping each item's Inspection in step with membership.
        /// </summary>
        public virtual FixupCollection<InspectionRemarksSpecialGrades> InspectionRemarksSpecialGrades
        {
            get
            {
                if (_inspectionRemarksSpecialGrades == null)
                {
                    var newCollection = new FixupCollection<InspectionRemarksSpecialGrades>();
                    newCollection.CollectionChanged += FixupInspectionRemarksSpecialGrades;
                    _inspectionRemarksSpecialGrades = newCollection;
                }
                return _inspectionRemarksSpecialGrades;
            }
            set
            {
                // The old collection's handler is removed before the field changes, so changes to
                // it after the swap no longer re-point its items.
                if (!ReferenceEquals(_inspectionRemarksSpecialGrades, value))
                {
                    var previousValue = _inspectionRemarksSpecialGrades;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInspectionRemarksSpecialGrades;
                    }
                    _inspectionRemarksSpecialGrades = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInspectionRemarksSpecialGrades;
                    }
                }
            }
        }

        public virtual CertificateTypeServiceType CertificateTypeServiceType
        {
            get
            {
                return _certificateTypeServiceType;
            }
            set
            {
                if (!ReferenceEquals(_certificateTypeServiceType, value))
                {
                    var previousValue = _certificateTypeServiceType;
                    _certificateTypeServiceType = value;
                    FixupCertificateTypeServiceType(previousValue);
                }
            }
        }

        public virtual InspectionType InspectionType
        {
            get
            {
                return _inspectionType;
            }
            set
            {
                if (!ReferenceEquals(_inspectionType, value))
                {
                    var previousValue = _inspectionType;
                    _inspectionType = value;
                    FixupInspectionType(previousValue);
                }
            }
        }

        /// <summary>
        /// Lazily created child collection whose change handler is FixupInvoices. The setter
        /// attaches that handler only to the collection it receives, without touching the items
        /// already inside.
        /// </summary>
        public virtual FixupCollection<Invoice> Invoices
        {
            get
            {
                if (_invoices == null)
                {
                    var newCollection = new FixupCollection<Invoice>();
                    newCollection.CollectionChanged += FixupInvoices;
                    _invoices = newCollection;
                }
                return _invoices;
            }
            set
            {
                // The null checks allow both assigning null and replacing a missing collection. A
                // later read after assigning null builds a fresh, empty collection.
                if (!ReferenceEquals(_invoices, value))
                {
                    var previousValue = _invoices;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInvoices;
                    }
                    _invoices = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInvoices;
                    }
                }
            }
        }

        /// <summary>
        /// Reference for the CustomerConfig link. Its Fixup works with CustomerConfig.Inspections,
        /// while the other link to the same type works with LocationInspections.
        /// </summary>
        public virtual CustomerConfig CustomerConfig
        {
            get
            {
                return _customerConfig;
            }
            set
            {
                if (!ReferenceEquals(_customerConfig, value))
                {
                    var previousValue = _customerConfig;
                    _customerConfig = value;
                    FixupCustomerConfig(previousValue);
                }
            }
        }

        /// <summary>
        /// A second reference of type CustomerConfig, kept separate from CustomerConfig. Its Fixup
        /// uses that object's LocationInspections list and CustomerConfigId, so one object can hold
        /// this inspection in both lists.
        /// </summary>
        public virtual CustomerConfig CustomerConfigLocation
        {
            get
            {
                return _customerConfigLocation;
            }
            set
            {
                if (!ReferenceEquals(_customerConfigLocation, value))
                {
                    var previousValue = _customerConfigLocation;
                    _customerConfigLocation = value;
                    FixupCustomerConfigLocation(previousValue);
                }
            }
        }

        /// <summary>
        /// Store-then-Fixup reference. InspectionCompanyConfigId is non-nullable and stays
        /// unchanged when this is set to null.
        /// </summary>
        public virtual InspectionCompanyConfig InspectionCompanyConfig
        {
            get
            {
                return _inspectionCompanyConfig;
            }
            set
            {
                if (!ReferenceEquals(_inspectionCompanyConfig, value))
                {
                    var previousValue = _inspectionCompanyConfig;
                    _inspectionCompanyConfig = value;
                    FixupInspectionCompanyConfig(previousValue);
                }
            }
        }

        /// <summary>
        /// Clearing this reference from outside the key setter also sets ExportCountryId to null
        /// through FixupExportCountry.
        /// </summary>
        public virtual ExportCountry ExportCountry
        {
            get
            {
                return _exportCountry;
            }
            set
            {
                if (!ReferenceEquals(_exportCountry, value))
                {
                    var previousValue = _exportCountry;
                    _exportCountry = value;
                    FixupExportCountry(previousValue);
                }
            }
        }

        /// <summary>
        /// Clearing this reference directly also nulls ResultSentLogId. Setting a new one adds this
        /// inspection to its Inspections list and copies its key.
        /// </summary>
        public virtual ResultSentLog ResultSentLog
        {
            get
            {
                return _resultSentLog;
            }
            set
            {
                if (!ReferenceEquals(_resultSentLog, value))
                {
                    var previousValue = _resultSentLog;
                    _resultSentLog = value;
                    FixupResultSentLog(previousValue);
                }
            }
        }

        /// <summary>
        /// Store-then-Fixup reference for the Inspector link, paired with the nullable InspectorId
        /// key.
        /// </summary>
        public virtual Inspector Inspector
        {
            get
            {
                return _inspector;
            }
            set
            {
                if (!ReferenceEquals(_inspector, value))
                {
                    var previousValue = _inspector;
                    _inspector = value;
                    FixupInspector(previousValue);
                }
            }
        }

        /// <summary>
        /// Store-then-Fixup reference whose Fixup keeps ConsigneeResultSentLogId in step and nulls
        /// it when the reference is cleared directly.
        /// </summary>
        public virtual ConsigneeResultSentLog ConsigneeResultSentLog
        {
            get
            {
                return _consigneeResultSentLog;
            }
            set
            {
                if (!ReferenceEquals(_consigneeResultSentLog, value))
                {
                    var previousValue = _consigneeResultSentLog;
                    _consigneeResultSentLog = value;
                    FixupConsigneeResultSentLog(previousValue);
                }
            }
        }

        /// <summary>
        /// Reference paired with the nullable CertificateNotificationId key. The key is nulled by
        /// the Fixup when the reference is removed outside the key setter.
        /// </summary>
        public virtual CertificateNotification CertificateNotification
        {
            get
            {
                return _certificateNotification;
            }
            set
            {
                if (!ReferenceEquals(_certificateNotification, value))
                {
                    var previousValue = _certificateNotification;
                    _certificateNotification = value;
                    FixupCertificateNotification(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link with no key property here. The setter stores the object, and
        /// FixupCertNumberBRIROTOR releases the old object and points the new one's Inspection back
        /// at this inspection. The other CertNumber links below follow the same pattern.
        /// </summary>
        public virtual CertNumberBRIROTOR CertNumberBRIROTOR
        {
            get
            {
                return _certNumberBRIROTOR;
            }
            set
            {
                if (!ReferenceEquals(_certNumberBRIROTOR, value))
                {
                    var previousValue = _certNumberBRIROTOR;
                    _certNumberBRIROTOR = value;
                    FixupCertNumberBRIROTOR(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberABER CertNumberABER
        {
            get
            {
                return _certNumberABER;
            }
            set
            {
                if (!ReferenceEquals(_certNumberABER, value))
                {
                    var previousValue = _certNumberABER;
                    _certNumberABER = value;
                    FixupCertNumberABER(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberAMAR CertNumberAMAR
        {
            get
            {
                return _certNumberAMAR;
            }
            set
            {
                if (!ReferenceEquals(_certNumberAMAR, value))
                {
                    var previousValue = _certNumberAMAR;
                    _certNumberAMAR = value;
                    FixupCertNumberAMAR(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberCHAMP CertNumberCHAMP
        {
            get
            {
                return _certNumberCHAMP;
            }
            set
            {
                if (!ReferenceEquals(_certNumberCHAMP, value))
                {
                    var previousValue = _certNumberCHAMP;
                    _certNumberCHAMP = value;
                    FixupCertNumberCHAMP(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberVELTALIN CertNumberVELTALIN
        {
            get
            {
                return _certNumberVELTALIN;
            }
            set
            {
                if (!ReferenceEquals(_certNumberVELTALIN, value))
                {
                    var previousValue = _certNumberVELTALIN;
                    _certNumberVELTALIN = value;
                    FixupCertNumberVELTALIN(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberENID CertNumberENID
        {
            get
            {
                return _certNumberENID;
            }
            set
            {
                if (!ReferenceEquals(_certNumberENID, value))
                {
                    var previousValue = _certNumberENID;
                    _certNumberENID = value;
                    FixupCertNumberENID(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberFARW CertNumberFARW
        {
            get
            {
                return _certNumberFARW;
            }
            set
            {
                if (!ReferenceEquals(_certNumberFARW, value))
                {
                    var previousValue = _certNumberFARW;
                    _certNumberFARW = value;
                    FixupCertNumberFARW(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberFREM CertNumberFREM
        {
            get
            {
                return _certNumberFREM;
            }
            set
            {
                if (!ReferenceEquals(_certNumberFREM, value))
                {
                    var previousValue = _certNumberFREM;
                    _certNumberFREM = value;
                    FixupCertNumberFREM(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberHAST CertNumberHAST
        {
            get
            {
                return _certNumberHAST;
            }
            set
            {
                if (!ReferenceEquals(_certNumberHAST, value))
                {
                    var previousValue = _certNumberHAST;
                    _certNumberHAST = value;
                    FixupCertNumberHAST(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberIDAHO CertNumberIDAHO
        {
            get
            {
                return _certNumberIDAHO;
            }
            set
            {
                if (!ReferenceEquals(_certNumberIDAHO, value))
                {
                    var previousValue = _certNumberIDAHO;
                    _certNumberIDAHO = value;
                    FixupCertNumberIDAHO(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberIOGI CertNumberIOGI
        {
            get
            {
                return _certNumberIOGI;
            }
            set
            {
                if (!ReferenceEquals(_certNumberIOGI, value))
                {
                    var previousValue = _certNumberIOGI;
                    _certNumberIOGI = value;
                    FixupCertNumberIOGI(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberJAME CertNumberJAME
        {
            get
            {
                return _certNumberJAME;
            }
            set
            {
                if (!ReferenceEquals(_certNumberJAME, value))
                {
                    var previousValue = _certNumberJAME;
                    _certNumberJAME = value;
                    FixupCertNumberJAME(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberKEOK CertNumberKEOK
        {
            get
            {
                return _certNumberKEOK;
            }
            set
            {
                if (!ReferenceEquals(_certNumberKEOK, value))
                {
                    var previousValue = _certNumberKEOK;
                    _certNumberKEOK = value;
                    FixupCertNumberKEOK(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberLINC CertNumberLINC
        {
            get
            {
                return _certNumberLINC;
            }
            set
            {
                if (!ReferenceEquals(_certNumberLINC, value))
                {
                    var previousValue = _certNumberLINC;
                    _certNumberLINC = value;
                    FixupCertNumberLINC(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberMINOT CertNumberMINOT
        {
            get
            {
                return _certNumberMINOT;
            }
            set
            {
                if (!ReferenceEquals(_certNumberMINOT, value))
                {
                    var previousValue = _certNumberMINOT;
                    _certNumberMINOT = value;
                    FixupCertNumberMINOT(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberNPGI CertNumberNPGI
        {
            get
            {
                return _certNumberNPGI;
            }
            set
            {
                if (!ReferenceEquals(_certNumberNPGI, value))
                {
                    var previousValue = _certNumberNPGI;
                    _certNumberNPGI = value;
                    FixupCertNumberNPGI(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberOMAHA CertNumberOMAHA
        {
            get
            {
                return _certNumberOMAHA;
            }
            set
            {
                if (!ReferenceEquals(_certNumberOMAHA, value))
                {
                    var previousValue = _certNumberOMAHA;
                    _certNumberOMAHA = value;
                    FixupCertNumberOMAHA(previousValue);
                }
            }
        }

        /// <summary>
        /// One-to-one link, synchronised as for CertNumberBRIROTOR.
        /// </summary>
        public virtual CertNumberSPRNG CertNumberSPRNG
        {
            get
            {
                return _certNumberSPRNG;
            }
            set
            {
                if (!ReferenceEquals(_certNumberSPRNG, value))
                {
                    var previousValue = _certNumberSPRNG;
                    _certNumberSPRNG = value;
                    FixupCertNumberSPRNG(previousValue);
                }
            }
        }

        /// <summary>
        /// Raised only while a key setter runs. It tells the Fixup methods for nullable keys not to
        /// null the key when the key setter itself has just cleared the reference. It is a single
        /// flag shared by every link on this instance.
        /// </summary>
        private bool _settingFK = false;
        /// <summary>
        /// Backing fields for the references are written only by their property setters, which
        /// always run the matching Fixup afterwards.
        /// </summary>
        private Consignee _consignee;
        private ServicePoint _servicePoint;
        private ACCAbbreviation _aCCAbbreviation;
        /// <summary>
        /// The three collection fields stay null until the property is first read or assigned. The
        /// getters attach the change handler when they create one.
        /// </summary>
        private FixupCollection<InspectionFactorData> _inspectionFactorDatas;
        private CompanyCarrierSampleMethod _companyCarrierSampleMethod;
        private FixupCollection<InspectionRemarksSpecialGrades> _inspectionRemarksSpecialGrades;
        private CertificateTypeServiceType _certificateTypeServiceType;
        private InspectionType _inspectionType;
        private FixupCollection<Invoice> _invoices;
        private CustomerConfig _customerConfig;
        private CustomerConfig _customerConfigLocation;
        private InspectionCompanyConfig _inspectionCompanyConfig;
        private ExportCountry _exportCountry;
        private ResultSentLog _resultSentLog;
        private Inspector _inspector;
        private ConsigneeResultSentLog _consigneeResultSentLog;
        private CertificateNotification _certificateNotification;
        /// <summary>
        /// One-to-one backing fields. None of them is copied by Clone, so a copy starts with each
        /// of these null.
        /// </summary>
        private CertNumberBRIROTOR _certNumberBRIROTOR;
        private CertNumberABER _certNumberABER;
        private CertNumberAMAR _certNumberAMAR;
        private CertNumberCHAMP _certNumberCHAMP;
        private CertNumberVELTALIN _certNumberVELTALIN;
        private CertNumberENID _certNumberENID;
        private CertNumberFARW _certNumberFARW;
        private CertNumberFREM _certNumberFREM;
        private CertNumberHAST _certNumberHAST;
        private CertNumberIDAHO _certNumberIDAHO;
        private CertNumberIOGI _certNumberIOGI;
        private CertNumberJAME _certNumberJAME;
        private CertNumberKEOK _certNumberKEOK;
        private CertNumberLINC _certNumberLINC;
        private CertNumberMINOT _certNumberMINOT;
        private CertNumberNPGI _certNumberNPGI;
        private CertNumberOMAHA _certNumberOMAHA;
        private CertNumberSPRNG _certNumberSPRNG;

        /// <summary>
        /// Takes the reference value from before the change. First it removes this inspection from
        /// that consignee's list. If a new consignee is set, it adds this inspection to its list
        /// and copies its key in. If none is set, it nulls ConsigneeId unless the key setter is the
        /// caller. Example: Consignee set to one with id 9 while the key is 7 leads to list add and
        /// key 9.
        /// </summary>
        private void FixupConsignee(Consignee previousValue)
        {
            // Checked with Contains first so nothing is removed when the inspection was never in
            // the old list, for example when the old consignee was loaded without it.
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (Consignee != null)
            {
                // The Contains check keeps the list free of duplicates when the other side has
                // already added this inspection.
                if (!Consignee.Inspections.Contains(this))
                {
                    Consignee.Inspections.Add(this);
                }
                // Copying the key goes through the ConsigneeId setter. There the reference's key
                // matches the new value, so the reference is kept.
                if (ConsigneeId != Consignee.ConsigneeId)
                {
                    ConsigneeId = Consignee.ConsigneeId;
                }
            }
            else if (!_settingFK)
            {
                // Reached when the reference was cleared by a caller, not by the key setter.
                // Example: key 9, Consignee set to null, flag down, so the key becomes null as
                // well.
                ConsigneeId = null;
            }
        }

        /// <summary>
        /// Same list moves as FixupConsignee, but with no branch for a null reference. The
        /// non-nullable ServicePointId keeps its last value after the reference is cleared.
        /// </summary>
        private void FixupServicePoint(ServicePoint previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (ServicePoint != null)
            {
                if (!ServicePoint.Inspections.Contains(this))
                {
                    ServicePoint.Inspections.Add(this);
                }
                if (ServicePointId != ServicePoint.ServicePointId)
                {
                    ServicePointId = ServicePoint.ServicePointId;
                }
            }
        }

        /// <summary>
        /// Moves this inspection between ACCAbbreviation Inspections lists and copies the long key.
        /// Clearing the reference leaves the key unchanged.
        /// </summary>
        private void FixupACCAbbreviation(ACCAbbreviation previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (ACCAbbreviation != null)
            {
                if (!ACCAbbreviation.Inspections.Contains(this))
                {
                    ACCAbbreviation.Inspections.Add(this);
                }
                if (ACCAbbreviationId != ACCAbbreviation.ACCAbbreviationId)
                {
                    ACCAbbreviationId = ACCAbbreviation.ACCAbbreviationId;
                }
            }
        }

        /// <summary>
        /// Nullable-key variant: it adds to the new list, copies the key, or nulls the key when the
        /// reference is cleared from outside the key setter.
        /// </summary>
        private void FixupCompanyCarrierSampleMethod(CompanyCarrierSampleMethod previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (CompanyCarrierSampleMethod != null)
            {
                if (!CompanyCarrierSampleMethod.Inspections.Contains(this))
                {
                    CompanyCarrierSampleMethod.Inspections.Add(this);
                }
                if (CompanyCarrierSampleMethodId != CompanyCarrierSampleMethod.CompanyCarrierSampleMethodId)
                {
                    CompanyCarrierSampleMethodId = CompanyCarrierSampleMethod.CompanyCarrierSampleMethodId;
                }
            }
            else if (!_settingFK)
            {
                CompanyCarrierSampleMethodId = null;
            }
        }

        /// <summary>
        /// Non-nullable variant: list moves and key copy only, so CertificateTypeServiceTypeId
        /// survives the reference being set to null.
        /// </summary>
        private void FixupCertificateTypeServiceType(CertificateTypeServiceType previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (CertificateTypeServiceType != null)
            {
                if (!CertificateTypeServiceType.Inspections.Contains(this))
                {
                    CertificateTypeServiceType.Inspections.Add(this);
                }
                if (CertificateTypeServiceTypeId != CertificateTypeServiceType.CertificateTypeServiceTypeId)
                {
                    CertificateTypeServiceTypeId = CertificateTypeServiceType.CertificateTypeServiceTypeId;
                }
            }
        }

        /// <summary>
        /// Same non-nullable pattern for InspectionType: lists updated, key copied, key kept on
        /// clear.
        /// </summary>
        private void FixupInspectionType(InspectionType previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (InspectionType != null)
            {
                if (!InspectionType.Inspections.Contains(this))
                {
                    InspectionType.Inspections.Add(this);
                }
                if (InspectionTypeId != InspectionType.InspectionTypeId)
                {
                    InspectionTypeId = InspectionType.InspectionTypeId;
                }
            }
        }

        /// <summary>
        /// Works on CustomerConfig.Inspections, never on LocationInspections, so it doesn't disturb
        /// the location link even when both point at one object.
        /// </summary>
        private void FixupCustomerConfig(CustomerConfig previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (CustomerConfig != null)
            {
                if (!CustomerConfig.Inspections.Contains(this))
                {
                    CustomerConfig.Inspections.Add(this);
                }
                if (CustomerConfigId != CustomerConfig.CustomerConfigId)
                {
                    CustomerConfigId = CustomerConfig.CustomerConfigId;
                }
            }
        }

        /// <summary>
        /// Mirrors FixupCustomerConfig but uses LocationInspections and copies CustomerConfigId
        /// into CustomerConfigLocationId. With no null branch, the location key keeps its value
        /// when the reference is cleared.
        /// </summary>
        private void FixupCustomerConfigLocation(CustomerConfig previousValue)
        {
            if (previousValue != null && previousValue.LocationInspections.Contains(this))
            {
                previousValue.LocationInspections.Remove(this);
            }

            if (CustomerConfigLocation != null)
            {
                if (!CustomerConfigLocation.LocationInspections.Contains(this))
                {
                    CustomerConfigLocation.LocationInspections.Add(this);
                }
                if (CustomerConfigLocationId != CustomerConfigLocation.CustomerConfigId)
                {
                    CustomerConfigLocationId = CustomerConfigLocation.CustomerConfigId;
                }
            }
        }

        /// <summary>
        /// Non-nullable variant for InspectionCompanyConfig: list moves and key copy, with no key
        /// reset.
        /// </summary>
        private void FixupInspectionCompanyConfig(InspectionCompanyConfig previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (InspectionCompanyConfig != null)
            {
                if (!InspectionCompanyConfig.Inspections.Contains(this))
                {
                    InspectionCompanyConfig.Inspections.Add(this);
                }
                if (InspectionCompanyConfigId != InspectionCompanyConfig.InspectionCompanyConfigId)
                {
                    InspectionCompanyConfigId = InspectionCompanyConfig.InspectionCompanyConfigId;
                }
            }
        }

        /// <summary>
        /// Nullable-key variant: on a null reference it nulls ExportCountryId unless
        /// ExportCountryId's own setter is running.
        /// </summary>
        private void FixupExportCountry(ExportCountry previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (ExportCountry != null)
            {
                if (!ExportCountry.Inspections.Contains(this))
                {
                    ExportCountry.Inspections.Add(this);
                }
                if (ExportCountryId != ExportCountry.ExportCountryId)
                {
                    ExportCountryId = ExportCountry.ExportCountryId;
                }
            }
            else if (!_settingFK)
            {
                ExportCountryId = null;
            }
        }

        /// <summary>
        /// Nullable-key variant for ResultSentLog, with the same list moves and the same
        /// flag-guarded key reset.
        /// </summary>
        private void FixupResultSentLog(ResultSentLog previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (ResultSentLog != null)
            {
                if (!ResultSentLog.Inspections.Contains(this))
                {
                    ResultSentLog.Inspections.Add(this);
                }
                if (ResultSentLogId != ResultSentLog.ResultSentLogId)
                {
                    ResultSentLogId = ResultSentLog.ResultSentLogId;
                }
            }
            else if (!_settingFK)
            {
                ResultSentLogId = null;
            }
        }

        /// <summary>
        /// Nullable-key variant for Inspector: the old inspector loses this inspection, the new one
        /// gains it, and its key is copied or nulled.
        /// </summary>
        private void FixupInspector(Inspector previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (Inspector != null)
            {
                if (!Inspector.Inspections.Contains(this))
                {
                    Inspector.Inspections.Add(this);
                }
                if (InspectorId != Inspector.InspectorId)
                {
                    InspectorId = Inspector.InspectorId;
                }
            }
            else if (!_settingFK)
            {
                InspectorId = null;
            }
        }

        /// <summary>
        /// Nullable long key variant: ConsigneeResultSentLogId follows the reference or becomes
        /// null when the reference is cleared directly.
        /// </summary>
        private void FixupConsigneeResultSentLog(ConsigneeResultSentLog previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (ConsigneeResultSentLog != null)
            {
                if (!ConsigneeResultSentLog.Inspections.Contains(this))
                {
                    ConsigneeResultSentLog.Inspections.Add(this);
                }
                if (ConsigneeResultSentLogId != ConsigneeResultSentLog.ConsigneeResultSentLogId)
                {
                    ConsigneeResultSentLogId = ConsigneeResultSentLog.ConsigneeResultSentLogId;
                }
            }
            else if (!_settingFK)
            {
                ConsigneeResultSentLogId = null;
            }
        }

        /// <summary>
        /// Nullable long key variant for CertificateNotification, with the same flag-guarded reset
        /// to null.
        /// </summary>
        private void FixupCertificateNotification(CertificateNotification previousValue)
        {
            if (previousValue != null && previousValue.Inspections.Contains(this))
            {
                previousValue.Inspections.Remove(this);
            }

            if (CertificateNotification != null)
            {
                if (!CertificateNotification.Inspections.Contains(this))
                {
                    CertificateNotification.Inspections.Add(this);
                }
                if (CertificateNotificationId != CertificateNotification.CertificateNotificationId)
                {
                    CertificateNotificationId = CertificateNotification.CertificateNotificationId;
                }
            }
            else if (!_settingFK)
            {
                CertificateNotificationId = null;
            }
        }

        /// <summary>
        /// Releases the old object only if it still points at this inspection, so an object already
        /// reassigned elsewhere is left alone. Then it points the new object at this inspection. No
        /// key is involved on this side.
        /// </summary>
        private void FixupCertNumberBRIROTOR(CertNumberBRIROTOR previousValue)
        {
            // The reference check stops this method from clearing a link that another inspection
            // now owns.
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberBRIROTOR != null)
            {
                // The assignment on the other side can call back into CertNumberBRIROTOR's setter. The
                // reference check there turns that call into a no-op.
                CertNumberBRIROTOR.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberABER(CertNumberABER previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberABER != null)
            {
                CertNumberABER.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberAMAR(CertNumberAMAR previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberAMAR != null)
            {
                CertNumberAMAR.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberCHAMP(CertNumberCHAMP previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberCHAMP != null)
            {
                CertNumberCHAMP.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberVELTALIN(CertNumberVELTALIN previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberVELTALIN != null)
            {
                CertNumberVELTALIN.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberENID(CertNumberENID previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberENID != null)
            {
                CertNumberENID.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberFARW(CertNumberFARW previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberFARW != null)
            {
                CertNumberFARW.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberFREM(CertNumberFREM previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberFREM != null)
            {
                CertNumberFREM.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberHAST(CertNumberHAST previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberHAST != null)
            {
                CertNumberHAST.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberIDAHO(CertNumberIDAHO previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberIDAHO != null)
            {
                CertNumberIDAHO.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberIOGI(CertNumberIOGI previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberIOGI != null)
            {
                CertNumberIOGI.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberJAME(CertNumberJAME previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberJAME != null)
            {
                CertNumberJAME.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberKEOK(CertNumberKEOK previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberKEOK != null)
            {
                CertNumberKEOK.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberLINC(CertNumberLINC previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberLINC != null)
            {
                CertNumberLINC.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberMINOT(CertNumberMINOT previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberMINOT != null)
            {
                CertNumberMINOT.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberNPGI(CertNumberNPGI previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberNPGI != null)
            {
                CertNumberNPGI.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberOMAHA(CertNumberOMAHA previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberOMAHA != null)
            {
                CertNumberOMAHA.Inspection = this;
            }
        }

        /// <summary>
        /// Same release-then-attach rule as FixupCertNumberBRIROTOR.
        /// </summary>
        private void FixupCertNumberSPRNG(CertNumberSPRNG previousValue)
        {
            if (previousValue != null && ReferenceEquals(previousValue.Inspection, this))
            {
                previousValue.Inspection = null;
            }

            if (CertNumberSPRNG != null)
            {
                CertNumberSPRNG.Inspection = this;
            }
        }

        /// <summary>
        /// Runs on each change to the InspectionFactorDatas collection. Added items are pointed at
        /// this inspection. Removed items are detached only when they still point here.
        /// </summary>
        private void FixupInspectionFactorDatas(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (InspectionFactorData item in e.NewItems)
                {
                    // Assigned without checking the item's current owner, so adding an item here
                    // moves it from whichever inspection it pointed at before.
                    item.Inspection = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (InspectionFactorData item in e.OldItems)
                {
                    // Example: an item moved to another inspection and then removed from this
                    // collection keeps its new owner, because the reference check fails.
                    if (ReferenceEquals(item.Inspection, this))
                    {
                        item.Inspection = null;
                    }
                }
            }
        }

        /// <summary>
        /// Same add-then-remove handling for InspectionRemarksSpecialGrades items, driven by that
        /// collection's change event.
        /// </summary>
        private void FixupInspectionRemarksSpecialGrades(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (InspectionRemarksSpecialGrades item in e.NewItems)
                {
                    item.Inspection = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (InspectionRemarksSpecialGrades item in e.OldItems)
                {
                    if (ReferenceEquals(item.Inspection, this))
                    {
                        item.Inspection = null;
                    }
                }
            }
        }

        /// <summary>
        /// Same handling for Invoices. It only sees changes to the collection that currently has
        /// the handler attached, which is why Clone fills a collection before assigning it.
        /// </summary>
        private void FixupInvoices(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Invoice item in e.NewItems)
                {
                    item.Inspection = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (Invoice item in e.OldItems)
                {
                    if (ReferenceEquals(item.Inspection, this))
                    {
                        item.Inspection = null;
                    }
                }
            }
        }

        #region ICloneable

        /// <summary>
        /// Explicit interface form that returns the typed Clone result as object for callers going
        /// through ICloneable.
        /// </summary>
        object ICloneable.Clone()
        {
            return this.Clone();
        }

        /// <summary>
        /// Builds a copy that shares the related entities with the source rather than duplicating
        /// them. Because each reference goes through its setter, the copy is also added to every
        /// shared entity's Inspections list next to the source. Factor data and special-grade rows
        /// are cloned per item, invoices are shared, and the one-to-one CertNumber links are not
        /// copied.
        /// </summary>
        public Inspection Clone()
        {
            // A fresh instance starts with the field-backed flags at false. The copies below
            // overwrite them, including with null when the source holds null.
            var retVal = new Inspection();
            // The reference is assigned before its key. The Fixup adds the copy to the shared list
            // and copies the key, so the following key assignment finds an equal value and does
            // nothing. When the source reference is null, the reference assignment is a no-op and
            // only the key is copied.
            retVal.ACCAbbreviation = this.ACCAbbreviation;
            retVal.ACCAbbreviationId = this.ACCAbbreviationId;
            retVal.BoolBasis = this.BoolBasis;
            retVal.BoolBilled = this.BoolBilled;
            retVal.BoolBottomNotSampled = this.BoolBottomNotSampled;
            retVal.BoolComposite = this.BoolComposite;
            retVal.BoolDelivery = this.BoolDelivery;
            retVal.BoolForceToSampleGrade = this.BoolForceToSampleGrade;
            retVal.BoolFree = this.BoolFree;
            retVal.BoolGIPSA = this.BoolGIPSA;
            retVal.BoolObsolete = this.BoolObsolete;
            retVal.BoolPrinted = this.BoolPrinted;
            retVal.BoolProofed = this.BoolProofed;
            retVal.BoolTop = this.BoolTop;
            retVal.BoolUserFee = this.BoolUserFee;
            retVal.BoolIDWSubmitted = this.BoolIDWSubmitted;
            retVal.BoolSpecified = this.BoolSpecified;
            retVal.BoolStowageExam = this.BoolStowageExam;
            retVal.BoolSurrendered = this.BoolSurrendered;
            retVal.BoolRxAllOther = this.BoolRxAllOther;
            retVal.BoolCxCharge = this.BoolCxCharge;
            retVal.BoolBlackLight = this.BoolBlackLight;
            retVal.Bushels = this.Bushels;
            retVal.CertificateNotification = this.CertificateNotification;
            retVal.CertificateNotificationId = this.CertificateNotificationId;
            retVal.CertificateNumber = this.CertificateNumber;
            retVal.CertificateTypeServiceType = this.CertificateTypeServiceType;
            retVal.CertificateTypeServiceTypeId = this.CertificateTypeServiceTypeId;
            retVal.CompanyCarrierSampleMethod = this.CompanyCarrierSampleMethod;
            retVal.CompanyCarrierSampleMethodId = this.CompanyCarrierSampleMethodId;
            retVal.CompleteRemarks = this.CompleteRemarks;
            // The copy joins this consignee's Inspections list through FixupConsignee, so
            // afterwards the consignee lists both the source and the copy.
            retVal.Consignee = this.Consignee;
            retVal.ConsigneeResultSentLog = this.ConsigneeResultSentLog;
            retVal.ConsigneeResultSentLogId = this.ConsigneeResultSentLogId;
            retVal.ConsigneeId = this.ConsigneeId;
            retVal.CorrectionDueTo = this.CorrectionDueTo;
            retVal.CustomerConfig = this.CustomerConfig;
            retVal.CustomerConfigId = this.CustomerConfigId;
            retVal.CustomerConfigLocation = this.CustomerConfigLocation;
            retVal.CustomerConfigLocationId = this.CustomerConfigLocationId;
            retVal.DateOfCertificate = this.DateOfCertificate;
            retVal.DateOfEntry = this.DateOfEntry;
            retVal.DateIDWSubmitted = this.DateIDWSubmitted;
            retVal.DateOfObsolete = this.DateOfObsolete;
            retVal.DateOfSample = this.DateOfSample;
            retVal.DateOfService = this.DateOfService;
            retVal.DownloadKey = this.DownloadKey;
            retVal.DownloadDate = this.DownloadDate;
            retVal.EndDateTime = this.EndDateTime;
            retVal.EnteredBy = this.EnteredBy;
            retVal.ExportCountry = this.ExportCountry;
            retVal.ExportCountryId = this.ExportCountryId;
            retVal.IDWFilename = this.IDWFilename;
            retVal.IsImported = this.IsImported;
            retVal.IsReProcessed = this.IsReProcessed;
            retVal.ExportUnits = this.ExportUnits;
            retVal.FeeCB = this.FeeCB;
            retVal.DateOfOldCert = this.DateOfOldCert;
            retVal.GradeText = this.GradeText;
            retVal.GrainGrade = this.GrainGrade;
            retVal.Identification = this.Identification;
            // Reading the source collection creates an empty one if none existed. Each row is
            // cloned by its own Clone and pointed at the copy through its Inspection property,
            // while the source rows stay with the source.
            foreach (InspectionFactorData inspectionFactorData in this.InspectionFactorDatas)
            {
                var clone = inspectionFactorData.Clone();
                clone.Inspection = retVal;
            }
            foreach (InspectionRemarksSpecialGrades inspectionRemarksSpecialGrades in this.InspectionRemarksSpecialGrades)
            {
                var clone = inspectionRemarksSpecialGrades.Clone();
                clone.Inspection = retVal;
                // Adding through the copy's lazily created collection fires its handler, which
                // sets Inspection to the copy again, the same value assigned just before.
                retVal.InspectionRemarksSpecialGrades.Add(clone);
            }
            retVal.InspectionCompanyConfig = this.InspectionCompanyConfig;
            retVal.InspectionCompanyConfigId = this.InspectionCompanyConfigId;
            // The copy carries the source's InspectionId, so it has the same key.
            retVal.InspectionId = this.InspectionId;
            retVal.InspectionType = this.InspectionType;
            retVal.InspectionTypeId = this.InspectionTypeId;
            retVal.Inspector = this.Inspector;
            retVal.InspectorId = this.InspectorId;
            // A separate collection holding the same invoices is assigned. It is filled before the
            // copy's handler is attached, so the invoices keep their Inspection.
            var invoices = new FixupCollection<Invoice>();
            // The invoice objects themselves are shared, not cloned. After the copy is returned,
            // both inspections' collections hold the same invoices.
            foreach (Invoice invoice in this.Invoices)
            {
                invoices.Add(invoice);
            }
            // Handler attached here. Invoices added to the copy's collection later will be pointed
            // at the copy, and removed ones detached if they point at it.
            retVal.Invoices = invoices;
            retVal.LastModified = this.LastModified;
            retVal.Movement = this.Movement;
            retVal.NetWeight = this.NetWeight;
            retVal.OldCertificateNumber = this.OldCertificateNumber;
            retVal.PanTicketNumber = this.PanTicketNumber;
            retVal.PermitNumber = this.PermitNumber;
            retVal.PrintedAt = this.PrintedAt;
            retVal.PurposeCode = this.PurposeCode;
            retVal.Quantity = this.Quantity;
            retVal.Remarks = this.Remarks;
            retVal.ResultSentLog = this.ResultSentLog;
            retVal.ResultSentLogId = this.ResultSentLogId;
            retVal.SampleDepth = this.SampleDepth;
            // Reference assigned before ServicePointId, as with the other links, so the copy joins
            // this service point's Inspections list and takes its key.
            retVal.ServicePoint = this.ServicePoint;
            retVal.ServicePointId = this.ServicePointId;
            retVal.StartDateTime = this.StartDateTime;
            retVal.Units = this.Units;
            retVal.WeighMaster = this.WeighMaster;
            retVal.WeightClass = this.WeightClass;
            return retVal;
        }
        #endregion
    }
}
