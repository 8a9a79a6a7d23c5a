/*
 * Wraps a MapLayerEx for binding. Every getter reads straight from the layer and every setter
 * writes to it, so the view model keeps no copy of the layer's state.
 */
using GalaSoft.MvvmLight;
using SELVEREN.Aspect.Mobile.ArcGIS;

namespace SELVEREN.Aspect.Mobile.ViewModels
{
    public class MapLayerExViewModel : ViewModelBase
    {
        private readonly MapLayerEx _mapLayer;

        public MapLayerExViewModel(MapLayerEx mapLayer)
        {
            if (mapLayer == null)
                throw new System.ArgumentNullException("mapLayer");

            _mapLayer = mapLayer;
        }

        public string LayerId
        {
            get { return _mapLayer.LayerId; }
        }

        public string Name
        {
            get { return _mapLayer.Name; }
        }

        public bool ShowLabels
        {
            get { return _mapLayer.ShowLabels; }
            set
            {
                _mapLayer.ShowLabels = value;
                RaisePropertyChanged("ShowLabels");
            }
        }

        public bool Visible
        {
            get { return _mapLayer.Visible; }
            set
            {
                _mapLayer.Visible = value;
                RaisePropertyChanged("Visible");
                // Changing visibility also notifies ShowLabels, so bindings on the labels option
                // re-read it together with visibility.
                RaisePropertyChanged("ShowLabels");
            }
        }

        public void Invalidate()
        {
            // Because the values live on the layer, Invalidate lets bound views pick up changes
            // made to the layer outside this view model.
            RaisePropertyChanged("Visible");
            RaisePropertyChanged("ShowLabels");
        }
    }
}
