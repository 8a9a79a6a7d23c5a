using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.FeatureCaching;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;
    /// <summary>
    /// Represents a graphic drawn on map surface.
    /// </summary>
    public class MapGraphic
    {
        /// <summary>
        /// Gets or sets the spatial geometry.
        /// </summary>
        public Geometry Geometry { get; set; }

        /// <summary>
        /// Gets or sets the symbol for drawing this graphic.
        /// </summary>
        public Symbol Symbol { get; set; }

        /// <summary>
        /// Gets or sets any user-defined object that is attached to this graphic.
        /// </summary>
        /// <remarks>
        /// This object is not used by ArcGIS Mobile. You can put useful object, for example, string, to
        /// this property to retrieve/display additional information associated with the graphic.
        /// </remarks>
        public object UserObject { get; set; }

        /// <summary>
        /// Draws the graphics to the given mapsurface.
        /// </summary>
        /// <remarks>
        /// This method is automatically called by the MapSurface control and you do not typically manually call it.
        /// </remarks>
        public virtual void Draw(MapSurface mapSurface)
        {
            // A graphic missing either its geometry or its symbol draws nothing and does not
            // throw. Subclasses that override Draw take over this check.
            if (this.Geometry == null || this.Symbol == null) return;

            this.Symbol.Draw(mapSurface, Geometry);
        }
    }

}
