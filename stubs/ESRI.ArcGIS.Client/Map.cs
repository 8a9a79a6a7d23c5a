// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client): the map control. Plain: it holds its
// layers (initializing each) and extent, converts between screen and map units from the extent and
// its size, and raises the extent events; it draws nothing.
using System;
using System.Windows;
using System.Windows.Controls;
using ESRI.ArcGIS.Client.Geometry;

namespace ESRI.ArcGIS.Client
{
    public class Map : Control
    {
        private LayerCollection _layers;
        private Envelope _extent;

        public Map()
        {
            Layers = new LayerCollection();
            MaximumResolution = double.PositiveInfinity;
        }

        public event EventHandler<ExtentEventArgs> ExtentChanging;
        public event EventHandler<ExtentEventArgs> ExtentChanged;

        public LayerCollection Layers
        {
            get { return _layers; }
            set
            {
                _layers = value ?? new LayerCollection();
                _layers.InitializeLayers();
                // A layer added to the map later is initialized too.
                _layers.CollectionChanged += (sender, e) =>
                {
                    foreach (Layer layer in e.NewItems ?? new Layer[0])
                        if (!layer.IsInitialized)
                            layer.Initialize();
                };
            }
        }

        public Envelope Extent
        {
            get { return _extent; }
            set
            {
                // The stub stores the extent exactly as given and raises ExtentChanging once, just
                // before ExtentChanged. The library's map fits the extent to the control's aspect
                // ratio and can raise ExtentChanging repeatedly while it animates.
                var old = _extent;
                var args = new ExtentEventArgs(old, value);
                var changing = ExtentChanging;
                if (changing != null)
                {
                    changing(this, args);
                }
                _extent = value;
                var changed = ExtentChanged;
                if (changed != null)
                {
                    changed(this, args);
                }
            }
        }

        /// <summary>
        /// Neither resolution limit is used anywhere in this stub, so zooming and setting Extent
        /// are not clamped. The library's map keeps its resolution within these bounds.
        /// </summary>
        public double MinimumResolution { get; set; }

        public double MaximumResolution { get; set; }

        /// <summary>Map units per pixel across the control's width; NaN before it has an extent and a size.</summary>
        public double Resolution
        {
            get
            {
                if (_extent == null || ActualWidth <= 0)
                {
                    return double.NaN;
                }
                return _extent.Width / ActualWidth;
            }
        }

        public SpatialReference SpatialReference
        {
            get { return _extent == null ? null : _extent.SpatialReference; }
        }

        public bool WrapAroundIsActive
        {
            // This is fixed at false in this stub, whereas the library's map reports true when
            // wrap-around is turned on and its layers support it.
            get { return false; }
        }

        /// <summary>Shows the geometry's extent: a point keeps the current extent's size around it.</summary>
        public void ZoomTo(Geometry.Geometry geometry)
        {
            if (geometry == null)
            {
                return;
            }

            var point = geometry as MapPoint;
            if (point != null)
            {
                PanTo(point);
                return;
            }

            Extent = geometry.Extent;
        }

        public void PanTo(MapPoint center)
        {
            if (center == null)
            {
                return;
            }

            if (_extent == null)
            {
                Extent = new Envelope(center.X, center.Y, center.X, center.Y) { SpatialReference = center.SpatialReference };
                return;
            }

            var halfWidth = _extent.Width / 2;
            var halfHeight = _extent.Height / 2;
            Extent = new Envelope(center.X - halfWidth, center.Y - halfHeight, center.X + halfWidth, center.Y + halfHeight)
            {
                SpatialReference = _extent.SpatialReference
            };
        }

        /// <summary>The map point under a screen point, or null before the map has an extent and a size.</summary>
        public MapPoint ScreenToMap(Point screenPoint)
        {
            if (_extent == null || ActualWidth <= 0 || ActualHeight <= 0)
            {
                return null;
            }

            var x = _extent.XMin + screenPoint.X / ActualWidth * _extent.Width;
            var y = _extent.YMax - screenPoint.Y / ActualHeight * _extent.Height;
            return new MapPoint(x, y) { SpatialReference = _extent.SpatialReference };
        }

        public Point MapToScreen(MapPoint mapPoint)
        {
            if (_extent == null || mapPoint == null || _extent.Width <= 0 || _extent.Height <= 0)
            {
                return new Point(double.NaN, double.NaN);
            }

            return new Point((mapPoint.X - _extent.XMin) / _extent.Width * ActualWidth,
                (_extent.YMax - mapPoint.Y) / _extent.Height * ActualHeight);
        }
    }

    public class ExtentEventArgs : EventArgs
    {
        public ExtentEventArgs(Envelope oldExtent, Envelope newExtent)
        {
            OldExtent = oldExtent;
            NewExtent = newExtent;
        }

        public Envelope OldExtent { get; private set; }

        public Envelope NewExtent { get; private set; }
    }

    public class GraphicMouseButtonEventArgs : EventArgs
    {
        public GraphicMouseButtonEventArgs(Graphic graphic, object originalSource)
        {
            Graphic = graphic;
            OriginalSource = originalSource;
        }

        public Graphic Graphic { get; private set; }

        public object OriginalSource { get; private set; }

        public bool Handled { get; set; }
    }
}
