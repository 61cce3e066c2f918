using BRIROTOR;
using System.CodeDom.Compiler;
using System.Configuration;
using System.Diagnostics;

namespace BRIROTOR.Properties
{
	[GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
	internal sealed class Settings : ApplicationSettingsBase
	{
		private static Settings defaultInstance = (Settings)SettingsBase.Synchronized(new Settings());

		public static Settings Default
		{
			get
			{
				return Settings.defaultInstance;
			}
		}

		[DefaultSettingValue("Data Source=db.example;Persist Security Info=True;User ID=appUser;Password=YOUR_PASSWORD")]
		[SpecialSetting(SpecialSetting.ConnectionString)]
		[ApplicationScopedSetting]
		[DebuggerNonUserCode]
		public string ConnectionString
		{
			get
			{
				return (string)this["ConnectionString"];
			}
		}

		[ApplicationScopedSetting]
		[SpecialSetting(SpecialSetting.ConnectionString)]
		[DefaultSettingValue("Data Source=db.example;Initial Catalog=BRIROTOR_Test;Persist Security Info=True;User ID=appUser;Password=YOUR_PASSWORD")]
		[DebuggerNonUserCode]
		public string BRIROTOR_TestConnectionString
		{
			get
			{
				return (string)this["BRIROTOR_TestConnectionString"];
			}
		}

		public Settings()
		{
		}
	}
}
