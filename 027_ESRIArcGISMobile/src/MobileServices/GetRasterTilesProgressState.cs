/*
 * Progress data for a raster tile request; TileExtent returns null here.
 */
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.MobileServices
{
    public class GetRasterTilesProgressState : RequestProgressState
    {
        public Envelope TileExtent
        {
            get { return null; }
        }
    }
}
