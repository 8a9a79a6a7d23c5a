/*
 * Maps feature labels to and from rows of a SQL Server Compact table whose columns are addressed
 * by position: part id, part client id, text, location, color, font size and font style. One Fill
 * overload writes a label into an updatable record keyed by a given part, the other writes it into
 * the result set's current row keyed by the label's own FeatureKey, and GetPartLayer reads the
 * current row back into a FeatureLabel. Location is stored as an Esri shape byte array, or null
 * when the label has none.
 */
using System.Data.SqlServerCe;
using ESRI.ArcGIS.Mobile.Geometries;
using SELVEREN.Aspect.Features;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    public class SqlCeLabelConverter
    {
        /// <summary>
        /// The Fill overloads and GetPartLayer all use these positions, so they must match the
        /// table's column order.
        /// </summary>
        private const int PartIdOrdinal = 0;
        private const int PartClientIdOrdinal = 1;

        private const int TextOrdinal = 2;
        private const int LocationOrdinal = 3;
        private const int ColorOrdinal = 4;
        private const int FontSizeOrdinal = 5;
        private const int FontStyleOrdinal = 6;

        /// <summary>
        /// Text and color are written as given; the result-set overload instead turns null or empty
        /// into an empty string.
        /// </summary>
        public void Fill(SqlCeUpdatableRecord updatableRecord, FeatureLabel featureLabel, SpatialFeature part)
        {
            updatableRecord[PartIdOrdinal] = part.Key.Id;
            updatableRecord[PartClientIdOrdinal] = part.Key.ClientId;

            updatableRecord[TextOrdinal] = featureLabel.Text;
            updatableRecord[ColorOrdinal] = featureLabel.Color;
            updatableRecord[FontSizeOrdinal] = (short)featureLabel.FontSize;
            updatableRecord[FontStyleOrdinal] = (short)featureLabel.FontStyle;
            if (featureLabel.Location != null)
            {
                var locationGeometry = featureLabel.Location;
                var esriShape = locationGeometry.ExportToEsriShape();
                updatableRecord[LocationOrdinal] = esriShape;
            }
            else
            {
                updatableRecord[LocationOrdinal] = null;
            }
        }

        /// <summary>
        /// Only sets values on the current row; this method calls no Update, so the caller
        /// positions the row and commits it.
        /// </summary>
        public void Fill(SqlCeResultSet resultSet, FeatureLabel featureLabel)
        {
            resultSet.SetInt32(PartIdOrdinal, featureLabel.FeatureKey.Id);
            resultSet.SetGuid(PartClientIdOrdinal, featureLabel.FeatureKey.ClientId);
            // Null and empty text are both stored as an empty string, and color gets the same
            // treatment below.
            if (string.IsNullOrEmpty(featureLabel.Text))
            {
                resultSet.SetString(TextOrdinal, string.Empty);
            }
            else
            {
                resultSet.SetString(TextOrdinal, featureLabel.Text);
            }
            
            if (string.IsNullOrEmpty(featureLabel.Color))
            {
                resultSet.SetString(ColorOrdinal, string.Empty);
            }
            else
            {
                resultSet.SetString(ColorOrdinal, featureLabel.Color);
            }

            resultSet.SetInt16(FontSizeOrdinal, (short)featureLabel.FontSize);
            resultSet.SetInt16(FontStyleOrdinal, (short)featureLabel.FontStyle);
            if (featureLabel.Location != null)
            {
                var locationGeometry = featureLabel.Location;
                var esriShape = locationGeometry.ExportToEsriShape();
                resultSet.SetValue(LocationOrdinal, esriShape);
            }
            else
            {
                resultSet.SetValue(LocationOrdinal, null);
            }
        }

        public FeatureLabel GetPartLayer(SqlCeResultSet resultSet)
        {
            var featureId = SqlCeAttributeParser.GetIntFromAttribute(resultSet[PartIdOrdinal]);
            var clientId = SqlCeAttributeParser.GetGuidFromAttribute(resultSet[PartClientIdOrdinal]);
            var text = SqlCeAttributeParser.GetStringFromAttribute(resultSet[TextOrdinal]);
            var color = SqlCeAttributeParser.GetStringFromAttribute(resultSet[ColorOrdinal]);
            var fontSize = SqlCeAttributeParser.GetShortFromAttribute(resultSet[FontSizeOrdinal]);
            // Enum.ToObject turns the stored short into LabelFontStyle and accepts numbers that
            // have no named member.
            var fontStyle = (LabelFontStyle) System.Enum.ToObject(typeof (LabelFontStyle), SqlCeAttributeParser.GetShortFromAttribute(resultSet[FontStyleOrdinal]));
            var featureLabel = new FeatureLabel
                                   {
                                       FeatureKey = new Key(featureId, clientId),
                                       Text = text,
                                       Color = color,
                                       FontSize = fontSize,
                                       FontStyle = fontStyle
                                   };

            // A null location column leaves Location unset, and a stored shape that isn't a Point
            // also ends as null through the as cast.
            if (!resultSet.IsDBNull(LocationOrdinal))
            {
                var esriShape = resultSet.GetValue(LocationOrdinal) as byte[];
                var locationGeometry = Geometry.CreateFromEsriShape(esriShape) as Point;
                featureLabel.Location = locationGeometry;
            }

            return featureLabel;
        }
    }
}
