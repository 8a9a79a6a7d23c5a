// Stand-in for ArcGIS.Desktop.Framework.Controls: ProWindow, the host's themed WPF window.
using System.Windows;

namespace ArcGIS.Desktop.Framework.Controls
{
    public class ProWindow : Window
    {
        /// <summary>When set, the host would remember the window's position between sessions.</summary>
        public bool SaveWindowPosition { get; set; } = true;
        /// <summary>Buttons of the host's title bar (the stand-in draws none).</summary>
        public bool ShowMaxRestoreButton { get; set; } = true;
        public bool ShowMinButton { get; set; } = true;
        public bool ShowCloseButton { get; set; } = true;
    }
}
