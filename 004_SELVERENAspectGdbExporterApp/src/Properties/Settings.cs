using System.Configuration;

namespace SELVEREN.Aspect.GdbExporterApp.Properties
{
    /// <summary>
    /// The exporter's user settings: the folder of the last export, offered again the next time.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static readonly Settings DefaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return DefaultInstance; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string LastExportDirectory
        {
            get { return (string)this["LastExportDirectory"]; }
            set { this["LastExportDirectory"] = value; }
        }
    }
}
