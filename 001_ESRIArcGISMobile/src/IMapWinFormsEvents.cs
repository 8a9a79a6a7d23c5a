using System;
using System.Windows.Forms;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Provides an interface for receiving Windows forms events for the Map object.
    /// </summary>
    public interface IMapWinFormsEvents
    {
        /// <summary>
        /// Occurs when the Map is repainted.
        /// </summary>
        event EventHandler<MapPaintEventArgs> Paint;

        /// <summary>
        /// Occurs before the CurrentMapAction property changes.
        /// </summary>
        event EventHandler CurrentMapActionChanging;

        /// <summary>
        /// Occurs after the CurrentMapAction property changes.
        /// </summary>
        event EventHandler CurrentMapActionChanged;

        /// <summary>
        /// Occurs when a mouse button is pressed while the mouse pointer is over the Map object.
        /// </summary>
        event EventHandler<MapMouseEventArgs> MouseDown;

        /// <summary>
        /// Occurs when a mouse button is released while the mouse pointer is over the Map object.
        /// </summary>
        event EventHandler<MapMouseEventArgs> MouseUp;

        /// <summary>
        /// Occurs when the mouse pointer is moved while over the Map object.
        /// </summary>
        event EventHandler<MapMouseEventArgs> MouseMove;

    }
}
