/*
 * Holds the remarks, special grades, result, optional value and odor answer for an inspection,
 * linked to one Inspection and optionally to one Factor. Reference and id pairs are kept in step
 * as in the other entities, but FactorId is nullable. The _settingFK flag lets FixupFactor tell a
 * reference cleared by a FactorId assignment from one cleared directly; only the direct case also
 * sets FactorId to null. Clone copies the values and the Factor link but not the inspection link.
 */
using System;
using System.Data.Objects.DataClasses;
using System.Linq;
using System.Xml.Serialization;

namespace POCO_Entities
{
    public class InspectionRemarksSpecialGrades : ICloneable
    {
        public InspectionRemarksSpecialGrades()
        {
        }
        #region Primitive Properties
    
        public virtual long InspectionRemarksSpecialGradesId { get; set; }
        public virtual string SpecialGrades { get; set; }
        public virtual string Remarks { get; set; }
        public virtual string Result { get; set; }
        public virtual int InspectionId
        {
            get { return _inspectionId; }
            set
            {
                // The flag is raised for the whole assignment and lowered in finally, so it does
                // not stay set if detaching throws.
                try
                {
                    _settingFK = true;
                    if (_inspectionId != value)
                    {
                        if (Inspection != null && Inspection.InspectionId != value)
                        {
                            Inspection = null;
                        }
                        _inspectionId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        public virtual Nullable<decimal> Value { get; set; }
        public virtual Nullable<long> FactorId
        {
            get { return _factorId; }
            set
            {
                // While _settingFK is set, the Factor = null below reaches FixupFactor's else
                // branch without clearing FactorId, so the new value is stored normally. Example:
                // FactorId 5 with factor 5 attached, set 7: Factor becomes null and the object
                // leaves factor 5's collection, then the field becomes 7.
                try
                {
                    _settingFK = true;
                    if (_factorId != value)
                    {
                        // Factor.FactorId is a long and value a long?, so a null value compares as
                        // different and detaches any attached factor.
                        if (Factor != null && Factor.FactorId != value)
                        {
                            Factor = null;
                        }
                        _factorId = value;
                    }
                }
                finally
                {
                    _settingFK = false;
                }
            }
        }
        public virtual string OdorYesNo { get; set; }

        #endregion
        #region Navigation Properties
    
        private int _inspectionId;
        private Nullable<long> _factorId;
        private Inspection _inspection;
        /// <summary>
        /// True only while one of the two id setters is running.
        /// </summary>
        private bool _settingFK;
    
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
        private Factor _factor;
    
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
    
        private void FixupInspection(Inspection previousValue)
        {
            if (previousValue != null && previousValue.InspectionRemarksSpecialGrades.Contains(this))
            {
                previousValue.InspectionRemarksSpecialGrades.Remove(this);
            }
    
            if (Inspection != null)
            {
                if (!Inspection.InspectionRemarksSpecialGrades.Contains(this))
                {
                    Inspection.InspectionRemarksSpecialGrades.Add(this);
                }
                if (InspectionId != Inspection.InspectionId)
                {
                    InspectionId = Inspection.InspectionId;
                }
            }
        }
    
        /// <summary>
        /// With a factor attached, this lists the object in that factor's collection and copies the
        /// key. With none, FactorId becomes null unless the clearing came from the FactorId setter.
        /// Example: setting Factor to null directly removes the object from the old factor's
        /// collection and sets FactorId to null; the nested FactorId call then finds Factor null
        /// and just stores null.
        /// </summary>
        private void FixupFactor(Factor previousValue)
        {
            if (previousValue != null && previousValue.InspectionRemarksSpecialGrades.Contains(this))
            {
                previousValue.InspectionRemarksSpecialGrades.Remove(this);
            }
    
            if (Factor != null)
            {
                if (!Factor.InspectionRemarksSpecialGrades.Contains(this))
                {
                    Factor.InspectionRemarksSpecialGrades.Add(this);
                }
                if (FactorId != Factor.FactorId)
                {
                    FactorId = Factor.FactorId;
                }
            }
            else if (!_settingFK)
            {
                FactorId = null;
            }
        }

        #endregion
        #region ICloneable methods
        object ICloneable.Clone()
        {
            return Clone();
        }

        //We are going to create a new one, copy all propertys then return it
        public InspectionRemarksSpecialGrades Clone()
        {
            InspectionRemarksSpecialGrades newEntity = new InspectionRemarksSpecialGrades();

            // copy each property using property name and setter
            newEntity.Factor = this.Factor;
            // Assigned after Factor, so when the source's pair agrees it equals the key
            // FixupFactor already copied and changes nothing. When the source has only an id and
            // no factor, the Factor line does nothing and the copy gets just that id.
            newEntity.FactorId = this.FactorId;
            newEntity.InspectionRemarksSpecialGradesId = this.InspectionRemarksSpecialGradesId;
            newEntity.Remarks = this.Remarks;
            newEntity.Result = this.Result;
            newEntity.SpecialGrades = this.SpecialGrades;
            newEntity.Value = this.Value;
            newEntity.OdorYesNo = this.OdorYesNo;

            return newEntity;
        }

        #endregion
    }
}
