using System.Drawing;
using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Provides data for the <see cref="MapControl.MapPaint"/> event
    /// </summary>
    public class MapPaintEventArgs : PaintEventArgs
    {
        private Display m_display;
        private bool m_rendering;
        /// <summary>
        /// Initializes a new instance with the specified a <see cref="Display"/>, a <see cref="Rectangle"/>, 
        /// and a rendering flag.
        /// </summary>
        /// <param name="mapDisplay">An <see cref="Display"/> owned by the <see cref="MapControl"/>.</param>
        /// <param name="clipRect">The <see cref="Rectangle"/> that bounds the area that needs to be redrawn.</param>
        /// <param name="rendering">True if the redraw was caused by a call to <see cref="MapControl.Refresh"/>.</param>
        public MapPaintEventArgs(Display mapDisplay, Rectangle clipRect, bool rendering)
            : base(mapDisplay.Graphics, clipRect)
        {
            // Display is null when the internal constructor is used, which takes only a Graphics.
            m_display = mapDisplay;
            m_rendering = rendering;
        }

        /// <summary>
        /// No Display is available here, so the Display property returns null for events built this
        /// way.
        /// </summary>
        internal MapPaintEventArgs(Graphics graphics, Rectangle clipRect, bool rendering)
            : base(graphics, clipRect)
        {
            m_rendering = rendering;
        }

        /// <summary>
        /// Gets the <see cref="Display"/> to use for creating new <see cref="Drawing"/> objects.
        /// </summary>
        public Display Display
        {
            get { return m_display; }
        }
        /// <summary>
        /// Gets a value indicating whether or not the redraw was caused by a call to <see cref="MapControl.Refresh"/>.
        /// </summary>
        public bool Rendering
        {
            get { return m_rendering; }
        }
    }
}
