/*
 * Builds edit objects for project graphics on map layers, passing each one the shared project
 * storage along with the layer and graphic it concerns. Several factory methods change the map
 * before the edit exists: they remove the drawn graphic, replace it, or add its ring to a parent
 * polygon. For a new feature, the drawn geometry is converted to the mobile SDK type, checked
 * against the catalog type's geometry type and the vertex rules, and turned into a project part
 * with attributes and a numbered label. If the target layer has no graphics, symbol settings are
 * also written to storage. The per-layer counter used for label numbers lasts as long as this
 * provider instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ESRI.ArcGIS.Client;
using ESRI.ArcGIS.Client.Geometry;
using SELVEREN.Common.Logging;
using GeometryExtensions = SELVEREN.Aspect.ArcGIS.GeometryExtensions;
using SELVEREN.Aspect.ArcGIS;
using GeometryType = ESRI.ArcGIS.Mobile.Geometries.GeometryType;
using Polygon = ESRI.ArcGIS.Client.Geometry.Polygon;
using ESRI.ArcGIS.Mobile.Geometries;
using Point=ESRI.ArcGIS.Mobile.Geometries.Point;
using Geometry = ESRI.ArcGIS.Mobile.Geometries.Geometry;
using Polyline = ESRI.ArcGIS.Mobile.Geometries.Polyline;
using Feature = SELVEREN.Aspect.Features.Feature<SELVEREN.Aspect.Features.Catalog.CatalogFeatureType>;
using System.Reactive.Linq;
using ReactiveUI;

namespace SELVEREN.Aspect.Desktop.ArcGIS.Editing
{
    /// <summary>
    /// This class provides all edits related to our project graphics.
    /// </summary>
    public class EditProvider
    {
        /// <summary>
        /// The maximum number of vertices that can be stored for a single Geometry.
        /// </summary>
        private const int MaxVerticeLimit = 475;
        /// <summary>
        /// Used only to look up catalog symbol settings for a layer key when a layer's symbology
        /// has to be stored.
        /// </summary>
        private readonly SELVEREN.Aspect.Features.Catalog.CatalogManager _catalogManager;
        /// <summary>
        /// Counts new features per layer id for the life of this provider and is never reset, so
        /// label numbers keep rising across calls.
        /// </summary>
        private readonly Dictionary<string, int> _partTypeAddCount;
        /// <summary>
        /// Supplies new project parts and data-tag attributes; it is built from the same storage
        /// and catalog manager as this provider.
        /// </summary>
        private readonly SELVEREN.Aspect.Features.Catalog.CatalogScrubber _scrubber;
        private readonly SELVEREN.Aspect.Projects.IProjectStorage _storage;

        /// <summary>
        /// Both arguments are required; a null for either throws ArgumentNullException before any
        /// field is set.
        /// </summary>
        public EditProvider(SELVEREN.Aspect.Projects.IProjectStorage storage, SELVEREN.Aspect.Features.Catalog.CatalogManager catalogManager)
        {
            if (storage == null)
            {
                throw new ArgumentNullException("storage");
            }

            if (catalogManager == null)
            {
                throw new ArgumentNullException("catalogManager");
            }

            _storage = storage;
            _catalogManager = catalogManager;
            _scrubber = new SELVEREN.Aspect.Features.Catalog.CatalogScrubber(storage, catalogManager);
            _partTypeAddCount = new Dictionary<string, int>();
        }

        /// <summary>
        /// The original graphic is removed from the layer here, not by the returned edit. Its
        /// replacement always has the polygon type and the name "Coverage", whatever the source
        /// geometry is, and it copies the geometry, symbol, selection state and map tip.
        /// </summary>
        public AddAttachedGeometryEdit GetAddAttachedGeometryEdit(AttachedGeometryLayer parentLayer, Graphic graphic, SELVEREN.Aspect.Features.SpatialFeature feature)
        {
            parentLayer.RemoveGraphic(graphic);

            var newGraphic = new AttachedGeometryGraphic(feature, graphic.Geometry, GeometryType.Polygon, "Coverage", parentLayer.ID)
            {
                Symbol = graphic.Symbol,
                Geometry = graphic.Geometry,
                Selected = graphic.Selected,
                MapTip = graphic.MapTip
            };

            return new AddAttachedGeometryEdit(_storage, parentLayer, newGraphic);
        }

        public AttachedGeometrySymbologyEdit GetAttachedGeometrySymbologyEdit(AttachedGeometryGraphic graphic, SELVEREN.Aspect.Symbology.SymbolSettings oldSymbolSettings, SELVEREN.Aspect.Symbology.SymbolSettings newSymbolSettings)
        {
            return new AttachedGeometrySymbologyEdit(_storage, graphic, oldSymbolSettings, newSymbolSettings);
        }

        /// <summary>
        /// Wraps the graphic as it stands; this method itself changes nothing on the layer or in
        /// storage.
        /// </summary>
        public GeometryEdit GetGeometryEdit(LabeledLayer layer, FeatureOwnedGraphic graphic)
        {
            return new GeometryEdit(_storage, graphic, layer);
        }

        /// <summary>
        /// Instead of "A" overlapping "B" we will create a new multipart polygon that will contain the 2 separate polygons of "A" and "B"
        /// </summary>
        /// <param name="parentLayer">the parentLayer containing the parent graphic</param>
        /// <param name="parentGraphic">the parent graphic that we are adding to</param>
        /// <param name="addingGraphic">the graphic we are adding to the parent to create a multipart polygon</param>
        public GeometryEdit GetGeometryEditForMultiPolygonAreaAdd(LabeledLayer parentLayer, FeatureOwnedGraphic parentGraphic, Graphic addingGraphic)
        {
            // Both graphics must hold client polygons; otherwise an EditException is thrown before
            // anything is changed.
            Polygon addingPolygon = addingGraphic.Geometry as Polygon;
            if (addingPolygon == null)
            {
                throw new EditException("The geometry must be a polygon.");
            }

            if (parentGraphic.Geometry as Polygon == null)
            {
                throw new EditException("The polygon being added to is null.");
            }

            ESRI.ArcGIS.Mobile.Geometries.Polygon newPolygon = GeometryBridge.ToMobileSdk(addingPolygon);
            // Only ring 0 of the converted adding polygon is taken, so any further rings it has
            // are not carried into the parent.
            CoordinateCollection addingRingCoordinates = newPolygon.GetPart(0);
            ESRI.ArcGIS.Client.Geometry.PointCollection addingPointCollection = GeometryBridge.GetPointCollection(addingRingCoordinates);
            var parentPolygon = parentGraphic.Geometry as Polygon;
            // The parent polygon is changed in place before the edit is built, so the returned
            // edit wraps a graphic that already has the extra ring.
            parentPolygon.Rings.Add(addingPointCollection);
            
            // The adding graphic leaves the layer because its ring now belongs to the parent,
            // which would otherwise draw it twice.
            parentLayer.RemoveGraphic(addingGraphic);

            return new GeometryEdit(_storage, parentGraphic, parentLayer);
        }
        public LabelColorEdit GetLabelColorEdit(LabelGraphic labelGraphic, Color color)
        {
            return new LabelColorEdit(_storage, labelGraphic, color);
        }

        public LabelMoveEdit GetLabelMoveEdit(LabelGraphic graphic)
        {
            return new LabelMoveEdit(_storage, graphic.ParentLayer, graphic);
        }

        /// <summary>
        /// Only parentLayer, graphic, currentFeatureType and the graphic's geometry are
        /// null-checked; the two attribute lists are passed straight to the scrubber. Any
        /// validation failure throws before the graphic is removed or the counter is changed.
        /// </summary>
        public AddFeatureEdit GetNewFeatureEdit(SpatialFeatureLayer parentLayer, Graphic graphic, SELVEREN.Aspect.Features.Catalog.CatalogFeatureType currentFeatureType, IList<SELVEREN.Aspect.Features.Catalog.InFieldAttribute> currentPartTypeAdditionalInfoFields, IList<SELVEREN.Aspect.Features.Catalog.CatalogAttributeValue> selectedPartCategoryValues)
        {
            if (parentLayer == null)
            {
                throw new ArgumentNullException("parentLayer");
            }

            if (graphic == null)
            {
                throw new ArgumentNullException("graphic");
            }

            if (currentFeatureType == null)
            {
                throw new ArgumentNullException("currentFeatureType");
            }

            if (graphic.Geometry == null)
            {
                throw new EditException("The new geometry cannot be null.");
            }

            // The checks that follow run on the mobile SDK geometry, so their type tests use
            // mobile Point, Polyline and Polygon.
            Geometry geometry = GeometryBridge.ToMobileSdk(graphic.Geometry);

            ValidateGeometryType(geometry, currentFeatureType.GeometryType);
            ValidateVertices(geometry);

            // The scrubber creates the part for the catalog type, and the validated geometry is
            // attached to it before the label and attributes are built.
            SELVEREN.Aspect.Features.SpatialFeature projectPart = _scrubber.GetProjectPart(currentFeatureType);
            projectPart.Geometry = geometry;

            //References to the graphic we were using were removed
            parentLayer.RemoveGraphic(graphic);

            // Attributes keep this order: tags for the selected category values, then tags for the
            // additional info fields, then a multi-line standard "Comments" attribute that is
            // always appended.
            var attributes = new List<SELVEREN.Aspect.Features.Attributes.FeatureAttribute>();
            attributes.AddRange(_scrubber.GetDataTags(selectedPartCategoryValues));
            attributes.AddRange(_scrubber.GetDataTags(currentPartTypeAdditionalInfoFields));
            SELVEREN.Aspect.Features.Attributes.StringAttribute commentsAttribute = new SELVEREN.Aspect.Features.Attributes.StringAttribute("Comments") { AttributeType = SELVEREN.Aspect.Features.Attributes.AttributeType.Standard, IsMultiLine = true };
            attributes.Add(commentsAttribute);

            // The counter key is the layer id derived from the feature type's LayerKey, so
            // numbering is per layer id rather than per call site.
            string partId =
                SELVEREN.Aspect.ArcGIS.LayerHelper.GetLayerId(projectPart.FeatureType.LayerKey);

            // Example: the first add for layer id "L" stores 1; a second add raises it to 2.
            if (_partTypeAddCount.ContainsKey(partId))
            {
                _partTypeAddCount[partId]++;
            }
            else
            {
                _partTypeAddCount.Add(partId, 1);
            }

            // The label reads type name plus counter, for example "Pipe 3" for the third Pipe add.
            // Its position is computed from the original client geometry and then converted to the
            // mobile SDK type.
            var label = new SELVEREN.Aspect.Features.FeatureLabel()
            {
                Text = projectPart.FeatureType.Name + " " + _partTypeAddCount[partId],
                Location = SELVEREN.Aspect.ArcGIS.GeometryBridge.ToMobileSdk(LabelGraphic.GetLabelPosition(graphic.Geometry))
            };

            // Symbol settings are made sure of before the edit is created, so the edit is built
            // against a layer type that has them stored.
            ValidateLayerSymbology(parentLayer, projectPart);

            return new AddFeatureEdit(_storage, parentLayer, projectPart, label, attributes);
        }

        public RemoveAttachedGeometryEdit GetRemoveAttachedGeometryEdit(AttachedGeometryLayer layer, AttachedGeometryGraphic graphic)
        {
            return new RemoveAttachedGeometryEdit(_storage, layer, graphic);
        }

        public RemoveFeatureEdit GetRemoveFeatureEdit(SpatialFeatureLayer layer, SpatialFeatureGraphic graphic)
        {
            return new RemoveFeatureEdit(_storage, layer, graphic);
        }

        /// <summary>
        /// Only Point, Polyline and Polygon are checked; any other GeometryType value passes with
        /// no test.
        /// </summary>
        private static void ValidateGeometryType(Geometry geometry, GeometryType geometryType)
        {
            switch (geometryType)
            {
                case GeometryType.Point:
                    if (geometry as Point == null)
                    {
                        throw new EditException("The geometry type must be a point.");
                    }
                    break;

                case GeometryType.Polyline:
                    if (geometry as Polyline == null)
                    {
                        throw new EditException("The geometry type must be a line.");
                    }
                    break;

                case GeometryType.Polygon:
                    if (geometry as ESRI.ArcGIS.Mobile.Geometries.Polygon == null)
                    {
                        throw new EditException("The geometry type must be a polygon.");
                    }
                    break;
            }
        }

        /// <summary>
        /// Points pass at once. Lines and polygons need at least one part, a total vertex count
        /// from 1 to MaxVerticeLimit, and no short part. Lines also must have no duplicate
        /// coordinates, and polygons must have closed rings. Any other geometry type passes
        /// unchecked.
        /// </summary>
        private static void ValidateVertices(Geometry geometry)
        {
            if(geometry as Point != null)
            {
                return;
            }
            
            Polyline line = geometry as Polyline;
            if (line != null)
            {
                // A list made up only of empty parts gets past this test and is caught by the
                // zero-vertex check below.
                if (line.Parts.Count == 0)
                {
                    throw new EditException("The line has no paths.");
                }

                // The limit applies to the sum over all parts. Example: two paths of 300 and 200
                // vertices give 500, which exceeds 475 and is rejected even though each path alone
                // would fit.
                int verticeCount = line.Parts.Sum(pc => pc.Count);
                if (verticeCount == 0)
                {
                    throw new EditException("The line has no vertices.");
                }

                if (verticeCount > MaxVerticeLimit)
                {
                    throw new EditException(string.Format("The vertex count exceeds the maximum of ({0})", MaxVerticeLimit));
                }

                if (line.HasShortedPart())
                {
                    throw new EditException("The line has a section with too few coordinates.");
                }

                if (line.HasPartWithDuplicates())
                {
                    throw new EditException("A line has duplicate coordinates.");
                }
            }

            ESRI.ArcGIS.Mobile.Geometries.Polygon polygon = geometry as ESRI.ArcGIS.Mobile.Geometries.Polygon;
            if (polygon != null)
            {
                if (polygon.Parts.Count == 0)
                {
                    throw new EditException("The polygon has no rings.");
                }

                // Counted across all rings, as for lines, so many small rings can still go over
                // the limit together.
                int verticeCount = polygon.Parts.Sum(pc => pc.Count);
                if (verticeCount == 0)
                {
                    throw new EditException("The polygon does not have enough verticess.");
                }

                if (verticeCount > MaxVerticeLimit)
                {
                    throw new EditException(string.Format("The vertex count exceeds the maximum of ({0})", MaxVerticeLimit));
                }

                if (polygon.HasShortedPart())
                {
                    throw new EditException("The polygon has a ring with too few coordinates.");
                }

                if (polygon.HasOpenRing())
                {
                    throw new EditException("The polygon has an unclosed ring.");
                }
            }
        }

        /// <summary>
        /// A null type returns silently. If settings are found, they are added to storage, the type
        /// is pointed at their key, and the type is saved. If none are found, only an error is
        /// logged and the type stays unchanged.
        /// </summary>
        private void UpdateProjectSymbolSettingsForLayer(SELVEREN.Aspect.Features.SpatialFeatureType featureType)
        {
            if (featureType == null) return;

            SELVEREN.Aspect.Symbology.SymbolSettings symbolSettings =
                LayerFactory.GetSymbolSettingsForCatalog(featureType.LayerKey, _catalogManager);

            if (symbolSettings != null)
            {
                _storage.Add(symbolSettings);
                featureType.SymbolSettingsKey = symbolSettings.Key;
                featureType.Save(_storage);
            }
            else
            {
                ErrorLogger.Error("Failed to find symbol settings for " + featureType.Name);
            }
        }

        /// <summary>
        /// Runs only when the layer has no graphics. If storage has no type for the layer key, the
        /// feature's own type gets settings. If a stored type exists but its SymbolSettingsKey is
        /// Key.Empty, that stored type gets them. A stored type that already has a key is left as
        /// is.
        /// </summary>
        private void ValidateLayerSymbology(SpatialFeatureLayer layer, SELVEREN.Aspect.Features.SpatialFeature feature)
        {
            //make sure the layer exists in the project before adding the graphic
            if (layer.AllGraphics.Count == 0)
            {
                // The stored type, not the feature's in-memory type, is the one updated in the
                // Key.Empty branch below.
                SELVEREN.Aspect.Features.SpatialFeatureType featureType = _storage.GetFeatureLayer(feature.FeatureType.LayerKey);
                if (featureType == null)
                {
                    UpdateProjectSymbolSettingsForLayer(feature.FeatureType);
                }
                else
                {
                    ErrorLogger.Debug(
                        "This part type already existed (could happen if the part type was deleted and then re-added to map)");
                    if (featureType.SymbolSettingsKey == SELVEREN.Aspect.DataStorage.Key.Empty)
                    {
                        ErrorLogger.Warn("This part type already existed but didn't have symbol settings (I don't think this happens, but if it does we should still be ok)");
                        UpdateProjectSymbolSettingsForLayer(featureType);
                    }
                }
            }
        }
    }
}
