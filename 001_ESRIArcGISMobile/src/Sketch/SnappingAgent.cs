/*
 * Snaps a coordinate to the nearest vertex or edge of features in one map layer backed by a
 * feature layer. The constructor accepts only such layers and starts with SnappingType None, so
 * the agent does nothing until a type is set and Active is true. Snap queries features in an
 * envelope around the coordinate. For each feature it tries a vertex snap, then an edge snap, and
 * moves the caller's coordinate in place on a hit. Each hit is recorded in the result. Subclasses
 * can add reader columns and react to each hit through the two virtual hooks.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.MobileServices;
using ESRI.ArcGIS.Mobile.Properties;

namespace ESRI.ArcGIS.Mobile.Sketch
{
    public class SnappingAgent
    {
        private string m_name;
        private bool m_active;
        private SnappingType m_snappingType;
        private MapLayer m_Layer;

        /// <summary>
        /// Rejects a null layer, a layer that is not an IDataSourceMapLayer, and one whose data
        /// layer is not a FeatureLayer. Active starts false because of the bool field default.
        /// </summary>
        public SnappingAgent(MapLayer mapLayer)
        {
            if (mapLayer == null)
            {
                throw new ArgumentNullException("mapLayer");
            }

            IDataSourceMapLayer dsl = mapLayer as IDataSourceMapLayer;
            if (dsl == null)
            {
                throw new ArgumentException(Resources.ArgumentException_InvalidMapLayerType);
            }

            if (!(dsl.Layer is FeatureLayer))
            {
                throw new ArgumentException(Resources.ArgumentException_InvalidMapLayerType);
            }

            MapLayer = mapLayer;
            Name = mapLayer.Name;

            SnappingType = SnappingType.None;
        }

        //
        // public Properties
        //

        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        public bool Active
        {
            get { return m_active; }
            set { m_active = value; }
        }

        public SnappingType SnappingType
        {
            get { return m_snappingType; }
            set { m_snappingType = value; }
        }

        public MapLayer MapLayer
        {
            get { return m_Layer; }
            private set { m_Layer = value; }
        }           

        #region obsolete

        [Obsolete("Use SnappingResult Snap(Envelope envelope, Coordinate coordinate, double tolerance)")]
        public bool Snap(Envelope envelope, Coordinate coordinate, double toleranceInMapUnit, SnappingResult result)
        {
            if (result != null)
            {
                result.Reset();
            }

            SnappingResult r = Snap(coordinate, true, toleranceInMapUnit, SnapToleranceUnits.MapUnits);
            if (r == null)
            {
                return false;
            }
            if (result != null)
            {
                result.Clone(r);
            }
            return true;
        }
        #endregion

        /// <summary>
        /// Columns added by an override come first; the id and geometry columns are appended
        /// afterward only if they are missing.
        /// </summary>
        protected virtual void GetAddtionalFeatureDataReaderColumns(IList<string> columns)
        {
        }

        /// <summary>
        /// Called once per hit while the reader is still on the matching row, so an override can
        /// read its extra columns.
        /// </summary>
        protected virtual void SnapFound(FeatureDataReader reader, FeatureSnappingResult featureSnappingResult)
        {            
        }

        /// <summary>
        /// Returns null when the agent is inactive, the type is None, the layer is hidden, or the
        /// map is missing or not initialized. Otherwise it returns null when no feature lies within
        /// tolerance, and a result with at least one hit when one does.
        /// </summary>
        public SnappingResult Snap(Coordinate coordinate, bool singleHit, double tolerance, SnapToleranceUnits toleranceUnits)
        {
            if (coordinate == null)
            {
                throw new ArgumentNullException("coordinate");
            }

            if (!Active || SnappingType == SnappingType.None)
            {
                return null;
            }

            if (MapLayer == null ||
                !MapLayer.Visible || 
                MapLayer.Map == null ||
                (!((IIMap)MapLayer.Map).IsInitialized))
            {
                return null;
            }

            // The constructor already checked that this cast yields a FeatureLayer.
            FeatureLayer featureLayer = ((IDataSourceMapLayer)MapLayer).Layer as FeatureLayer;

            if (toleranceUnits == SnapToleranceUnits.Pixel)
            {
                // A pixel tolerance is rounded by Convert.ToInt32, which rounds halves to even
                // (2.5 becomes 2), and is then converted to map units by the map.
                tolerance = MapLayer.Map.ToMap(Convert.ToInt32(tolerance));
            }

            // Distances are compared as squares to avoid square roots; a tolerance of 5 map units
            // gives 25.
            double radiusTolerance = Math.Pow(tolerance, 2);

            Envelope envelope = new Envelope(coordinate, tolerance, tolerance);
            QueryFilter filter = new QueryFilter(envelope, GeometricRelationshipType.Intersect);
                        
            List<string> columns = new List<string>();
            GetAddtionalFeatureDataReaderColumns(columns);

            if (!columns.Contains(featureLayer.FidColumnName))
            {
                columns.Add(featureLayer.FidColumnName);
            }
            if (!columns.Contains(featureLayer.GeometryColumnName))
            {
                columns.Add(featureLayer.GeometryColumnName);
            }

            SnappingResult result = new SnappingResult(this);
            result.FeatureSnappingResults = new List<FeatureSnappingResult>();

            // The using block disposes the reader on every path, including the early returns
            // inside the loop.
            using (FeatureDataReader rs = featureLayer.GetDataReader(filter, columns.ToArray()))
            {
                rs.ReadOnly = true;
                while (rs.Read())
                {
                    Geometry geometry = rs.GetGeometry();
                    // Part and segment indices are reset to -1 for each feature before the snap
                    // tests fill them in.
                    int iPart = -1;
                    int iSegment = -1;

                    // A vertex hit takes priority: the edge test is skipped for that feature in
                    // both modes.
                    if (SnapToVertex(geometry, radiusTolerance, coordinate, ref iPart, ref iSegment))
                    {
                        // SnappedCoordinate refers to the caller's coordinate object, which the
                        // snap has already moved. In multi-hit mode, later features are tested
                        // against this moved position.
                        result.SnappedCoordinate = coordinate;

                        FeatureSnappingResult featureSnappingResult = new FeatureSnappingResult();
                        featureSnappingResult.SnappingType = SnappingType.Vertex;
                        featureSnappingResult.Fid = rs.GetFid();
                        featureSnappingResult.PartIndex = iPart;
                        featureSnappingResult.SegmentIndex = iSegment;
                        result.FeatureSnappingResults.Add(featureSnappingResult);

                        SnapFound(rs, featureSnappingResult);

                        // In multi-hit mode the loop moves on to the next feature; in single-hit
                        // mode the first vertex hit is returned at once.
                        if (!singleHit)
                        {
                            continue;
                        }
                        return result;
                    }

                    if (SnapToEdge(geometry, radiusTolerance, coordinate, ref iPart, ref iSegment))
                    {
                        result.SnappedCoordinate = coordinate;

                        FeatureSnappingResult featureSnappingResult = new FeatureSnappingResult();
                        featureSnappingResult.SnappingType = SnappingType.Edge;
                        featureSnappingResult.Fid = rs.GetFid();
                        featureSnappingResult.PartIndex = iPart;
                        featureSnappingResult.SegmentIndex = iSegment;
                        result.FeatureSnappingResults.Add(featureSnappingResult);

                        SnapFound(rs, featureSnappingResult);

                        if (singleHit)
                        {
                            return result;
                        }
                    }
                }
            }
            // An empty hit list returns null rather than an empty result.
            if (result.FeatureSnappingResults.Count > 0)
            {
                return result;
            }
            return null;
        }

        private bool SnapToEdge(
            Geometry geometry,
            double squareRadius,
            Coordinate coordinateToSnap,
            ref int iPart,
            ref int iSegment)
        {
            // The snap type is treated as flags, so a value that includes both Vertex and Edge
            // enables both tests.
            if ((SnappingType & SnappingType.Edge) != SnappingType.Edge)
            {
                return false;
            }

            Coordinate newCoordinate = new Coordinate();
            double squareDist = Double.MaxValue;
            bool result = geometry.GetNearestCoordinate(coordinateToSnap, newCoordinate, ref iPart, ref iSegment,
                                                        ref squareDist);

            if (result == false)
            {
                return false;
            }
            // The comparison is strict, so a point exactly at the tolerance distance still snaps.
            if (squareDist > squareRadius)
            {
                return false;
            }
            // The caller's coordinate is overwritten with the nearest point found on the feature.
            coordinateToSnap.Assign(newCoordinate);
            return true;
        }

        private bool SnapToVertex(
            Geometry geometry,
            double squareRadius,
            Coordinate coordinateToSnap,
            ref int iPart,
            ref int iSegment)
        {
            // Vertex snapping runs only when the Vertex flag is set in the snap type.
            if ((SnappingType & SnappingType.Vertex) != SnappingType.Vertex)
            {
                return false;
            }

            Coordinate newCoordinate = new Coordinate();
            double squareDist = Double.MaxValue;
            bool result = geometry.GetNearestVertex(coordinateToSnap, newCoordinate, ref iPart, ref iSegment, ref squareDist);

            if (result == false)
            {
                return false;
            }
            // Same squared-distance rule as the edge test; a nearest vertex found at squared
            // distance 30 with a tolerance of 5 (squared 25) is rejected.
            if (squareDist > squareRadius)
            {
                return false;
            }
            coordinateToSnap.Assign(newCoordinate);
            return true;
        }
    }
}
