/*
 * Holds one factor reading taken during an inspection: the numeric Value plus display text, order,
 * precision, units, certificate text, stage values and related fields, tied to one Inspection and
 * one Factor. Each link pairs an id with a reference. Assigning a reference runs a fixup that
 * moves this object between the parents' InspectionFactorDatas collections and copies the parent's
 * key, and assigning a mismatched id drops the reference. Clone copies the scalar values and the
 * Factor link into a new object but copies neither InspectionId nor Inspection, so the copy starts
 * with no inspection attached.
 */
using System;
using System.Data.Objects.DataClasses;
using System.Linq;
using System.Xml.Serialization;

namespace POCO_Entities
{
    public class InspectionFactorData : ICloneable
    {
        public InspectionFactorData()
        {
        }
        #region Primitive Properties
    
        public virtual long InsepectionFactorDataId { get; set; }
        /// <summary>
        /// A change to a key different from the attached Inspection's detaches that inspection,
        /// which removes this object from its InspectionFactorDatas; assigning the current value
        /// does nothing.
        /// </summary>
        public virtual int InspectionId
        {
            get { return _inspectionId; }
            set
            {
                if (_inspectionId != value)
                {
                    if (Inspection != null && Inspection.InspectionId != value)
                    {
                        Inspection = null;
                    }
                    _inspectionId = value;
                }
            }
        }
        public virtual double Value { get; set; }
        public virtual long DisplayOrder { get; set; }
        public virtual long FactorId
        {
            get { return _factorId; }
            set
            {
                if (_factorId != value)
                {
                    if (Factor != null && Factor.FactorId != value)
                    {
                        Factor = null;
                    }
                    _factorId = value;
                }
            }
        }
        public virtual string DisplayType { get; set; }
        public virtual string Precision { get; set; }
        public virtual string Units { get; set; }
        public virtual string CertificateText { get; set; }
        public virtual bool IsReinspected { get; set; }
        public virtual string DisplayValue { get; set; }
        public virtual Nullable<decimal> Stage1Value { get; set; }
        public virtual Nullable<decimal> Stage2Value { get; set; }
        public virtual Nullable<decimal> Grams { get; set; }
        public virtual string IDWValue { get; set; }
        public virtual Nullable<decimal> MoistureSpecified { get; set; }
        public virtual string AflaFormatText { get; set; }

        #endregion
        #region Navigation Properties
    
        private int _inspectionId;
        private long _factorId;
        private Inspection _inspection;
    
        /// <summary>
        /// Gets or sets the Inspection related object by a foreign key.
        /// </summary>
        public virtual Inspection Inspection
        {
            get { return _inspection; }
            set
            {
                // Comparing by reference, not by key, means two distinct Inspection objects with
                // the same InspectionId still count as a change and trigger the fixup.
                if (!ReferenceEquals(_inspection, value))
                {
                    var previousValue = _inspection;
                    _inspection = value;
                    FixupInspection(previousValue);
                }
            }
        }
        private Factor _factor;
    
        /// <summary>
        /// Gets or sets the Factor related object by a foreign key.
        /// </summary>
        public virtual Factor Factor
        {
            get { return _factor; }
            set 
            {
                if (!ReferenceEquals(_factor, value))
                {
                    var previousValue = _factor;
                    _factor = value;
                    FixupFactor(previousValue);
                }
            }
        }

        #endregion
        #region Association Fixup
    
        /// <summary>
        /// Called with the value the field held before the assignment. Removing from the old
        /// collection before adding to the new one keeps the object listed only under the newly
        /// assigned inspection. A null new value only removes it and leaves InspectionId as it was.
        /// </summary>
        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && previousValue.InspectionFactorDatas.Contains(this))
            {
                previousValue.InspectionFactorDatas.Remove(this);
            }
    
            if (Inspection != null)
            {
                if (!Inspection.InspectionFactorDatas.Contains(this))
                {
                    Inspection.InspectionFactorDatas.Add(this);
                }
                if (InspectionId != Inspection.InspectionId)
                {
                    InspectionId = Inspection.InspectionId;
                }
            }
        }
    
        private void FixupFactor(Factor previousValue)
        {
            if (previousValue != null && previousValue.InspectionFactorDatas.Contains(this))
            {
                previousValue.InspectionFactorDatas.Remove(this);
            }
    
            if (Factor != null)
            {
                if (!Factor.InspectionFactorDatas.Contains(this))
                {
                    Factor.InspectionFactorDatas.Add(this);
                }
                if (FactorId != Factor.FactorId)
                {
                    FactorId = Factor.FactorId;
                }
            }
        }

        #endregion
        #region ICloneable methods
        object ICloneable.Clone()
        {
            return Clone();

        }

        /// <summary>
        /// Copies member by member through the property setters, so links go through their fixup
        /// logic. The copy keeps InsepectionFactorDataId, so it carries the same key as the source.
        /// </summary>
        public InspectionFactorData Clone()
        {
            InspectionFactorData newEntity = new InspectionFactorData();

            newEntity.CertificateText = this.CertificateText;
            newEntity.DisplayOrder = this.DisplayOrder;
            newEntity.DisplayType = this.DisplayType;
            newEntity.DisplayValue = this.DisplayValue;
            // Setting Factor first runs FixupFactor, which adds the copy to the same Factor's
            // InspectionFactorDatas and sets FactorId; the next line then finds FactorId already
            // equal and changes nothing. Example: a source with FactorId 12 and factor 12 attached
            // gives a copy with factor 12 and FactorId 12.
            newEntity.Factor = this.Factor;
            newEntity.FactorId = this.FactorId;
            newEntity.InsepectionFactorDataId = this.InsepectionFactorDataId;
            newEntity.IsReinspected = this.IsReinspected;
            newEntity.Precision = this.Precision;
            newEntity.Units = this.Units;
            newEntity.Value = this.Value;
            newEntity.Stage1Value = this.Stage1Value;
            newEntity.Stage2Value = this.Stage2Value;
            newEntity.Grams = this.Grams;
            newEntity.IDWValue = this.IDWValue;
            newEntity.MoistureSpecified = this.MoistureSpecified;
            newEntity.AflaFormatText = this.AflaFormatText;

            return newEntity;
        }

        #endregion
    }
}
