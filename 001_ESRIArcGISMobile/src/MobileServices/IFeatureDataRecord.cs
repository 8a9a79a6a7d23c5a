/*
 * Extends IDataRecord with a feature's layer, id, geometry, global id, subtype and stored edit
 * state, plus the column indexes where those values sit in the record.
 */
using System.Data;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public interface IFeatureDataRecord : IDataRecord
    {
        int DisplayColumnIndex { get; }

        FeatureLayer FeatureLayer { get; }

        int FidColumnIndex { get; }

        int GeometryColumnIndex { get; }

        byte[] GetBlob(int i);

        int GetFid();

        ESRI.ArcGIS.Mobile.Geometries.Geometry GetGeometry();

        GlobalId GetGlobalId();

        int GetSubtypeCode();

        int GlobalIdColumnIndex { get; }

        EditState StoredEditState { get; }

        int SubtypeColumnIndex { get; }
    }
}
