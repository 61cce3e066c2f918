/*
 * Plain data holder for one row: an int key, two nullable long values named FRow and FCol,
 * nullable tonnage and grade, a container type string, a block of nullable bool flags and a form
 * position string. It has no navigation properties or fixup logic, so nothing here keeps it in
 * step with other entities, and every member is a virtual auto-property.
 */
namespace POCO_Entities
{
	public class CALLENIX922Data_notCurrentlyUsed
	{
		#region Primitive Properties
	
		/// <summary>
		/// Non-nullable int key; a new instance holds 0 until a value is assigned.
		/// </summary>
		public virtual int CALLENIX922DataId
		{
			get;
			set;
		}
		
		public virtual long? FRow
		{
			get;
			set;
		}
		
		public virtual long? FCol
		{
			get;
			set;
		}
		
		public virtual long? MetricTonnes
		{
			get;
			set;
		}
		
		public virtual long? Grade
		{
			get;
			set;
		}
		
		public virtual string ContainerType
		{
			get;
			set;
		}
		
		/// <summary>
		/// Each bool? flag here and below has three states, so code reading them must treat null
		/// apart from false, for example with GetValueOrDefault() or a == true test.
		/// </summary>
		public virtual bool? BoolReinspection
		{
			get;
			set;
		}
		
		public virtual bool? BoolSampleOnly
		{
			get;
			set;
		}
		
		public virtual bool? BoolAflatoxin
		{
			get;
			set;
		}
		
		public virtual bool? BoolBarleyProtein
		{
			get;
			set;
		}
		
		public virtual bool? BoolCornOil
		{
			get;
			set;
		}
		
		public virtual bool? BoolCornProtein
		{
			get;
			set;
		}
		
		public virtual bool? BoolCornStarch
		{
			get;
			set;
		}
		
		public virtual bool? BoolCornAll
		{
			get;
			set;
		}
		
		public virtual bool? BoolCornPresenseOfWaxy
		{
			get;
			set;
		}
		
		public virtual bool? BoolCornStressCracked
		{
			get;
			set;
		}
		
		public virtual bool? BoolDeoxynivalenol
		{
			get;
			set;
		}
		
		public virtual bool? BoolFumonison
		{
			get;
			set;
		}
		
		public virtual bool? BoolOatsSizing
		{
			get;
			set;
		}
		
		public virtual bool? BoolSoybeanOil
		{
			get;
			set;
		}
		
		public virtual bool? BoolSoybeanProtein
		{
			get;
			set;
		}
		
		public virtual bool? BoolSoybeanAll
		{
			get;
			set;
		}
		
		public virtual bool? BoolSoybeanCrackedSeedCoats
		{
			get;
			set;
		}
		
		public virtual bool? BoolSoybeanHilumPurity
		{
			get;
			set;
		}
		
		public virtual bool? BoolSoybeanSeedCount
		{
			get;
			set;
		}
		
		public virtual bool? BoolSoybeanSeedSizing
		{
			get;
			set;
		}
		
		public virtual bool? BoolSoybeanShriveledWrinkled
		{
			get;
			set;
		}
		
		public virtual bool? BoolStarlink
		{
			get;
			set;
		}
		
		public virtual bool? BoolSunflowerOil
		{
			get;
			set;
		}
		
		public virtual bool? BoolWheatHardness
		{
			get;
			set;
		}
		
		public virtual bool? BoolWheatProtein
		{
			get;
			set;
		}
		
		public virtual bool? BoolNonQualityFactorsPresent
		{
			get;
			set;
		}
		
		public virtual bool? BoolQualityFactorPresent
		{
			get;
			set;
		}
		
		public virtual string FormPosition
		{
			get;
			set;
		}

		#endregion
	}
}
