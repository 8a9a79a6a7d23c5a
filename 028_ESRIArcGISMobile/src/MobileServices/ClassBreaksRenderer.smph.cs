using System.Collections.Generic;
using System.Xml.Serialization;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// Groups features into classes by breaks on the field given by FieldIndex.
  /// </summary>
  public class ClassBreaksRenderer : FeatureRenderer
  {
    public ClassBreaksRenderer() { }
    /// <summary>
    /// MinBreak and FieldIndex have protected setters, so only subclasses can change them.
    /// </summary>
    public double MinBreak { get; protected set; }
    public IList<double> Breaks { get; }
    public int FieldIndex { get; protected set; }
  }
}
