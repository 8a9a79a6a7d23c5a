using System;
using System.Drawing;
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    /// <summary>
    /// Specifies how to render a layer's features.
    /// </summary>
    public abstract class FeatureRenderer : Renderer
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="FeatureRenderer"/> class.
        /// </summary>
        /// <param name="layer">The <see cref="FeatureLayer"/> to which the new <b>Renderer</b> will be assigned.</param>
        /// <param name="minScale">Scale at which this layer will start drawing.</param>
        /// <param name="maxScale">Scale at which this layer will stop drawing.</param>
        protected FeatureRenderer(FeatureLayer layer, double minScale, double maxScale) : base(layer, minScale, maxScale) { }

        /// <summary>
        /// Gets the layer to which this renderer is applied.
        /// </summary>
        /// <value>The layer to which this renderer is applied.</value>
        public new FeatureLayer Layer
        {
            // Always a FeatureLayer when built through this class, since the constructor only
            // accepts one. The `as` cast still yields null otherwise.
            get { return base.Layer as FeatureLayer; }
        }


        /// <summary>
        /// Gets a collection of <see cref="LegendSwatch"/> objects that show the feaures represented by each symbol
        /// in this renderer.
        /// </summary>
        /// <param name="backgroundColor">The background color for the swatches.</param>
        /// <param name="width">The width of the swatch image.</param>
        /// <param name="height">The height of the swatch image.</param>
        /// <param name="useAntialiasing">Use Antialiasing. Will make image quality better, but 
        /// it also will affect rendering of other symbols in that layer if Antialiasing 
        /// used with wrong setting.</param>
        /// <returns>A <see cref="IList"/> of <see cref="LegendSwatch"/> objects.</returns>
        public override IList<LegendSwatch> GetLegendSwatches(Color backgroundColor, int width, int height, bool useAntialiasing)
        {
            // One swatch per native symbol, in native symbol order, so list index i matches symbol
            // index i.
            int symbolCount = NativeMethods.FeatureLayer_GetSymbolCount(Layer.NativeHandle);
            Size swatchSize = new Size(width, height);
            var legendSwatches = new List<LegendSwatch>(symbolCount);

            for (int i = 0; i < symbolCount; i++)
            {
                string symbolLabel = NativeMethods.FeatureLayer_GetSymbolLabel(Layer.NativeHandle, i);
                // swatchSize is passed by ref and declared outside the loop, so any size the
                // native side writes back becomes the request for the next symbol.
                IntPtr image = NativeMethods.FeatureLayer_GetSwatch(Layer.NativeHandle, i, new NativeMethods.CoreColor(backgroundColor), ref swatchSize, useAntialiasing);
                // The managed Bitmap is built from the handle before the native image is released
                // below; releasing first would leave nothing to copy.
                var legendSwatch = new LegendSwatch(symbolLabel, Image.FromHbitmap(NativeMethods.Image_GetGDIHandle(image)));
                legendSwatches.Add(legendSwatch);
                NativeMethods.Image_Release(image);
            }
            return legendSwatches;
        }

        /// <summary>
        /// Provides a recommended size for a swatch image.
        /// </summary>
        /// <returns>Recommended swatch size.  
        /// Will be Empty if no recommended size is specified.</returns>
        /// <remarks>If no recommended size is specified, Size.Empty is returned.</remarks>
        public override System.Drawing.Size GetRecommendedSwatchSize()
        {
            System.Drawing.Size returnSize = Size.Empty;
            // Starts as Empty, so Empty is what comes back if the native call leaves it unchanged.
            NativeMethods.FeatureLayer_QueryRecommendedSwatchSize(Layer.NativeHandle, ref returnSize);
            return returnSize;
        }
    }
}
