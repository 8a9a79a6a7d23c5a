/*
 * Exposes an ArcGIS Mobile MapLayer's name and visibility for binding, reading and writing the
 * layer directly. Invalidate re-raises the Visible notification so that views refresh after the
 * layer changes elsewhere.
 */
using ESRI.ArcGIS.Mobile;
using GalaSoft.MvvmLight;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    public class MapLayerViewModel : ViewModelBase
    {
        private readonly MapLayer _mapLayer;

        public MapLayerViewModel(MapLayer mapLayer)
        {
            // A null layer is rejected at construction, so the getters need no null check.
            if (mapLayer == null)
                throw new System.ArgumentNullException("mapLayer");

            _mapLayer = mapLayer;
        }

        public string Name
        {
            get { return _mapLayer.Name; }
        }

        public bool Visible
        {
            get { return _mapLayer.Visible; }
            set
            {
                _mapLayer.Visible = value;
                RaisePropertyChanged("Visible");
            }
        }

        public void Invalidate()
        {
            RaisePropertyChanged("Visible");
        }
    }
}
