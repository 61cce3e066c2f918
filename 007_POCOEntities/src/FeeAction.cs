/*
 * Keeps a nullable FeeDefinitionId and a FeeDefinition reference in step, and keeps this object in
 * that definition's FeeActions collection. Setting the reference calls FixupFeeDefinition, which
 * moves this object between collections and copies the id across. Setting the id drops any
 * attached definition whose id differs.
 */
namespace POCO_Entities
{
	public class FeeAction
	{
		#region Primitive Properties
	
		public virtual long FeeActionId
		{
			get;
			set;
		}
		
		public virtual string Name
		{
			get;
			set;
		}
		
		public virtual string Value
		{
			get;
			set;
		}
		
		public virtual bool BoolActive
		{
			get;
			set;
		}
		
		public virtual int? FeeDefinitionId
		{
			get
			{
				return _feeDefinitionId;
			}
			set
			{
				try
				{
					// The flag tells FixupFeeDefinition, reached through FeeDefinition = null
					// below, not to write null back to the id. Changing 3 to 5 therefore detaches
					// the old definition and then stores 5.
					_settingFK = true;
					if (_feeDefinitionId != value)
					{
						if (FeeDefinition != null && FeeDefinition.FeeDefinitionId != value)
						{
							FeeDefinition = null;
						}
						_feeDefinitionId = value;
					}
				}
				finally
				{
					_settingFK = false;
				}
			}
		}

		#endregion

		#region Navigation Properties
	
		private FeeDefinition _feeDefinition;
		public virtual FeeDefinition FeeDefinition
		{
			get
			{
				return _feeDefinition;
			}
			set
			{
				if (!ReferenceEquals(_feeDefinition, value))
				{
					var previousValue = _feeDefinition;
					// Assigned before the fixup, so when removal from the old FeeActions fires
					// FeeDefinition's handler, its ReferenceEquals check sees a different
					// definition and does not reset this one.
					_feeDefinition = value;
					FixupFeeDefinition(previousValue);
				}
			}
		}

		#endregion

		#region Association Fixup
	
		private int? _feeDefinitionId;
	
		private bool _settingFK = false;
	
		private void FixupFeeDefinition(FeeDefinition previousValue)
		{
			if (previousValue != null && previousValue.FeeActions.Contains(this))
			{
				previousValue.FeeActions.Remove(this);
			}
	
			if (FeeDefinition != null)
			{
				if (!FeeDefinition.FeeActions.Contains(this))
				{
					FeeDefinition.FeeActions.Add(this);
				}
				if (FeeDefinitionId != FeeDefinition.FeeDefinitionId)
				{
					FeeDefinitionId = FeeDefinition.FeeDefinitionId;
				}
			}
			else if (!_settingFK)
			{
				FeeDefinitionId = null;
			}
		}

		#endregion
	}
}
