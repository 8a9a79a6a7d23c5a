// Stand-in for Microsoft.WindowsCE.Forms.InputPanel, the handheld's soft input panel (on-screen
// keyboard). There is no such panel on the desktop: it keeps its Enabled state and reports the
// screen's working area less the panel's height as the visible desktop.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Microsoft.WindowsCE.Forms
{
    public class InputPanel : Component
    {
        private const int PanelHeight = 80;
        private bool _enabled;

        public InputPanel()
        {
        }

        public InputPanel(IContainer container)
        {
            if (container != null)
                container.Add(this);
        }

        public event EventHandler EnabledChanged;

        public bool Enabled
        {
            get { return _enabled; }
            set
            {
                if (_enabled == value)
                    return;
                _enabled = value;
                var handler = EnabledChanged;
                if (handler != null)
                    handler(this, EventArgs.Empty);
            }
        }

        public Rectangle VisibleDesktop
        {
            get
            {
                Rectangle area = Screen.PrimaryScreen.WorkingArea;
                if (_enabled)
                    area.Height = Math.Max(0, area.Height - PanelHeight);
                return area;
            }
        }
    }
}
