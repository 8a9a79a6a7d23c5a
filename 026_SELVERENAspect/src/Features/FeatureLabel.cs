using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.DataStorage;

namespace SELVEREN.Aspect.Features
{
    /// <summary>
    /// Label drawn for one feature. FeatureKey starts as Key.Empty until it is linked.
    /// </summary>
    public class FeatureLabel
    {
        public FeatureLabel()
        {
            FeatureKey = Key.Empty;
        }

        /// <summary>
        /// Primary feature table key of the connected feature
        /// </summary>
        public Key FeatureKey { get; set; }

        /// <summary>
        /// The label text.
        /// </summary>
        public string Text { get; set; }

        /// <summary>
        /// The label point to draw text at.
        /// </summary>
        public Point Location { get; set; }

        /// <summary>
        /// The color string for the text.
        /// </summary>
        public string Color { get; set; }

        /// <summary>
        /// The text size.
        /// </summary>
        public int FontSize { get; set; }

        /// <summary>
        /// The font style.
        /// </summary>
        public LabelFontStyle FontStyle { get; set; }
    }
}
