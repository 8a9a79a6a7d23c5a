// Stand-in for the ArcGIS API for WPF (ESRI.ArcGIS.Client): layers and the layer collection of the
// map. Plain: layers hold their settings and graphics and raise their events; nothing is drawn and
// no tile is fetched.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using ESRI.ArcGIS.Client.Geometry;

namespace ESRI.ArcGIS.Client
{
    public abstract class Layer : INotifyPropertyChanged
    {
        private string _id;
        private bool _visible = true;
        private double _opacity = 1.0;
        private bool _isInitialized;

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<EventArgs> Initialized;
        public event EventHandler<EventArgs> InitializationFailed;

        public string ID
        {
            get { return _id; }
            set { _id = value; OnPropertyChanged("ID"); }
        }

        public string DisplayName { get; set; }

        public bool Visible
        {
            get { return _visible; }
            set { _visible = value; OnPropertyChanged("Visible"); }
        }

        public double Opacity
        {
            get { return _opacity; }
            set { _opacity = value; OnPropertyChanged("Opacity"); }
        }

        public double MinimumResolution { get; set; }

        public double MaximumResolution { get; set; } = double.PositiveInfinity;

        public Exception InitializationFailure { get; protected set; }

        public bool IsInitialized
        {
            get { return _isInitialized; }
            protected set { _isInitialized = value; OnPropertyChanged("IsInitialized"); }
        }

        public virtual SpatialReference SpatialReference { get; protected set; }

        public virtual Envelope FullExtent { get; protected set; }

        /// <summary>Marks the layer initialized and raises Initialized; a layer that failed raises InitializationFailed.</summary>
        public virtual void Initialize()
        {
            // This runs synchronously and fetches nothing. In the library, a layer that reads a
            // service initializes asynchronously and raises Initialized or InitializationFailed
            // once that request returns.
            if (InitializationFailure != null)
            {
                var failed = InitializationFailed;
                if (failed != null)
                {
                    failed(this, EventArgs.Empty);
                }
                return;
            }

            IsInitialized = true;
            var handler = Initialized;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// The body is empty in this stub, so nothing is redrawn or requested again; in the
        /// library, Refresh makes the layer redraw and reload its content.
        /// </summary>
        public virtual void Refresh()
        {
        }

        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }

    public class LayerCollection : ObservableCollection<Layer>
    {
        public delegate void LayersInitializedHandler(object sender, EventArgs args);

        public event LayersInitializedHandler LayersInitialized;

        public LayerCollection()
        {
        }

        public LayerCollection(IEnumerable<Layer> layers) : base(layers)
        {
        }

        public Layer this[string id]
        {
            get { return this.FirstOrDefault(l => l.ID == id); }
        }

        /// <summary>The union of the full extents of the layers that have one, or null.</summary>
        public Envelope GetFullExtent()
        {
            Envelope result = null;
            foreach (var layer in this)
            {
                var extent = layer.FullExtent;
                if (extent != null)
                {
                    result = result == null ? extent : result.Union(extent);
                }
            }
            return result;
        }

        /// <summary>Initializes every layer not yet initialized, then raises LayersInitialized.</summary>
        public void InitializeLayers()
        {
            foreach (var layer in this.ToList())
            {
                if (!layer.IsInitialized)
                {
                    layer.Initialize();
                }
            }

            var handler = LayersInitialized;
            if (handler != null)
            {
                handler(this, EventArgs.Empty);
            }
        }
    }

    public class GraphicCollection : ObservableCollection<Graphic>
    {
        public GraphicCollection()
        {
        }

        public GraphicCollection(IEnumerable<Graphic> graphics) : base(graphics)
        {
        }
    }

    public class GraphicsLayer : Layer
    {
        private GraphicCollection _graphics;

        public GraphicsLayer()
        {
            Graphics = new GraphicCollection();
        }

        public delegate void MouseButtonEventHandler(object sender, GraphicMouseButtonEventArgs e);

        /// <summary>
        /// The stub declares these four events but never raises them. The library's graphics layer
        /// raises them when a mouse button goes down or up over one of its graphics.
        /// </summary>
        public event MouseButtonEventHandler MouseLeftButtonDown;
        public event MouseButtonEventHandler MouseLeftButtonUp;
        public event MouseButtonEventHandler MouseRightButtonDown;
        public event MouseButtonEventHandler MouseRightButtonUp;

        public GraphicCollection Graphics
        {
            get { return _graphics; }
            set
            {
                if (_graphics != null)
                {
                    _graphics.CollectionChanged -= OnGraphicsChanged;
                }
                _graphics = value ?? new GraphicCollection();
                _graphics.CollectionChanged += OnGraphicsChanged;
                foreach (var graphic in _graphics)
                {
                    graphic.PropertyChanged -= OnGraphicPropertyChanged;
                    graphic.PropertyChanged += OnGraphicPropertyChanged;
                }
                OnPropertyChanged("Graphics");
            }
        }

        public IEnumerable<Graphic> SelectedGraphics
        {
            get { return Graphics.Where(g => g.Selected); }
        }

        public int SelectionCount
        {
            get { return Graphics.Count(g => g.Selected); }
        }

        /// <summary>The union of the extents of the layer's graphics, or null when none has a geometry.</summary>
        public override Envelope FullExtent
        {
            get
            {
                Envelope result = null;
                foreach (var graphic in Graphics)
                {
                    var extent = graphic.Geometry == null ? null : graphic.Geometry.Extent;
                    if (extent != null)
                    {
                        result = result == null ? extent : result.Union(extent);
                    }
                }
                return result;
            }
            protected set { }
        }

        public void ClearGraphics()
        {
            Graphics.Clear();
        }

        public void ClearSelection()
        {
            foreach (var graphic in Graphics)
            {
                graphic.UnSelect();
            }
        }

        public override void Initialize()
        {
            base.Initialize();
        }

        private void OnGraphicsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            foreach (Graphic graphic in e.OldItems ?? new Graphic[0])
                graphic.PropertyChanged -= OnGraphicPropertyChanged;
            foreach (Graphic graphic in e.NewItems ?? new Graphic[0])
            {
                graphic.PropertyChanged -= OnGraphicPropertyChanged;
                graphic.PropertyChanged += OnGraphicPropertyChanged;
            }
            OnPropertyChanged("FullExtent");
        }

        /// <summary>A graphic of the layer selected or unselected changes the layer's selection.</summary>
        private void OnGraphicPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Selected")
            {
                OnPropertyChanged("SelectedGraphics");
                OnPropertyChanged("SelectionCount");
            }
        }
    }

    public class Lod
    {
        public double Resolution { get; set; }
    }

    public class TileInfo
    {
        public TileInfo()
        {
            Lods = new Lod[0];
        }

        public Lod[] Lods { get; set; }

        public int Width { get; set; }

        public int Height { get; set; }

        public MapPoint Origin { get; set; }

        public SpatialReference SpatialReference { get; set; }
    }

    public abstract class TiledLayer : Layer
    {
        public TileInfo TileInfo { get; set; }
    }

    public abstract class TiledMapServiceLayer : TiledLayer
    {
        public abstract string GetTileUrl(int level, int row, int col);
    }

    /// <summary>A cached map service: tiles are read from {Url}/tile/{level}/{row}/{col}.</summary>
    public class ArcGISTiledMapServiceLayer : TiledMapServiceLayer
    {
        public string Url { get; set; }

        public string Token { get; set; }

        public override string GetTileUrl(int level, int row, int col)
        {
            // The Token property is ignored here, so the tile URL never carries it; the library's
            // tiled layer adds the token to its tile requests when one is set.
            return string.Format("{0}/tile/{1}/{2}/{3}", Url, level, row, col);
        }
    }
}
