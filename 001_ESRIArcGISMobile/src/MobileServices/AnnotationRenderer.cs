namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Specifies how an <see cref="AnnotationLayer"/> is render on <see cref="MobileMap"/>.
    /// </summary>
    public sealed class AnnotationRenderer : Renderer
    {
        /// <summary>
        /// Created only inside this assembly. Without an override, GetLegendSwatches returns null.
        /// </summary>
        internal AnnotationRenderer(MobileCacheLayer layer, double minScale, double maxScale) : base(layer, minScale, maxScale) { }
    }
}
