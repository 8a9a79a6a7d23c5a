using System;
using System.Data.SqlServerCe;

using ESRI.ArcGIS.Mobile.Geometries;

using SELVEREN.Aspect.Features;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
    /// <summary>
    /// Converts feature labels to and from SQL CE records.
    /// </summary>
    public class SqlCeLabelConverter
    {
        /// <summary>
        /// These ordinals must match the column order of the label table; both Fill methods and
        /// GetPartLayer depend on them.
        /// </summary>
        private const int PartIdOrdinal = 0;
        private const int PartClientIdOrdinal = 1;
        private const int TextOrdinal = 2;
        private const int LocationOrdinal = 3;
        private const int ColorOrdinal = 4;
        private const int FontSizeOrdinal = 5;
        private const int FontStyleOrdinal = 6;

        /// <summary>
        /// Fills an updatable record with the data of a label.
        /// </summary>
        /// <param name="updatableRecord">The record to fill.</param>
        /// <param name="featureLabel">The label whose data is written.</param>
        /// <param name="part">The part that owns the label.</param>
        public void Fill(SqlCeUpdatableRecord updatableRecord, FeatureLabel featureLabel, SpatialFeature part)
        {
            updatableRecord[PartIdOrdinal] = part.Key.Id;
            updatableRecord[PartClientIdOrdinal] = part.Key.ClientId;
            updatableRecord[TextOrdinal] = featureLabel.Text;
            updatableRecord[ColorOrdinal] = featureLabel.Color;
            // The casts to short fit the SQL smallint columns; values above 32767 would wrap on
            // the unchecked cast.
            updatableRecord[FontSizeOrdinal] = (short)featureLabel.FontSize;
            updatableRecord[FontStyleOrdinal] = (short)featureLabel.FontStyle;

            if (featureLabel.Location != null)
            {
                // The location is stored as an Esri shape byte array, which GetPartLayer reads
                // back with CreateFromEsriShape.
                var shape = featureLabel.Location.ExportToEsriShape();
                updatableRecord[LocationOrdinal] = shape;
                return;
            }

            // An absent location is stored as null; GetPartLayer checks IsDBNull and leaves
            // Location unset.
            updatableRecord[LocationOrdinal] = null;
        }

        /// <summary>
        /// Fills the current row of a result set with the data of a label.
        /// </summary>
        /// <param name="resultSet">The result set to fill.</param>
        /// <param name="featureLabel">The label whose data is written.</param>
        public void Fill(SqlCeResultSet resultSet, FeatureLabel featureLabel)
        {
            resultSet.SetInt32(PartIdOrdinal, featureLabel.FeatureKey.Id);
            resultSet.SetGuid(PartClientIdOrdinal, featureLabel.FeatureKey.ClientId);

            // Null text is stored as an empty string, so after a round trip a null label text
            // comes back as "".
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
                var shape = featureLabel.Location.ExportToEsriShape();
                resultSet.SetValue(LocationOrdinal, shape);
                return;
            }

            resultSet.SetValue(LocationOrdinal, null);
        }

        /// <summary>
        /// Reads a label from the current row of a result set.
        /// </summary>
        /// <param name="resultSet">The result set to read from.</param>
        /// <returns>The label in the current row.</returns>
        public FeatureLabel GetPartLayer(SqlCeResultSet resultSet)
        {
            var id = SqlCeAttributeParser.GetIntFromAttribute(resultSet[PartIdOrdinal]);
            var clientId = SqlCeAttributeParser.GetGuidFromAttribute(resultSet[PartClientIdOrdinal]);
            var text = SqlCeAttributeParser.GetStringFromAttribute(resultSet[TextOrdinal]);
            var color = SqlCeAttributeParser.GetStringFromAttribute(resultSet[ColorOrdinal]);
            var fontSize = SqlCeAttributeParser.GetShortFromAttribute(resultSet[FontSizeOrdinal]);
            // The short is widened to int before Enum.ToObject; an unknown number still produces
            // an enum value without any error.
            var fontStyle = (LabelFontStyle)Enum.ToObject(typeof(LabelFontStyle),
                (int)SqlCeAttributeParser.GetShortFromAttribute(resultSet[FontStyleOrdinal]));

            var label = new FeatureLabel
                            {
                                FeatureKey = new Key(id, clientId),
                                Text = text,
                                Color = color,
                                FontSize = fontSize,
                                FontStyle = fontStyle
                            };

            if (!resultSet.IsDBNull(LocationOrdinal))
            {
                var shape = resultSet.GetValue(LocationOrdinal) as byte[];
                // The "as Point" cast gives null if the stored shape is not a point.
                label.Location = Geometry.CreateFromEsriShape(shape) as Point;
            }

            return label;
        }
    }
}
