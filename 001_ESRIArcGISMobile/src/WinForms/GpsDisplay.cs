/*
 * Draws a GPS position on a map as a red circle, with an optional blue line through the earlier
 * positions. Each position or fix change from the connection is converted to map coordinates and
 * handed to the map's UI thread. There the previous position joins the trail, and the map is
 * either recentred or invalidated. The map's paint event then draws from that stored state.
 * Setting GpsConnection or Map moves the event subscriptions, and Dispose clears both.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using Point = System.Drawing.Point;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.Gps;

namespace ESRI.ArcGIS.Mobile.WinForms
{
    /// <summary>
    /// Shows the position of a <see cref="GpsConnection"/> on a <see cref="Map"/>, with an optional
    /// trail of the earlier positions, and keeps the map centred on it when <see cref="AutoPan"/> is set.
    /// </summary>
    public class GpsDisplay : Component
    {
        /// <summary>
        /// This is the diameter in pixels; the circle is centred by stepping back half of it (6)
        /// from the client point.
        /// </summary>
        private const int MarkerSize = 12;

        /// <summary>
        /// The trail grows by one coordinate per accepted update and nothing here trims it.
        /// </summary>
        private readonly List<Coordinate> _trail = new List<Coordinate>();
        private Coordinate _coordinate;
        private GpsConnection _gpsConnection;
        private Map _map;

        public GpsDisplay()
        {
            // This default factor is passed to Extent.Resize in the auto-pan containment test.
            AutoPanThresholdFactor = 0.9d;
        }

        public GpsConnection GpsConnection
        {
            get { return _gpsConnection; }
            // Unhooking the old connection first means a replaced connection no longer drives this
            // display.
            set
            {
                if (_gpsConnection != null)
                    _gpsConnection.GpsChanged -= OnGpsConnectionChanged;
                _gpsConnection = value;
                if (_gpsConnection != null)
                    _gpsConnection.GpsChanged += OnGpsConnectionChanged;
            }
        }

        public Map Map
        {
            get { return _map; }
            set
            {
                if (_map != null)
                    _map.MapPaint -= OnMapPaint;
                _map = value;
                if (_map != null)
                    _map.MapPaint += OnMapPaint;
            }
        }

        /// <summary>
        /// Centers the map on the position when it leaves the current extent shrunk by <see cref="AutoPanThresholdFactor"/>.
        /// </summary>
        public bool AutoPan { get; set; }

        public double AutoPanThresholdFactor { get; set; }

        /// <summary>
        /// Draws the earlier positions as a line behind the marker.
        /// </summary>
        public bool ShowTrail { get; set; }

        private void OnGpsConnectionChanged(object sender, EventArgs e)
        {
            if (_map == null || _gpsConnection == null || !_gpsConnection.IsOpen)
                return;
            // Only fix-status or position changes pass; any other kind of change returns here.
            if ((_gpsConnection.GpsChangeType & GpsChangeType.FixStatus) != GpsChangeType.FixStatus && (_gpsConnection.GpsChangeType & GpsChangeType.Position) != GpsChangeType.Position)
                return;
            // A NaN longitude or latitude gives no usable position, so the event is dropped and
            // the last position stays.
            if (_map.SpatialReference == null || double.IsNaN(_gpsConnection.Longitude) || double.IsNaN(_gpsConnection.Latitude))
                return;
            var coord = new Coordinate();
            _map.SpatialReference.FromGps(_gpsConnection.Longitude, _gpsConnection.Latitude, coord);
            // The event may arrive off the UI thread. BeginInvoke queues the update on the map's
            // thread, so the trail and coordinate are only changed there.
            if (_map.InvokeRequired)
                _map.BeginInvoke(new Action<Coordinate>(UpdateGpsLocation), coord);
            else
                UpdateGpsLocation(coord);
        }

        private void UpdateGpsLocation(Coordinate coord)
        {
            // The old position goes into the trail before it is replaced, so the trail ends just
            // before the current position.
            if (_coordinate != null && !_coordinate.IsEmpty)
                _trail.Add(_coordinate);
            _coordinate = coord;
            // A factor of zero or less turns recentring off. When CenterAt runs, it takes the
            // place of the Invalidate call.
            if (AutoPan && AutoPanThresholdFactor > 0 && !_map.Extent.Resize(AutoPanThresholdFactor).Contains(coord))
                _map.CenterAt(coord);
            else
                _map.Invalidate();
        }

        private void OnMapPaint(object sender, MapPaintEventArgs e)
        {
            if (_coordinate == null || _coordinate.IsEmpty)
                return;
            // The line runs from the oldest position to the current one. A single trail entry
            // still gives two points, the fewest DrawLines accepts.
            if (ShowTrail && _trail.Count > 0)
            {
                var points = new List<Point>();
                foreach (var c in _trail)
                    points.Add(_map.ToClient(c));
                points.Add(_map.ToClient(_coordinate));
                using (var pen = new Pen(Color.Blue, 2))
                    e.Graphics.DrawLines(pen, points.ToArray());
            }
            var p = _map.ToClient(_coordinate);
            var r = new Rectangle(p.X - MarkerSize / 2, p.Y - MarkerSize / 2, MarkerSize, MarkerSize);
            using (var brush = new SolidBrush(Color.Red))
                e.Graphics.FillEllipse(brush, r);
            e.Graphics.DrawEllipse(Pens.Black, r);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Going through the setters unhooks both event handlers.
                GpsConnection = null;
                Map = null;
            }
            base.Dispose(disposing);
        }
    }
}
