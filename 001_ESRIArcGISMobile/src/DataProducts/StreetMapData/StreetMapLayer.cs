using System.Xml.Serialization;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.DataProducts.StreetMapData
{
    /// <summary>
    /// Represents a street map layer in a Mobile Cache.
    /// </summary>
    public class StreetMapLayer : MapLayer
    {
        /// <summary>
        /// Creates a new instance of a <code>StreetMapLayer</code>.
        /// </summary>
        /// <param name="pathToNavMapFile">The path to a .nmp file to read into the <code>StreetMapDataset</code>.</param>
        public StreetMapLayer(string pathToNavMapFile)
            : base(false)
        {
            // Both constructors use this fixed name.
            Name = "StreetMap";
            StreetMapDataset = new StreetMapDataset(pathToNavMapFile, true);
        }

        /// <summary>
        /// Creates a new instance of a <code>StreetMapLayer</code>.
        /// </summary>
        /// <param name="dataset">An instance of a <code>StreetMapDataset</code>.</param>
        public StreetMapLayer(StreetMapDataset dataset)
            : base(false)
        {
            Name = "StreetMap";
            StreetMapDataset = dataset;
        }

        /// <summary>
        /// Gets the <code>StreetMapDataset</code> from the layer.
        /// </summary>
        public StreetMapDataset StreetMapDataset { get; private set; }

        /// <summary>
        /// Called when the layer's map changes; takes the spatial reference
        /// from the dataset when it is open.
        /// </summary>
        /// <param name="newMap">A valid Mobile Map object.</param>
        protected override void OnMapChanging(IMap newMap)
        {
            // The base runs first. The spatial reference is then taken only from an open dataset,
            // and a closed one leaves it unchanged.
            base.OnMapChanging(newMap);

            // if the dataset is open, set the Spatial Ref
            if (StreetMapDataset.IsOpen)
            {
                SpatialReference = StreetMapDataset.SpatialReference;
            }
        }

        /// <summary>
        /// Releases resources allocated by the layer.
        /// </summary>
        /// <param name="disposing"><code>True</code> if explictly disposing, false when going through <code>Finalize()</code>.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                // Without explicit disposal the dataset stays open, but the finally block still
                // runs the base Dispose.
                if (!disposing) return;
                // This closes a dataset passed to the constructor too, so a dataset shared with
                // other code is closed along with this layer.
                StreetMapDataset.Close(true);
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        /// <summary>
        /// Draws the underlying street map images onto the map surface.
        /// </summary>
        /// <param name="mapSurface"></param>
        protected override void Draw(MapSurface mapSurface)
        {
            // Nothing is drawn until the layer is attached to a map.
            if (Map == null) return;
            StreetMapDataset.Draw(mapSurface);
        }

        /// <summary>
        /// Gets the full extent envelope of the layer.
        /// </summary>
        public override ESRI.ArcGIS.Mobile.Geometries.Envelope FullExtent
        {
            get {
                return StreetMapDataset.FullExtent;
            }
        }

    }

}
