// The project-editor application's header control and settings, which the window names as its
// own and the repository lacks.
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
