/*
 * Keeps an attached geometry, a label text and a symbol for each feature part in three
 * dictionaries keyed by part key, and draws them on the map surface as one layer.
 * LoadAttachedGeometry fills the dictionaries from project storage for features of this layer that
 * carry a geometry attribute with the configured name, then marks the layer loaded. After that,
 * the DataTagChanged handler subscribed in the constructor adds, replaces or removes entries as
 * that attribute changes in storage. Each change raises DataChanged with the affected extent so
 * the map redraws that area. GetPartsNearTap hit-tests the stored geometries against a tapped
 * point, and Dispose unsubscribes from storage and releases the font and symbols.
 */
namespace SELVEREN.Aspect.Mobile.ArcGIS
{
    #region NameSpaces

    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;

    using ESRI.ArcGIS.Mobile;
    using ESRI.ArcGIS.Mobile.FeatureCaching;
    using ESRI.ArcGIS.Mobile.Geometries;

    using SELVEREN.Aspect.ArcGIS;
    using SELVEREN.Aspect.DataStorage;
    using SELVEREN.Aspect.Features;
    using SELVEREN.Aspect.Features.Attributes;
    using SELVEREN.Aspect.Projects;
    using SELVEREN.Common.Logging;

    using Point = ESRI.ArcGIS.Mobile.Geometries.Point;
    using TextAlignment = ESRI.ArcGIS.Mobile.TextAlignment;
    using Symbol = ESRI.ArcGIS.Mobile.FeatureCaching.Symbol;

    #endregion NameSpaces

    /// <summary>
    /// A map layer that draws the geometry attached to the features of a feature layer.
    /// </summary>
    public class AttachedGeometryLayer : MapLayerEx
    {
        #region Fields

        /// <summary>
        /// The feature layer
        /// </summary>
        private readonly FeatureLayer _featureLayer;
        /// <summary>
        /// The geometry
        /// </summary>
        private readonly Dictionary<Key, Geometry> _geometry = new Dictionary<Key, Geometry>();
        /// <summary>
        /// The geometry name
        /// </summary>
        private readonly string _geometryName;
        /// <summary>
        /// The labels
        /// </summary>
        private readonly Dictionary<Key, string> _labels = new Dictionary<Key, string>();
        /// <summary>
        /// The project storage
        /// </summary>
        private readonly ProjectStorage _projectStorage;
        /// <summary>
        /// The symbols
        /// </summary>
        private readonly Dictionary<Key, Symbol> _symbols = new Dictionary<Key, Symbol>();
        /// <summary>
        /// The label font
        /// </summary>
        private Font _labelFont;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="AttachedGeometryLayer" /> class.
        /// </summary>
        /// <param name="projectStorage">The project storage.</param>
        /// <param name="featureLayer">The feature layer.</param>
        /// <param name="geometryType">Type of the geometry.</param>
        /// <param name="geometryName">Name of the geometry.</param>
        /// <param name="labelFont">The label font.</param>
        /// <exception cref="System.ArgumentNullException">
        /// projectStorage
        /// or
        /// labelFont
        /// or
        /// featureLayer
        /// or
        /// geometryName
        /// </exception>
        public AttachedGeometryLayer(ProjectStorage projectStorage, FeatureLayer featureLayer, GeometryType geometryType, string geometryName, Font labelFont)
            : base(LayerHelper.GetLayerId(featureLayer.LayerKey, geometryName), geometryType, featureLayer.LayerKey)
        {
            if (projectStorage == null)
            {
                throw new ArgumentNullException("projectStorage");
            }
            if (labelFont == null)
            {
                throw new ArgumentNullException("labelFont");
            }
            if (featureLayer == null)
            {
                throw new ArgumentNullException("featureLayer");
            }
            // An empty geometry name is rejected as well as a null one, and both are reported as
            // ArgumentNullException.
            if (string.IsNullOrEmpty(geometryName))
            {
                throw new ArgumentNullException("geometryName");
            }

            _projectStorage = projectStorage;
            _featureLayer = featureLayer;
            _geometryName = geometryName;
            _labelFont = labelFont;
            // Storage edits reach this layer from construction on. Dispose removes this handler so
            // the storage no longer calls into a disposed layer.
            _projectStorage.DataTagChanged += OnDataTagChanged;
            // Display name joins the layer name and the geometry name with a space, e.g. "Pipes"
            // and "Outline" give "Pipes Outline".
            Name = LayerKey.LayerName + " " + geometryName;
        }

        #endregion Constructors

        #region Public Methods and Operators

        /// <summary>
        /// Gets the parts near tap.
        /// </summary>
        /// <param name="point">The point.</param>
        /// <param name="mapBufferDistance">The map buffer distance.</param>
        /// <returns>
        /// A <see cref="IList{T}" />
        /// </returns>
        public IList<KeyValuePair<Key, FeatureLayer>> GetPartsNearTap(Point point, double mapBufferDistance)
        {
            // Holds every part hit by the tap, each paired with the same feature layer. It stays
            // empty when nothing is hit, and on an exception the hits found so far are still
            // returned after logging.
            var result = new List<KeyValuePair<Key, FeatureLayer>>();

            try
            {
                // Each stored part is tested on its own, so overlapping parts can all be returned
                // for one tap.
                foreach (var item in _geometry)
                {
                    bool include;

                    if (item.Value != null)
                    {
                        if (item.Value is Polygon)
                        {
                            var polygon = item.Value as Polygon;
                            // An invalid polygon is skipped completely, including the
                            // nearest-vertex test below.
                            if (!polygon.Validate())
                            {
                                continue;
                            }

                            var shells = polygon.GetShells();
                            // A polygon with several shells is tested one shell at a time. A
                            // single-shell polygon is tested as a whole.
                            if (shells.Length > 1)
                            {
                                include = CheckMultiAreaPolygonForIntersection(shells, point);
                            }
                            else
                            {
                                include = polygon.Intersects(point);
                            }

                            if (include)
                            {
                                // The feature layer's selected part is cleared for every hit, so
                                // no single part stays selected after a tap.
                                _featureLayer.SelectedPart = null;
                                result.Add(new KeyValuePair<Key, FeatureLayer>(item.Key, _featureLayer));
                                continue;
                            }
                        }

                        // Parts that are not polygons, and polygons the point falls outside, get a
                        // vertex-distance test. GetNearestVertex writes the distance to the
                        // closest vertex into bufferDistance.
                        var nearestVertex = new Coordinate();
                        var shellNumber = 0;
                        var vertexNumber = 0;
                        var bufferDistance = 0.0;

                        item.Value.GetNearestVertex(
                            point, nearestVertex, ref shellNumber, ref vertexNumber, ref bufferDistance);
                        // The limit is inclusive: with a buffer of 5 map units, a vertex 3.2 away
                        // or exactly 5 away is a hit, and one 6 away is not.
                        include = bufferDistance <= mapBufferDistance;

                        if (include)
                        {
                            _featureLayer.SelectedPart = null;
                            result.Add(new KeyValuePair<Key, FeatureLayer>(item.Key, _featureLayer));
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.Error("Failed to find parts near tap");
                ErrorLogger.Error(exception.Message);
            }

            return result;
        }

        /// <summary>
        /// Loads the attached geometry.
        /// </summary>
        public void LoadAttachedGeometry()
        {
            // Every feature of this layer's key is read. Only those with the named geometry
            // attribute end up in the dictionaries.
            IList<SpatialFeature> features = _projectStorage.GetFeatureListByType(LayerKey);

            foreach (var feature in features)
            {
                GeometryAttribute attribute = _projectStorage.GetAttributeByName<GeometryAttribute>(feature.Key, _geometryName);
                if (attribute == null)
                {
                    continue;
                }

                Geometry geometry = attribute.Value;
                FeatureLabel label = _projectStorage.GetFeatureLabel(feature.Key);
                // A feature without a stored label gets empty text, which Draw treats as no label.
                string text = label != null ? label.Text : string.Empty;
                Symbol symbol = LayerFactory.GetAttachedGeometrySymbol(feature, _geometryName);
                // AddAttachedGeometry uses Dictionary.Add, so this expects an empty layer. A part
                // key that is already present raises ArgumentException.
                AddAttachedGeometry(feature.Key, geometry, symbol, text);
            }

            // Stored visibility settings override the layer's current values only when settings
            // exist for this layer id.
            LayerSettings settings = LayerSettings.GetSettings(_projectStorage, LayerId);
            if (settings != null)
            {
                Visible = settings.FeaturesVisible;
                ShowLabels = settings.LabelsVisible;
            }

            // Draw returns early until this flag is set, so nothing is drawn while the
            // dictionaries are being filled.
            Loaded = true;

            // A single DataChanged over the whole extent makes the map redraw everything just
            // loaded. It is raised only when the base layer reports an extent.
            if (FullExtent != null)
            {
                OnDataChanged(new DataChangedEventArgs(FullExtent));
            }
        }

        /// <summary>
        /// The update label.
        /// </summary>
        /// <param name="partKey">
        /// The part key.
        /// </param>
        /// <param name="label">
        /// The label.
        /// </param>
        public void UpdateLabel(Key partKey, string label)
        {
            // Only parts already known are updated. A label for an unknown key is ignored rather
            // than added.
            if (_labels.ContainsKey(partKey))
            {
                _labels[partKey] = label;
            }

            // The redraw is limited to this part's extent. No event is raised when the part is
            // unknown or its geometry is null.
            if (_geometry.ContainsKey(partKey))
            {
                Geometry geometry = _geometry[partKey];
                if (geometry != null)
                {
                    OnDataChanged(new DataChangedEventArgs(geometry.Extent));
                }
            }
        }

        #endregion Public Methods and Operators

        #region Methods

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="disposing">True to release both managed and unmanaged resources; false to release only unmanaged resources.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_projectStorage != null)
                {
                    // Detaching the handler stops storage events from reaching this layer after
                    // disposal.
                    _projectStorage.DataTagChanged -= OnDataTagChanged;
                }

                if (_labelFont != null)
                {
                    // The font passed to the constructor is disposed here, so the layer owns it
                    // and callers must not use it afterwards.
                    _labelFont.Dispose();
                    _labelFont = null;
                }

                if (_symbols != null)
                {
                    // Null symbols are skipped so that stored entries without a symbol do not
                    // throw.
                    foreach (var symbol in _symbols.Values.Where((symbol) => symbol != null))
                    {
                        symbol.Dispose();
                    }

                    _symbols.Clear();
                }

                if (_geometry != null)
                {
                    _geometry.Clear();
                }
            }

            // The base layer is disposed whether or not managed cleanup ran.
            base.Dispose(disposing);
        }

        /// <summary>
        /// Draws the layer on the map surface.
        /// </summary>
        /// <param name="mapSurface">The map surface to draw on.</param>
        protected override void Draw(MapSurface mapSurface)
        {
            // Nothing is drawn before LoadAttachedGeometry finishes, or while the layer is frozen
            // or drawing is disabled.
            if (!Loaded || Frozen || DisableDraw)
            {
                return;
            }

            if ((mapSurface == null) || (mapSurface.Map == null))
            {
                return;
            }

            // Cancellation is checked once before the loop. A drawing that has already started
            // finishes all parts.
            if (mapSurface.DrawingCanceled)
            {
                return;
            }

            foreach (var item in _geometry)
            {
                var key = item.Key;
                var geometry = item.Value;

                // Parts without geometry, or lying wholly outside the visible map extent, are
                // skipped to save drawing work.
                if (geometry == null || !geometry.Intersects(mapSurface.Map.Extent))
                {
                    continue;
                }

                // A part without a symbol is drawn neither as a shape nor as a label.
                var symbol = GetSymbol(key);
                if (symbol == null)
                {
                    continue;
                }

                symbol.Draw(mapSurface, geometry);

                var label = GetLabel(key);
                // A label needs both ShowLabels and non-empty text. It is drawn black and centred,
                // with Color.Empty as the background colour.
                if (ShowLabels && !string.IsNullOrEmpty(label))
                {
                    var labelPosition = GetLabelPosition(geometry);
                    mapSurface.DrawText(
                        label, _labelFont, Color.Black, Color.Empty, labelPosition, TextAlignment.MiddleCenter);
                }
            }
        }

        /// <summary>
        /// Gets the label position.
        /// </summary>
        /// <param name="geometry">The geometry.</param>
        /// <returns>
        /// Returns a <see cref="Coordinate" />
        /// </returns>
        private static Coordinate GetLabelPosition(Geometry geometry)
        {
            // The label goes at the centre of the bounding box, e.g. an extent from (0,0) to
            // (10,4) gives (5,2). For concave or ring shapes, this point may fall outside the
            // shape itself.
            return geometry.Extent.Center;
        }

        /// <summary>
        /// Adds the attached geometry.
        /// </summary>
        /// <param name="partKey">The part key.</param>
        /// <param name="geometry">The geometry.</param>
        /// <param name="symbol">The symbol.</param>
        /// <param name="label">The label.</param>
        /// <returns>
        /// An <see cref="Envelope" />
        /// </returns>
        private Envelope AddAttachedGeometry(Key partKey, Geometry geometry, Symbol symbol, string label)
        {
            // The three dictionaries stay parallel: each part key gets one entry in all of them.
            // Dictionary.Add throws on a duplicate key before anything later is stored.
            _geometry.Add(partKey, geometry);
            _labels.Add(partKey, label);
            _symbols.Add(partKey, symbol);

            // A null geometry is still recorded with its label and symbol, but it adds nothing to
            // the layer extent. Returning null means callers raise no DataChanged for it.
            if (geometry != null)
            {
                AddToExtent(geometry);

                return geometry.Extent;
            }

            return null;
        }

        /// <summary>
        /// Checks the multi area polygon for intersection.
        /// </summary>
        /// <param name="shells">The shells.</param>
        /// <param name="point">The point.</param>
        /// <returns>
        /// Returns true/false
        /// </returns>
        private bool CheckMultiAreaPolygonForIntersection(IEnumerable<CoordinateCollection> shells, Point point)
        {
            try
            {
                // Each shell is wrapped as a standalone polygon, so a point inside any one area
                // counts as a hit, e.g. either of two separate islands.
                IEnumerable<Polygon> shapes = shells.Select((shell) => new Polygon(shell));

                // Any builds the polygons lazily and stops at the first shell that contains the
                // point.
                if (shapes.Any((shape) => shape.Intersects(point)))
                {
                    return true;
                }
            }
            catch (Exception)
            {
                // Any failure while building or testing a shell is treated as a miss, not an
                // error.
                return false;
            }

            return false;
        }

        /// <summary>
        /// Gets the label.
        /// </summary>
        /// <param name="partKey">The part key.</param>
        /// <returns>
        /// A <see cref="string" />
        /// </returns>
        private string GetLabel(Key partKey)
        {
            // An unknown key gives empty text, which Draw treats as no label.
            if (!_labels.ContainsKey(partKey))
            {
                return string.Empty;
            }

            return _labels[partKey];
        }

        /// <summary>
        /// Gets the symbol.
        /// </summary>
        /// <param name="partKey">The part key.</param>
        /// <returns>
        /// An <see cref="Symbol" />
        /// </returns>
        private Symbol GetSymbol(Key partKey)
        {
            // An unknown key gives null, and Draw then skips the part.
            if (!_symbols.ContainsKey(partKey))
            {
                return null;
            }

            return _symbols[partKey];
        }

        /// <summary>
        /// Called when [data tag changed].
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="DataTagChangedEventArgs" /> instance containing the event data.</param>
        private void OnDataTagChanged(object sender, DataTagChangedEventArgs e)
        {
            // Events without an attribute carry nothing this layer can use.
            if (e == null || e.FeatureAttribute == null)
            {
                return;
            }

            // Only changes to this layer's features and to this layer's geometry name are
            // relevant. Other attached-geometry layers on the same feature layer handle their own
            // names.
            if (e.LayerKey != LayerKey || e.FeatureAttribute.Name != _geometryName)
            {
                return;
            }

            // An attribute with the right name but a different type is ignored.
            GeometryAttribute attribute = e.FeatureAttribute as GeometryAttribute;
            if (attribute == null)
            {
                return;
            }

            Envelope changeExtent = null;

            switch (e.DataChangeType)
            {
                case DataChangeType.Add:
                    // The feature is looked up by part key. If storage has no such feature,
                    // nothing is added and no redraw happens.
                    SpatialFeature feature = _projectStorage.GetFeature(e.FeatureAttribute.PartKey);
                    if (feature != null)
                    {
                        FeatureLabel featureLabel = _projectStorage.GetFeatureLabel(feature.Key);
                        string label = featureLabel != null ? featureLabel.Text : string.Empty;
                        Symbol symbol = LayerFactory.GetAttachedGeometrySymbol(feature, _geometryName);
                        // Label and symbol are resolved the same way LoadAttachedGeometry resolves
                        // them, so added parts look like loaded ones.
                        changeExtent = AddAttachedGeometry(feature.Key, attribute.Value, symbol, label);
                    }

                    break;

                case DataChangeType.Modify:
                    // Only the geometry is replaced. The stored label and symbol stay as they
                    // were.
                    changeExtent = UpdateAttachedGeometry(e.FeatureAttribute.PartKey, attribute.Value);
                    break;

                case DataChangeType.Delete:
                    // The returned extent is where the part used to be, so the map can clear that
                    // area.
                    changeExtent = RemoveAttachedGeometry(e.FeatureAttribute.PartKey);
                    break;
            }

            // A null extent means nothing visible changed, so no redraw is requested.
            if (changeExtent != null)
            {
                OnDataChanged(new DataChangedEventArgs(changeExtent));
            }
        }

        /// <summary>
        /// Removes the attached geometry.
        /// </summary>
        /// <param name="partKey">The part key.</param>
        /// <returns>
        /// An <see cref="Envelope" />
        /// </returns>
        private Envelope RemoveAttachedGeometry(Key partKey)
        {
            // This stays null when the key is unknown or its geometry was null, and then no redraw
            // follows.
            Envelope featureExtent = null;

            if (_geometry.ContainsKey(partKey))
            {
                Geometry geometry = _geometry[partKey];
                if (geometry != null)
                {
                    // The layer extent is recalculated while the removed part's entry is still in
                    // the dictionary.
                    RemoveFromExtent(geometry, _geometry.Values);
                    featureExtent = geometry.Extent;
                }

                _geometry.Remove(partKey);
            }

            // Label and symbol entries are removed separately, so a key missing from one
            // dictionary does not stop cleanup of the others.
            if (_labels.ContainsKey(partKey))
            {
                _labels.Remove(partKey);
            }

            if (_symbols.ContainsKey(partKey))
            {
                _symbols.Remove(partKey);
            }

            return featureExtent;
        }

        /// <summary>
        /// Updates the attached geometry.
        /// </summary>
        /// <param name="partKey">The part key.</param>
        /// <param name="geometry">The geometry.</param>
        /// <returns>
        /// An <see cref="Envelope"/>.
        /// </returns>
        private Envelope UpdateAttachedGeometry(Key partKey, Geometry geometry)
        {
            // An unknown key returns null without adding anything, so a modification to a part
            // that was never loaded is dropped.
            Envelope updatedExtent = null;

            if (_geometry.ContainsKey(partKey))
            {
                Geometry currentGeometry = _geometry[partKey];
                if (currentGeometry != null)
                {
                    // The old extent is taken before the geometry is replaced, so the redraw also
                    // clears where the part used to be.
                    updatedExtent = currentGeometry.Extent;
                    RemoveFromExtent(currentGeometry, _geometry.Values);
                }

                // Null is allowed here. The part keeps its key, label and symbol but is no longer
                // drawn or hit-tested.
                _geometry[partKey] = geometry;

                if (geometry != null)
                {
                    AddToExtent(geometry);
                    if (updatedExtent == null)
                    {
                        updatedExtent = geometry.Extent;
                    }
                    else
                    {
                        // The old and new extents are combined so a single redraw covers both,
                        // e.g. (0,0)-(2,2) and (5,5)-(6,6) give (0,0)-(6,6).
                        updatedExtent.Union(geometry.Extent);
                    }
                }
            }

            return updatedExtent;
        }

        #endregion Methods
    }
}
