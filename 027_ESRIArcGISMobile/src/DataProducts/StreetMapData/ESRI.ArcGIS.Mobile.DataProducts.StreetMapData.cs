/*
 * Declares a MapLayer subclass built from a name or a StreetMapDataset, overriding its map-change,
 * dispose and draw hooks.
 */
using ESRI.ArcGIS.Mobile;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
    public class StreetMapLayer : MapLayer
    {
        public StreetMapLayer(string sdeName)
        {
        }

        public StreetMapLayer(StreetMapDataset dataset)
        {
        }

        /// <summary>
        /// Only this class can assign the dataset, and neither constructor here sets it.
        /// </summary>
        public StreetMapDataset StreetMapDataset { private set; get; }
        protected override void OnMapChanging(IMap map) { }
        protected override void Dispose(bool disposing) { }
        protected override void Draw(Display display) { }
    }
}
