/*
 * Records that one inspection company holds one rights definition, and keeps both links and their
 * id properties consistent in memory. Assigning a navigation property stores the new reference and
 * runs a fixup method. That method moves this object from the old parent's InspectionCompanyRights
 * collection to the new parent's and copies the parent's key into the matching id. Assigning an id
 * that differs from the attached parent's key drops that reference to null instead. Assigning null
 * to a reference leaves the id unchanged.
 */
namespace POCO_Entities
{
    public class InspectionCompanyRight
    {
        public InspectionCompanyRight()
        {
        }
        public virtual long InspectionCompanyRightId { get; set; }
        /// <summary>
        /// A new id that differs from the attached company's key detaches the company before the
        /// field is stored; if the keys match, only the field changes. Example: company 3 attached,
        /// set 5, InspectionCompany becomes null, then the field becomes 5.
        /// </summary>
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
        public virtual int RightsDefinitionId
        {
            get { return _rightsDefinitionId; }
            set
            {
                if (_rightsDefinitionId != value)
                {
                    if (RightsDefinition != null && RightsDefinition.RightsDefinitionId != value)
                    {
                        RightsDefinition = null;
                    }
                    _rightsDefinitionId = value;
                }
            }
        }
        private int _inspectionCompanyId;
        private int _rightsDefinitionId;
        private InspectionCompany _inspectionCompany;
    
        /// <summary>
        /// The ReferenceEquals guard makes assigning the same object again a no-op. If a parent
        /// collection sets this property back while the fixup runs, that call ends here.
        /// </summary>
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
        private RightsDefinition _rightsDefinition;
    
        public virtual RightsDefinition RightsDefinition
        {
            get { return _rightsDefinition; }
            set
            {
                if (!ReferenceEquals(_rightsDefinition, value))
                {
                    var previousValue = _rightsDefinition;
                    _rightsDefinition = value;
                    FixupRightsDefinition(previousValue);
                }
            }
        }
    
        /// <summary>
        /// Runs after the field already holds the new value. The Contains checks keep this object
        /// from being removed twice or listed twice. The id is written only when it differs, and
        /// because the keys then match, the id setter keeps the company reference.
        /// </summary>
        private void FixupInspectionCompany(InspectionCompany previousValue)
        {
            if (previousValue != null && previousValue.InspectionCompanyRights.Contains(this))
            {
                previousValue.InspectionCompanyRights.Remove(this);
            }
    
            if (InspectionCompany != null)
            {
                if (!InspectionCompany.InspectionCompanyRights.Contains(this))
                {
                    InspectionCompany.InspectionCompanyRights.Add(this);
                }
                if (InspectionCompanyId != InspectionCompany.InspectionCompanyId)
                {
                    InspectionCompanyId = InspectionCompany.InspectionCompanyId;
                }
            }
        }
    
        /// <summary>
        /// Same steps as FixupInspectionCompany, against RightsDefinition.InspectionCompanyRights
        /// and RightsDefinitionId.
        /// </summary>
        private void FixupRightsDefinition(RightsDefinition previousValue)
        {
            if (previousValue != null && previousValue.InspectionCompanyRights.Contains(this))
            {
                previousValue.InspectionCompanyRights.Remove(this);
            }
    
            if (RightsDefinition != null)
            {
                if (!RightsDefinition.InspectionCompanyRights.Contains(this))
                {
                    RightsDefinition.InspectionCompanyRights.Add(this);
                }
                if (RightsDefinitionId != RightsDefinition.RightsDefinitionId)
                {
                    RightsDefinitionId = RightsDefinition.RightsDefinitionId;
                }
            }
        }
    }
}
