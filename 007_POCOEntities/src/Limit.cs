/*
 * Holds one grade limit: grade, limit value text, Min_Max text, unit, precision, remarks, special
 * grade, active and custom flags and active date. Each limit is attached to one Factor and one
 * ACCAbbreviation. Both links follow the same pattern: assigning a reference moves this limit
 * between the parents' Limits collections and copies the parent's key, while assigning a differing
 * id drops the reference. The limit value is kept as text and is not parsed here.
 */
using System;
using System.Data.Objects.DataClasses;
using System.Linq;

namespace POCO_Entities
{
    [Serializable()]
    public class Limit
    {

        #region Primitive Properties

        public virtual long LimitId { get; set; }
        public virtual string Grade { get; set; }
        public virtual bool IsActive { get; set; }
        public virtual System.DateTime ActiveDate { get; set; }
        public virtual string UnitOfMeasure { get; set; }
        public virtual string Precision { get; set; }
        public virtual string GradeLimitValue { get; set; }
        public virtual string Min_Max { get; set; }
        public virtual string Remarks { get; set; }
        public virtual string SpecialGrade { get; set; }

        /// <summary>
        /// Example: factor 2 attached, FactorId = 6: Factor becomes null and the limit leaves
        /// factor 2's Limits, then the field is 6. Setting 2 while factor 2 is attached changes
        /// nothing.
        /// </summary>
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

        public virtual long ACCAbbreviationId
        {
            get { return _aCCAbbreviationId; }
            set
            {
                if (_aCCAbbreviationId != value)
                {
                    if (ACCAbbreviation != null && ACCAbbreviation.ACCAbbreviationId != value)
                    {
                        ACCAbbreviation = null;
                    }
                    _aCCAbbreviationId = value;
                }
            }
        }
        public virtual bool IsCustom { get; set; }

        #endregion

        #region Navigation Properties

        private long _factorId;
        private long _aCCAbbreviationId;
        private Factor _factor;
        private ACCAbbreviation _aCCAbbreviation;

        /// <summary>
        /// Only a different object reference triggers FixupFactor. Assigning null removes the limit
        /// from the old factor's Limits but keeps FactorId.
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

        public virtual ACCAbbreviation ACCAbbreviation
        {
            get { return _aCCAbbreviation; }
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

        #endregion

        #region Association Fixup

        /// <summary>
        /// The limit is removed from the previous factor's Limits, then added to the new one's if
        /// absent, and FactorId is copied from it. Because the keys then match, the id setter keeps
        /// the factor just assigned.
        /// </summary>
        private void FixupFactor(Factor previousValue)
        {
            if (previousValue != null && previousValue.Limits.Contains(this))
            {
                previousValue.Limits.Remove(this);
            }
    
            if (Factor != null)
            {
                if (!Factor.Limits.Contains(this))
                {
                    Factor.Limits.Add(this);
                }
                if (FactorId != Factor.FactorId)
                {
                    FactorId = Factor.FactorId;
                }
            }
        }
    
        /// <summary>
        /// Same sequence for ACCAbbreviation.Limits and ACCAbbreviationId.
        /// </summary>
        private void FixupACCAbbreviation(ACCAbbreviation previousValue)
        {
            if (previousValue != null && previousValue.Limits.Contains(this))
            {
                previousValue.Limits.Remove(this);
            }
    
            if (ACCAbbreviation != null)
            {
                if (!ACCAbbreviation.Limits.Contains(this))
                {
                    ACCAbbreviation.Limits.Add(this);
                }
                if (ACCAbbreviationId != ACCAbbreviation.ACCAbbreviationId)
                {
                    ACCAbbreviationId = ACCAbbreviation.ACCAbbreviationId;
                }
            }
        }

        #endregion
    }


}
