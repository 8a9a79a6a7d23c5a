using System.Data;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// DataTable subclass whose column index properties locate the geometry, fid, subtype, global id
  /// and display columns.
  /// </summary>
  public class FeatureDataTable : DataTable
  {
    /// <summary>
    /// Can be built from an open reader or straight from a layer.
    /// </summary>
    public FeatureDataTable(FeatureDataReader reader) { }
    public FeatureDataTable(FeatureLayer featureLayer) { }
    /// <summary>
    /// AllowModify is virtual so subclasses can change whether rows may be edited; AllowNew is not.
    /// </summary>
    public virtual bool AllowModify { get;}
    public FeatureLayer FeatureLayer { get; internal set; }
    public int SubtypeColumnIndex { get;}
    public int DisplayColumnIndex { get;}
    public int GeometryColumnIndex { get;}
    public int FidColumnIndex { get;}
    public int GlobalIdColumnIndex { get;}
    /// <summary>
    /// Envelope and Extent are separate properties with the same type.
    /// </summary>
    public Envelope Envelope { get;}
    public Envelope Extent { get;}
    public bool AllowNew { get;}
    /// <summary>
    /// This indexer returns typed FeatureDataRow items and hides the base DataTable item access of
    /// the same shape.
    /// </summary>
    public FeatureDataRow this[int i] { get { return null; } }
    /// <summary>
    /// Overrides DataTable.Load, so loading with any IDataReader goes through this table's own
    /// handling.
    /// </summary>
    public override void Load(System.Data.IDataReader reader, System.Data.LoadOption loadOption,
      FillErrorEventHandler handler) { }
    /// <summary>
    /// The column and row change hooks are overridden, so edits made through the DataTable surface
    /// pass through this table.
    /// </summary>
    protected override void OnColumnChanging(DataColumnChangeEventArgs eventArgs) { }
    protected override void OnColumnChanged(DataColumnChangeEventArgs eventArgs) { }
    protected override void OnRowChanged(DataRowChangeEventArgs eventArgs) { }
    protected override void OnRowChanging(DataRowChangeEventArgs eventArgs) { }
    protected override void OnRowDeleted(DataRowChangeEventArgs eventArgs) { }
  }
}
