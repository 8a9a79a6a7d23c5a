using System.Data;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// DataRow subclass; its Table property hides the base one and returns a FeatureDataTable.
  /// </summary>
  public class FeatureDataRow : DataRow
  {
    /// <summary>
    /// Calls the base constructor with a null builder.
    /// </summary>
    public FeatureDataRow() : base(null) { }
    public FeatureDataTable Table { get;}
    public FeatureLayer FeatureLayer { get;}
    /// <summary>
    /// Both edit state names are misspelled and must stay as written, since they are public.
    /// </summary>
    public EditState StoredEditSate { get;}
    public EditState CachedEditSate { get;}
    /// <summary>
    /// Fid and GlobalId have internal setters, so only the library assigns feature identity.
    /// </summary>
    public int Fid { get; internal set; }
    public GlobalId GlobalId { get; internal set; }
    public Geometry Geometry { set { } }
    
    /// <summary>
    /// SubtypeCode takes an object, so callers pass the code in whatever type the subtype column
    /// uses.
    /// </summary>
    public object SubtypeCode { set { } }
    
    /// <summary>
    /// Resets the row's values to the defaults for its columns.
    /// </summary>
    public void ResetDefaultValues() { }
  }
}
