using System.Windows.Forms;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Represents the event handler that increase the default MouseEventArgs.
    /// </summary>
    public class MapMouseEventArgs : MouseEventArgs
    {
        /// <summary>
        /// Creates a new instance of the MapMouseEventArgs class.
        /// </summary>
        /// <param name="button">One of the <see cref="MouseButtons"/> values indicating which mouse button was pressed</param>
        /// <param name="clicks">The number of times a mouse button was pressed</param>
        /// <param name="x">The x-coordinate of a mouse click, in pixels</param>
        /// <param name="y">The y-coordinate of a mouse click, in pixels</param>
        /// <param name="delta">A signed count of the number of detents the mouse wheel has rotated</param>
        /// <param name="mapCoordinate">The map coordinate of a mouse click.</param>
        public MapMouseEventArgs(MouseButtons button, int clicks, int x, int y, int delta, Geometries.Coordinate mapCoordinate)
            : base(button, clicks, x, y, delta) 
        {
            // x and y are mouse pixels, while MapCoordinate holds the same point in map space.
            // Handled starts false and is a flag for handlers to set, since MouseEventArgs has
            // none.
            MapCoordinate = mapCoordinate;
        }

        /// <summary>
        /// Gets the map coordinate of a mouse click.
        /// </summary>
        public Geometries.Coordinate MapCoordinate { get; set; }
         
        /// <summary>
        /// Gets or sets the property indicating whether the event was already handled.
        /// </summary>
        public bool Handled { get; set; }
    }
}
