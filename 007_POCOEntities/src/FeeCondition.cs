/*
 * Mirrors FeeAction for the FeeConditions side of FeeDefinition. A nullable FeeDefinitionId and a
 * FeeDefinition reference are kept in step, and this object is added to or removed from the
 * definition's FeeConditions collection when the reference changes. IsConverted is a plain flag
 * with no linked logic.
 */
namespace POCO_Entities
{
	public class FeeCondition
	{
		#region Primitive Properties
	
		public virtual long FeeConditionId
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
		
		public virtual bool IsConverted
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
					_feeDefinition = value;
					FixupFeeDefinition(previousValue);
				}
			}
		}

		#endregion

		#region Association Fixup
	
		private int? _feeDefinitionId;
	
		/// <summary>
		/// True only while the FeeDefinitionId setter runs, so a fixup triggered from there leaves
		/// the incoming id alone instead of setting it to null.
		/// </summary>
		private bool _settingFK = false;
	
		private void FixupFeeDefinition(FeeDefinition previousValue)
		{
			if (previousValue != null && previousValue.FeeConditions.Contains(this))
			{
				previousValue.FeeConditions.Remove(this);
			}
	
			if (FeeDefinition != null)
			{
				if (!FeeDefinition.FeeConditions.Contains(this))
				{
					FeeDefinition.FeeConditions.Add(this);
				}
				if (FeeDefinitionId != FeeDefinition.FeeDefinitionId)
				{
					FeeDefinitionId = FeeDefinition.FeeDefinitionId;
				}
			}
			else if (!_settingFK)
			{
				// Reached when the reference is cleared directly, so the id is set to null and no
				// stale key remains.
				FeeDefinitionId = null;
			}
		}

		#endregion
	}
}
