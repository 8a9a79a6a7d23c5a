using ESRI.ArcGIS.Mobile;
using System.Drawing;
using ESRI.ArcGIS.Mobile.CoreApi;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using CoreColor = ESRI.ArcGIS.Mobile.NativeMethods.CoreColor;
namespace ESRI.ArcGIS.Mobile
{
    /// <summary>
    /// SingleColorMapLayer which colorizes all displayed data
    /// </summary>
    public sealed class SingleColorMapLayer : MapLayer
    {
        Color _Color;
        /// <summary>
        /// Creates a new SigleColorMapLayer instance
        /// </summary>
        public SingleColorMapLayer()
        {
            Color = Color.Gray;
            Opacity = 0.2;
        }

        /// <summary>
        /// Gets or sets the color which is used for display
        /// </summary>
        public Color Color
        {
            get { return _Color; }
            set
            {
                // The inner check repeats this comparison and can never return early. Setting the
                // same color raises no notification.
                if (_Color != value)
                {
                    if (value == _Color) return;
                    _Color = value;
                    // The notification uses the name "LayerColor", not "Color", so listeners must
                    // match that string.
                    OnPropertyChanged("LayerColor");
                }
            }
        }

        /// <summary>
        /// This MapLayer does not have a <see cref="SpatialReference"/> and will always return null
        /// </summary>
        public override SpatialReference SpatialReference
        {
            get { return null; }
        }

        /// <summary>
        /// This MapLayer does not have a extent and will always return an empty <see cref="Envelope"/> 
        /// </summary>
        public override Envelope FullExtent
        {
            // A new empty envelope is returned on each call, so the layer adds nothing to the
            // map's full extent.
            get { return new Envelope(); }
        }

        /// <summary>
        /// Called when the map changes
        /// </summary>
        /// <param name="map">The new map or null if no map is used</param>
        protected override void OnMapChanging(IMap map)
        {
            // The old native layer is closed before anything else, so after detaching (map is
            // null) the layer keeps a closed handle.
            NativeHandle.Close();
            if (map == null) return;
            // The native layer takes the color at creation time; a Color change afterward is not
            // passed on until the map changes again. Opacity is not passed here.
            NativeHandle = NativeMethods.ColorizingMapLayer_Create(new CoreColor(this.Color));
        }
    }
}
