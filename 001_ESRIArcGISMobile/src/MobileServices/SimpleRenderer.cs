namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Defines a way to display a set of features that all have the same display characteristics, for both polygon and polyline layers. 
    /// Each unique set of characteristics is defined by a symbol.
    /// </summary>
    public class SimpleRenderer : FeatureRenderer
    {        
        /// <summary>
        /// Only code in this assembly can create one; the scale range goes straight to
        /// FeatureRenderer.
        /// </summary>
        internal SimpleRenderer(FeatureLayer layer, double minScale, double maxScale)
            : base(layer, minScale, maxScale)
        {
        }
    }
}
