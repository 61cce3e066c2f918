/*
 * Mostly plain data carriers, plus three entity classes that keep both ends of a relationship
 * consistent. ConsigneeResultSentLog and ExportCountry subscribe to CollectionChanged on their
 * Inspection collection. The handler sets each added Inspection's back-reference to the owner and
 * clears it on removal. EmailStatement keeps its CustomerConfigId key, its CustomerConfig
 * reference and CustomerConfig.EmailStatements membership in agreement. A flag stops the key
 * setter and the reference fixup from undoing each other while one calls the other.
 */
#region

using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

#endregion

namespace POCO_Entities
{
    /// <summary>
    /// Entity owning a set of Inspections. Adding an Inspection to its collection points that
    /// Inspection back at this log through the handler below.
    /// </summary>
    public class ConsigneeResultSentLog
    {
        /// <summary>
        /// Backing field, created on first read of Inspections, so the property never returns null
        /// unless a caller has assigned null and not read it since.
        /// </summary>
        private FixupCollection<Inspection> _inspections;

        public virtual long ConsigneeResultSentLogId { get; set; }
        public virtual DateTime? DateSent { get; set; }
        public virtual string Email { get; set; }
        public virtual string Text { get; set; }
        public virtual string Fax { get; set; }
        public virtual bool IsSent { get; set; }
        public virtual bool IsMarkedAsDeleted { get; set; }
        public virtual string ConsigneeName { get; set; }
        public virtual string ConsigneeCode { get; set; }
        public virtual int? InspectionCompanyId { get; set; }
        public virtual bool? FailedToSend { get; set; }

        public virtual FixupCollection<Inspection> Inspections
        {
            get
            {
                // Lazy creation wires the handler before any item can be added, so no add escapes
                // the back-reference fixup.
                if (_inspections == null)
                {
                    var newCollection = new FixupCollection<Inspection>();
                    newCollection.CollectionChanged += FixupInspections;
                    _inspections = newCollection;
                }
                return _inspections;
            }
            set
            {
                // Reassigning the same collection is a no-op, which avoids subscribing the handler
                // twice. A double subscription would run the fixup twice per change.
                if (!ReferenceEquals(_inspections, value))
                {
                    var previousValue = _inspections;
                    if (previousValue != null)
                    {
                        // Unsubscribing the old collection means later edits to it no longer touch
                        // Inspection back-references for this log. Items already in the newly
                        // assigned collection are not visited here; only later adds and removes go
                        // through the handler.
                        previousValue.CollectionChanged -= FixupInspections;
                    }
                    _inspections = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInspections;
                    }
                }
            }
        }

        /// <summary>
        /// Runs on every collection change. It sets ConsigneeResultSentLog on added items and
        /// clears it on removed ones, so both directions stay aligned when callers edit only the
        /// collection.
        /// </summary>
        private void FixupInspections(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.ConsigneeResultSentLog = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    // Clears the back-reference only if it still points here. An Inspection
                    // already reassigned to a different log keeps that link after being removed
                    // from this one.
                    if (ReferenceEquals(item.ConsigneeResultSentLog, this))
                    {
                        item.ConsigneeResultSentLog = null;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Plain carrier with no behaviour; all members are auto-properties that default to zero or
    /// null.
    /// </summary>
    public class EmailData
    {
        public long CustConfigId { get; set; }
        public string CustomerName { get; set; }
        public long CustomerId { get; set; }
        public string PreferredResults { get; set; }
        public long NumberOfTickets { get; set; }
        public int InspectionCompanyId { get; set; }
    }

    /// <summary>
    /// Entity whose key CustomerConfigId and reference CustomerConfig are fixed up together.
    /// Setting CustomerConfig to a config with id 5 removes this statement from the old config's
    /// list, adds it to the new one's list if absent, and sets CustomerConfigId to 5. Setting
    /// CustomerConfigId to 7 while CustomerConfig has id 5 drops the reference and leaves the key
    /// at 7.
    /// </summary>
    public class EmailStatement
    {
        private int? _customerConfigId;
        private CustomerConfig _customerConfig;
        /// <summary>
        /// True only while the CustomerConfigId setter runs. It tells FixupCustomerConfig not to
        /// write null into the key that the setter is about to assign.
        /// </summary>
        private bool _settingFK;

        public virtual int EmailStatementId { get; set; }
        public virtual DateTime? DateSent { get; set; }
        public virtual string Email { get; set; }
        public virtual bool? BoolSent { get; set; }
        public virtual DateTime StartDate { get; set; }
        public virtual DateTime EndDate { get; set; }
        public virtual DateTime StatementDate { get; set; }

        public virtual int? CustomerConfigId
        {
            get { return _customerConfigId; }
            set
            {
                try
                {
                    // Raising the flag before touching CustomerConfig matters because clearing the
                    // reference triggers FixupCustomerConfig, which would otherwise reset the key
                    // to null.
                    _settingFK = true;
                    if (_customerConfigId != value)
                    {
                        // A reference to a config with a different id no longer matches the new
                        // key, so it is dropped. A reference whose id already equals the new value
                        // is kept.
                        if (CustomerConfig != null && CustomerConfig.CustomerConfigId != value)
                        {
                            CustomerConfig = null;
                        }
                        _customerConfigId = value;
                    }
                }
                finally
                {
                    // Resetting in finally ensures the flag never stays true after an exception; a
                    // stuck flag would stop later reference clears from nulling the key.
                    _settingFK = false;
                }
            }
        }

        public virtual bool? FailedToSend { get; set; }

        /// <summary>
        /// Assigning a different instance runs the fixup; assigning the current instance again does
        /// nothing.
        /// </summary>
        public virtual CustomerConfig CustomerConfig
        {
            get { return _customerConfig; }
            set
            {
                if (!ReferenceEquals(_customerConfig, value))
                {
                    var previousValue = _customerConfig;
                    _customerConfig = value;
                    // The field is updated before the fixup runs, so the fixup reads the new
                    // reference through the property and gets the old one only as an argument.
                    FixupCustomerConfig(previousValue);
                }
            }
        }

        /// <summary>
        /// Moves this statement from the previous config's EmailStatements to the current one's and
        /// copies the current config's id into the key. With no current config it nulls the key,
        /// unless the key setter is the caller.
        /// </summary>
        private void FixupCustomerConfig(CustomerConfig previousValue)
        {
            // The Contains checks here and below keep the statement from being removed twice or
            // listed twice in a config's collection.
            if (previousValue != null && previousValue.EmailStatements.Contains(this))
            {
                previousValue.EmailStatements.Remove(this);
            }

            if (CustomerConfig != null)
            {
                if (!CustomerConfig.EmailStatements.Contains(this))
                {
                    CustomerConfig.EmailStatements.Add(this);
                }
                // Writing the key only when it differs skips a redundant pass through the key
                // setter.
                if (CustomerConfigId != CustomerConfig.CustomerConfigId)
                {
                    CustomerConfigId = CustomerConfig.CustomerConfigId;
                }
            }
            else if (!_settingFK)
            {
                // Reached when the reference was cleared directly rather than by the key setter,
                // so the key is emptied to match the missing reference.
                CustomerConfigId = null;
            }
        }
    }

    /// <summary>
    /// Per-tax-code row; Tax, TaxSales and NonTaxSales are nullable, so null means no value rather
    /// than zero.
    /// </summary>
    public class EMTaxData
    {
        public string City { get; set; }
        public string TaxCode { get; set; }
        public decimal TaxRate { get; set; }
        public decimal? Tax { get; set; }
        public decimal? TaxSales { get; set; }
        public decimal? NonTaxSales { get; set; }
    }

    /// <summary>
    /// Summary row. emTaxTable is null until assigned, so readers must check it before iterating.
    /// </summary>
    public class endMonthReport
    {
        public int Number { get; set; }
        public string Name { get; set; }
        public int CustId { get; set; }
        public decimal StartBalance { get; set; }
        public decimal Payments { get; set; }
        public decimal Charges { get; set; }
        public decimal FinalBalance { get; set; }
        public decimal? SalesTaxTotal { get; set; }
        public List<EMTaxData> emTaxTable { get; set; }
    }

    /// <summary>
    /// The attribute opts every instance field, including _inspections, into runtime serialization.
    /// </summary>
    [Serializable]
    public class ExportCountry
    {
        private FixupCollection<Inspection> _inspections;

        public virtual int ExportCountryId { get; set; }
        public virtual string Country { get; set; }
        public virtual string Code { get; set; }

        public virtual FixupCollection<Inspection> Inspections
        {
            get
            {
                if (_inspections == null)
                {
                    var newCollection = new FixupCollection<Inspection>();
                    newCollection.CollectionChanged += FixupInspections;
                    _inspections = newCollection;
                }
                return _inspections;
            }
            set
            {
                if (!ReferenceEquals(_inspections, value))
                {
                    var previousValue = _inspections;
                    if (previousValue != null)
                    {
                        previousValue.CollectionChanged -= FixupInspections;
                    }
                    _inspections = value;
                    var newValue = value;
                    if (newValue != null)
                    {
                        newValue.CollectionChanged += FixupInspections;
                    }
                }
            }
        }

        /// <summary>
        /// Keeps Inspection.ExportCountry aligned with membership, the same way
        /// ConsigneeResultSentLog handles its own link. Removal clears the link only when it still
        /// points at this country.
        /// </summary>
        private void FixupInspections(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (Inspection item in e.NewItems)
                {
                    item.ExportCountry = this;
                }
            }

            if (e.OldItems != null)
            {
                foreach (Inspection item in e.OldItems)
                {
                    if (ReferenceEquals(item.ExportCountry, this))
                    {
                        item.ExportCountry = null;
                    }
                }
            }
        }
    }

    /// <summary>
    /// Flat row of long counts per conveyance with a Type label and InspectionCompanyId; it has no
    /// relationship fixup.
    /// </summary>
    public class CALLENIX922AdditionalItem
    {
        public virtual long CALLENIX922AdditionalItemId { get; set; }
        public virtual string Type { get; set; }
        public virtual long Truck { get; set; }
        public virtual long Railcar { get; set; }
        public virtual long Barge { get; set; }
        public virtual long Container { get; set; }
        public virtual long Local { get; set; }
        public virtual long Sacked { get; set; }
        public virtual long Submitted { get; set; }
        public virtual int InspectionCompanyId { get; set; }
    }
}
