using System.Windows;
using System.Windows.Controls;

namespace ESRI.ArcGIS.Mobile.WPF
{
    /// <summary>
    /// Represents the map graphic layer.
    /// </summary>
    internal class MapGraphicLayer : Canvas
    {
        /// <summary>
        /// Represents the map object the this graphic layer attaches to it.
        /// </summary>
        private Map _map;

        /// <summary>
        /// Initializes a new instance of the <see cref="MapGraphicLayer"/> class.
        /// </summary>
        /// <param name="map">The current map.</param>
        internal MapGraphicLayer(Map map)
        {
            // Every IMapGraphicLayer child added to this canvas gets this map.
            _map = map;
        }

        /// <summary>
        /// Overrides <see cref="Panel.OnVisualChildrenChanged"/>.
        /// </summary>
        /// <param name="visualAdded">A <see cref="DependencyObject"/> that holds information about <see cref="T:System.Windows.Media.Visual"/> object that was added as a visual child. </param>
        /// <param name="visualRemoved">A <see cref="DependencyObject"/> that holds information about a <see cref="T:System.Windows.Media.Visual"/> object that was removed as a visual child. </param>
        protected override void OnVisualChildrenChanged(DependencyObject visualAdded, DependencyObject visualRemoved)
        {
            try
            {
                // The finally block always lets the base Panel bookkeeping run, even if a Map
                // setter throws.
                var addedLayer = visualAdded as IMapGraphicLayer;
                if (addedLayer != null)
                    addedLayer.Map = _map;

                var removedLayer = visualRemoved as IMapGraphicLayer;
                // A removed layer gets a null map so its setter can drop its event subscriptions.
                if (removedLayer != null)
                    removedLayer.Map = null;
            }
            finally
            {
                base.OnVisualChildrenChanged(visualAdded, visualRemoved);
            }
        }
    }
}
