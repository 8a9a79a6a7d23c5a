using ESRI.ArcGIS.Mobile.Geometries;
using System;
using System.Drawing.Drawing2D;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Represents a type of Renderer that renders Mobile Cache data. This class cannot be inherited.
    /// </summary>
    [Obsolete]
    public sealed class RasterRenderer : Renderer
    {
        /// <summary>
        /// Only code in this assembly can create one; the layer and scale range go straight to
        /// Renderer.
        /// </summary>
        internal RasterRenderer(MobileCacheLayer layer, double minScale, double maxScale)
            : base(layer, minScale, maxScale)
        {
        }
    }
}
