using System.Drawing;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// A named feature template with a swatch and an ordinal, tied to one layer.
  /// </summary>
  public class FeatureType
  {
    public FeatureType(string name, Bitmap swatch, int ordinal, FeatureLayer featureLayer) { }
    public string Name { get;}
    public Bitmap Swatch { get;}
    public int Ordinal { get;}
    public FeatureLayer FeatureLayer { get;}
    /// <summary>
    /// Virtual, so subclasses can fill in the starting values of a new row.
    /// </summary>
    public virtual void InitializeRow(FeatureDataRow row) { }
    public void Dispose() { }
    protected virtual void Dispose(bool disposing) { }
  }

  /// <summary>
  /// A feature type for one class-break range; only the library can create it.
  /// </summary>
  public class ClassBreakFeatureType : FeatureType
  {
    internal ClassBreakFeatureType(string name, Bitmap swatch, int ordinal, FeatureLayer featureLayer)
      : base(name, swatch, ordinal, featureLayer) { }
    /// <summary>
    /// MinValue and MaxValue bound this type's range within the renderer's breaks.
    /// </summary>
    public double MinValue { get;}
    public double MaxValue { get;}
    public ClassBreaksRenderer ClassBreaksRenderer { get;}
  }
}
