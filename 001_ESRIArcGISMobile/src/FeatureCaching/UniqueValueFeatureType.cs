using System.Drawing;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
  /// <summary>
  /// A feature type that defines the feature type properties for a layer
  /// when using the unique value renderer.
  /// </summary>
  public class UniqueValueFeatureType : FeatureType
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="UniqueValueFeatureType"/> class.
    /// </summary>
    /// <param name="name">The feature type name.</param>
    /// <param name="swatch">The feature type swatch.</param>
    /// <param name="ordinal">The feature type ordinal number.</param>
    /// <param name="featureSource">The feature source for this feature type.</param>
    /// <param name="uniqueValue">The list of values that will be used to set feature type attributes.</param>
    public UniqueValueFeatureType(string name, Bitmap swatch, int ordinal, FeatureSource featureSource, UniqueValue uniqueValue)
      : base(name, swatch, ordinal, featureSource)
    {
      // Stored as given and may be null; InitializeRow then applies only the schema defaults.
      UniqueValue = uniqueValue;
    }


    /// <summary>
    /// Gets the list of values that will be used to set the subtype code for a feature.
    /// </summary>
    /// <value>A list of unique values the attribute values that makeup the legend group.</value>
    public UniqueValue UniqueValue { get; private set; }

    /// <summary>
    /// Gets the <see cref="UniqueValueRenderer"/> for this feature source.
    /// If the feature source does not have a unique renderer, this value is null.
    /// </summary>
    /// <value>A <see cref="UniqueValueRenderer"/> object.</value>
    public UniqueValueRenderer UniqueValueRenderer
    {
      get
      {
        // Null when the schema's renderer is of any other type.
        return (FeatureSource.Schema.Renderer as UniqueValueRenderer);
      }
    }

    /// <summary>
    /// Sets the feature's subtype code and the defaults for the feature for all columns in the schema.
    /// This method is called as part of the <see cref="FeatureDataTable.NewRow()"/> method.
    /// </summary>
    /// <param name="featureDataRow">A <see cref="FeatureDataRow"/> to initialize.</param>
    public override void InitializeRow(FeatureDataRow featureDataRow)
    {
      // Schema defaults are written first so that the unique values below override them.
      base.InitializeRow(featureDataRow);

      if (UniqueValue != null)
      {
        // The subtype is written in its own pass before any other attribute, wherever its key sits
        // in UniqueValue. Only the first key matching the subtype column name (case-sensitive) is
        // used.
        foreach (var pair in UniqueValue)
        {
          if (string.Compare(pair.Key, FeatureSource.Schema.SubtypeColumnName) == 0)
          {
            featureDataRow[FeatureSource.Schema.SubtypeColumnIndex] = pair.Value;
            break;
          }
        }

        // Every other key is written by column name. A key that names no column in the row makes
        // the DataRow indexer throw.
        foreach (var pair in UniqueValue)
        {
          if (string.Compare(pair.Key, FeatureSource.Schema.SubtypeColumnName) != 0)
            featureDataRow[pair.Key] = pair.Value;
        }
      }
    }
  }
}
