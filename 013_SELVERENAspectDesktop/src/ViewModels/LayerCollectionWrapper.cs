/*
 * Exposes an ArcGIS LayerCollection as an observable collection that also satisfies
 * ILayerCollection. The base constructor copies the layers present at construction into this
 * collection. The id indexer, the LayersInitialized event, the full extent and GetLayerCollection
 * all go to the wrapped collection instead.
 */
using System.Collections.ObjectModel;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;

namespace SELVEREN.Aspect.Desktop.ViewModels
{
    public class LayerCollectionWrapper : ObservableCollection<Layer>, ILayerCollection
    {
        #region Fields

        private readonly LayerCollection _layerCollection;

        #endregion Fields

        #region Constructors

        public LayerCollectionWrapper(LayerCollection layerCollection)
            : base(layerCollection)
        {
            _layerCollection = layerCollection;
        }

        #endregion Constructors

        #region Public Properties

        /// <summary>
        /// Lookup by id reads the wrapped collection, not the copy held by this wrapper.
        /// </summary>
        public Layer this[string id]
        {
            get
            {
                return _layerCollection[id];
            }
        }

        #endregion Public Properties

        #region Events

        /// <summary>
        /// Handlers are attached to and removed from the wrapped collection directly, so they
        /// receive its own raise of the event.
        /// </summary>
        public event LayerCollection.LayersInitializedHandler LayersInitialized
        {
            add
            {
                _layerCollection.LayersInitialized += value;
            }
            remove
            {
                _layerCollection.LayersInitialized -= value;
            }
        }

        #endregion Events

        #region Public Methods

        public Envelope GetFullExtent()
        {
            return _layerCollection.GetFullExtent();
        }

        public LayerCollection GetLayerCollection()
        {
            return _layerCollection;
        }

        #endregion Public Methods
    }
}
