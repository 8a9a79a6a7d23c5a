// Stand-in for ArcGIS.Desktop.Framework.Controls: ProWindow, the host's themed WPF window.
using System.Windows;

namespace ArcGIS.Desktop.Framework.Controls
{
    public class ProWindow : Window
    {
        /// <summary>When set, the host would remember the window's position between sessions.</summary>
        public bool SaveWindowPosition { get; set; } = true;
    }
}
