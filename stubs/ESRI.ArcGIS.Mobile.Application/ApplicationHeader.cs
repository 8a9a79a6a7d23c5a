// Stand-in for the project-editor application's header control and settings (the window, 030,
// names them as its own; the repository holds neither). Nothing here runs (WPF).
using System.Configuration;
using System.Windows.Controls;

namespace ESRI.ArcGIS.Mobile.Application
{
    public class ApplicationHeader : UserControl
    {
        public bool IsProjectOpen { get; set; }
    }
}

namespace ESRI.ArcGIS.Mobile.Application.Properties
{
    public sealed class Settings : ApplicationSettingsBase
    {
        private static readonly Settings s_default = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return s_default; }
        }
    }
}
