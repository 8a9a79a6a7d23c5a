using System;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;

namespace ESRI.ArcGIS.Mobile.WPF
{
    /// <summary>
    /// Represents the GPS display control.
    /// </summary>
    public abstract class GpsDisplay : UserControl, IMapGraphicLayer
    {
        private Coordinate _coordinate; // current coordinate
        private GpsConnection _gpsConnection; // gps connection
        private Map _map;

        /// <summary>
        /// Initializes a new instance of the <see cref="GpsDisplay"/> class.
        /// </summary>
        protected GpsDisplay()
        {
            // 0.9 shrinks the extent to 90% (assuming Resize scales it), so the map re-centres
            // before the marker reaches the edge of the view.
            AutoPanThresholdFactor = 0.9d;
        }

        /// <summary>
        /// Gets or sets the GPS connection.
        /// </summary>
        public GpsConnection GpsConnection
        {
            get
            {
                return _gpsConnection;
            }
            set
            {
                // unsubscribe from event
                if (_gpsConnection != null)
                    _gpsConnection.GpsChanged -= OnGpsConnectionChanged;

                // Unsubscribing before the swap keeps a replaced connection from still moving this
                // marker; assigning the same connection again leaves exactly one subscription.
                _gpsConnection = value;

                // subscribe to event
                if (_gpsConnection != null)
                    _gpsConnection.GpsChanged += OnGpsConnectionChanged;
            }
        }

        /// <summary>
        /// Gets or sets the <see cref="Map"/> the display attached to.
        /// </summary>
        public Map Map
        {
            get { return _map; }
            set
            {
                // unsubscribe from event
                if (_map != null)
                    _map.ExtentChanged -= Map_ExtentChanged;

                // Same pattern as GpsConnection: at most one ExtentChanged handler is live, on the
                // current map only.
                _map = value;

                // subscribe to event
                if (_map != null)
                    _map.ExtentChanged += Map_ExtentChanged;
            }
        }

        /// <summary>
        /// Centers the <see cref="Map"/> after a GPS coordinate change, if the GPS coordinate is out of the <see cref="Map"/> bounds.
        /// </summary>
        /// <remarks>When Autopan is enabled and the display goes off the screen, the center of the map is set at the display position and auto pan stops.</remarks>
        public bool AutoPan { get; set; }

        /// <summary>
        /// An expansion factor that defines when the display should be auto panned.
        /// </summary>
        /// <remarks>When <see cref="AutoPan"/> is enabled, then when the display coordinate reaches the boundary defined by the current extent expanded by this factor, the display is re-centered.</remarks>
        public double AutoPanThresholdFactor { get; set; }

        private bool NeedToUpdateExtent()
        {
            // No auto pan while the coordinate is empty, before any fix, or when the factor is
            // zero or negative.
            if (!AutoPan || _coordinate.IsEmpty || AutoPanThresholdFactor <= 0)
                return false;

            // Resize scales the current extent by the factor around its centre; with a factor of
            // 0.9 the trigger box is 90% of the view.
            var r = Map.Extent.Resize(AutoPanThresholdFactor); // get a bigger extent

            if (!r.Contains(_coordinate))
            {
                // pan the map to the centered on the coordinate
                Map.CenterAt(_coordinate);
                return true;
            }
            return false;
        }

        private void Map_ExtentChanged(object sender, EventArgs e)
        {
            // Pans and zooms move the fix in client space even with no new GPS data, so the marker
            // is re-projected here.
            if (_coordinate == null || _coordinate.IsEmpty)
                return;
            var clientPoint = _map.ToClient(_coordinate);
            SetLocation(clientPoint);
        }

        private void OnGpsConnectionChanged(object sender, EventArgs e)
        {
            if (_map == null || _gpsConnection == null)
                return;
            // Reacts only when the fix status or the position changed; other change types leave
            // the marker where it is.
            if (!_gpsConnection.IsOpen) // not opened
                return;
            // position change
            if ((_gpsConnection.GpsChangeType & GpsChangeType.FixStatus) != GpsChangeType.FixStatus && (_gpsConnection.GpsChangeType & GpsChangeType.Position) != GpsChangeType.Position)
                return;
            var coord = new Coordinate();
            // A NaN longitude or latitude means no usable fix; without a spatial reference the fix
            // cannot be projected, so the update is dropped.
            if (_map.SpatialReference != null && !double.IsNaN(_gpsConnection.Longitude) && !double.IsNaN(_gpsConnection.Latitude))
            {
                _map.SpatialReference.FromGps(_gpsConnection.Longitude, _gpsConnection.Latitude, coord);
                UpdateGpsLocation(coord);
            }
        }

        private void UpdateGpsLocation(Coordinate coord)
        {
            if (_map == null)
                return;
            // GpsChanged may fire off the UI thread; the update is marshalled to the dispatcher
            // because Visibility and Canvas positions need it.
            if (!Dispatcher.CheckAccess())
            {
                Dispatcher.BeginInvoke(new ThreadStart(delegate { UpdateGpsLocation(coord); }));
                return;
            }
            // The marker stays hidden until the first projected fix arrives.
            if (Visibility != Visibility.Visible)
                Visibility = Visibility.Visible;

            _coordinate = coord;
            if (!NeedToUpdateExtent())
                SetLocation(_map.ToClient(coord));
        }

        private void SetLocation(System.Drawing.Point point)
        {
            // Offsets by half the size so the control's centre sits on the point; width goes with
            // Y and height with X, so both need a square control.
            Canvas.SetTop(this, point.Y - ActualWidth * 0.5d);
            Canvas.SetLeft(this, point.X - ActualHeight * 0.5d);
        }
    }
}
