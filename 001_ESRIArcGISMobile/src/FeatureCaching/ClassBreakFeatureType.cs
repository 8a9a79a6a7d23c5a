namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
  using System.Drawing;

  /// <summary>
  /// Represents a type of feature that uses class breaks rendering.
  /// </summary>
  public class ClassBreakFeatureType : FeatureType
  {
    /// <summary>
    /// Initializes a new instance of a <see cref="ClassBreakFeatureType"/>.
    /// </summary>
    /// <param name="name">The name of the class break feature type.</param>
    /// <param name="swatch">The image that represents the symbol when no values satisfy.</param>
    /// <param name="ordinal">The ordinal priority of the feature type.</param>
    /// <param name="featureSource">The feature source that contains this feature type.</param>    
    /// <param name="minValue">The minimum value of the class break.</param>
    /// <param name="maxValue">The maximum value of the class break.</param>
    public ClassBreakFeatureType(string name, Bitmap swatch, int ordinal, FeatureSource featureSource, double minValue, double maxValue) : 
      base(name, swatch, ordinal, featureSource)
    {
      // Both bounds are stored as given; the constructor does not require minValue to be at most
      // maxValue.
      this.MinimumValue = minValue;
      this.MaximumValue = maxValue;
    }

    /// <summary>
    /// Gets the minimum value of the class break feature type.
    /// </summary>
    public double MinimumValue { get; private set; }

    /// <summary>
    /// Gets the maximum value of the class break feature type.
    /// </summary>
    public double MaximumValue { get; private set; }

    /// <summary>
    /// Gets the class breaks renderer that contains this feature type.
    /// </summary>
    public ClassBreaksRenderer ClassBreaksRenderer
    {
      get
      {
        // The cast uses "as", so this returns null when the schema's renderer is not a
        // ClassBreaksRenderer.
        return this.FeatureSource.Schema.Renderer as ClassBreaksRenderer;
      }
    }
  }
}
