using System.Collections.Generic;
using System.Drawing;

namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// Specifies how to render a layer's features.
    /// </summary>
    public abstract class Renderer
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="Renderer"/> class.
        /// </summary>
        /// <param name="layer">The <see cref="Layer"/> to which the new <b>Renderer</b> will be assigned.</param>
        /// <param name="minScale">Scale at which this layer will start drawing.</param>
        /// <param name="maxScale">Scale at which this layer will stop drawing.</param>
        protected Renderer(Layer layer, double minScale, double maxScale)
        {
            this.Layer = layer;
            // Scales are stored as passed. Per the remarks, MinScale is the numerically larger
            // bound: with MinScale 50000 and MaxScale 1000, features draw between 1:50000 and
            // 1:1000.
            this.MinScale = minScale;
            this.MaxScale = maxScale;
        }

        /// <summary>
        /// Gets or sets the scale visibility of this <see cref="Renderer"/>.
        /// </summary>
        /// <remarks>
        /// Features will not draw if the display scale is larger (numerically smaller) than this value.
        /// </remarks>
        public double MaxScale { get; protected set; }

        /// <summary>
        /// Gets or sets the scale visibility of this <see cref="Renderer"/>.
        /// </summary>
        /// <remarks>
        /// Features will not draw if the display scale is smaller (numerically larger) than this value.
        /// </remarks>
        public double MinScale { get; protected set; }


        /// <summary>
        /// Gets the layer to which this renderer is applied.
        /// </summary>
        /// <value>The layer to which this renderer is applied.</value>
        public Layer Layer { get; private set; }

        /// <summary>
        /// Provides a recommended size for a swatch image.
        /// </summary>
        /// <returns>Recommended swatch size.  
        /// Will be Empty if no recommended size is specified.</returns>
        /// <remarks>If no recommended size is specified, Size.Empty is returned.</remarks>
        public virtual Size GetRecommendedSwatchSize()
        {
            // Size.Empty means "no recommendation"; callers should test IsEmpty and pick their own
            // size.
            return Size.Empty;
        }

        /// <summary>
        /// Gets a collection of <see cref="LegendSwatch"/> objects that show the feaures represented by each symbol
        /// in this renderer.
        /// </summary>
        /// <param name="backgroundColor">The background color for the swatches.</param>
        /// <param name="width">The width of the swatch image.</param>
        /// <param name="height">The height of the swatch image.</param>
        /// <returns>A <see cref="IList"/> of <see cref="LegendSwatch"/> objects.</returns>
        public IList<LegendSwatch> GetLegendSwatches(Color backgroundColor, int width, int height)
        {
            // Anti-aliasing is off in this overload.
            return GetLegendSwatches(backgroundColor, width, height, false);
        }

        /// <summary>
        /// Gets a collection of <see cref="LegendSwatch"/> objects that show the feaures represented by each symbol
        /// in this renderer.
        /// </summary>
        /// <param name="backgroundColor">The background color for the swatches.</param>
        /// <param name="width">The width of the swatch image.</param>
        /// <param name="height">The height of the swatch image.</param>
        /// <param name="useAntiAliasing">Use anti-aliasing. Will make image quality better, but Renderering slower.</param>
        /// <returns>
        /// A <see cref="IList"/> of <see cref="LegendSwatch"/> objects.
        /// </returns>
        public virtual IList<LegendSwatch> GetLegendSwatches(Color backgroundColor, int width, int height, bool useAntiAliasing)
        {
            // The base returns null rather than an empty list, so a renderer without an override
            // gives callers null.
            return null;
        }
    }
}
