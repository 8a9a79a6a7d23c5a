/*
 * Placement and styling of the label for one feature; the feature key starts as Key.Empty, and
 * every other property keeps its default until it is set.
 */
using System.Xml.Serialization;

namespace SELVEREN.Aspect.Features {
    public class FeatureLabel {

        public FeatureLabel() {
            FeatureKey = DataStorage.Key.Empty;
        }

        public DataStorage.Key FeatureKey { get; set; }

        public string Text { get; set; }

        public ESRI.ArcGIS.Mobile.Geometries.Point Location { get; set; }

        public string Color { get; set; }

        public int FontSize { get; set; }

        public LabelFontStyle FontStyle { get; set; }
    }
}
