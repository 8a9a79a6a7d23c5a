/*
 * Read access to one feature record: properties report which column indexes hold the display, FID,
 * geometry, global ID and subtype values, and getters return those values and the stored edit
 * state.
 */
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
  /// <summary>
  /// A data record for features.
  /// </summary>
  public interface IFeatureDataRecord
  {
    int DisplayColumnIndex { get; }
    FeatureLayer FeatureLayer { get; }
    int FidColumnIndex { get; }
    int GeometryColumnIndex { get; }
    int GlobalIdColumnIndex { get; }
    EditState StoredEditState { get; }
    int SubtypeColumnIndex { get; }

    byte[] GetBlob(int i);
    int GetFid();
    Geometry GetGeometry();
    GlobalId GetGlobalId();
    int GetSubtypeCode();
  }
}
