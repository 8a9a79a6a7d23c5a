using ESRI.ArcGIS.Mobile.CoreApi;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// A class to containing the Cache's spatial properties, such as its precision and precision settings.
    /// </summary>
    public sealed class PrecisionSystem
    {
        internal PrecisionSystem(MobileCacheSchema mobileCacheSchema)
        {
            // The origin is the lower-left corner of the schema's full extent.
            XOrigin = mobileCacheSchema.FullExtent.XMin;
            YOrigin = mobileCacheSchema.FullExtent.YMin;
            // Read once here. The private setters keep all three values fixed after construction.
            XYScale = NativeMethods.MobileCacheSchema_GetScaleFactor(mobileCacheSchema.NativeHandle);
        }

        public double XOrigin { get; private set; }
        public double YOrigin { get; private set; }
        public double XYScale { get; private set; }
    }
}
