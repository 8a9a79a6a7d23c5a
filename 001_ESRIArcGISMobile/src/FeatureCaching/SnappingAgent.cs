using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;
using Geometry=ESRI.ArcGIS.Mobile.Geometries.Geometry;

namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Provides an implementation of an agent to be used when snapping.
    /// </summary>
    public class SnappingAgent
    {
        /// <summary>
        /// Creates a new instance of the <see cref="SnappingAgent"/> for a 
        /// given <paramref name="featureSource"/>. The Name and FeatureSource
        /// properties are determined by the <paramref name="featureSource"/>.
        /// </summary>
        /// <param name="featureSource">The feature source.</param>
        /// <exception cref="ArgumentNullException">
        /// <paramref name="featureSource"/> is <see langword="null" />.
        /// </exception>
        public SnappingAgent (FeatureSource featureSource)
        {
            if (featureSource == null)
                throw new ArgumentNullException("featureSource");

            this.FeatureSource = featureSource;
            Name = featureSource.Name;
            // Active is not set here, so it stays false. A new agent does not snap until Active is
            // set to true and SnappingType is given Vertex or Edge.
            SnappingType = FeatureCaching.SnappingType.None;
            
        }

        /// <summary>
        /// Gets or sets the name of the agent. This is intended for identification purposes.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the agent is active. An active agent 
        /// will participate in the snapping process, an inactive will not.
        /// </summary>
        public bool Active { get; set; }

        /// <summary>
        /// Gets or sets the snapping type for the features, expressed in a
        /// <see cref="ESRI.ArcGIS.Mobile.FeatureCaching.SnappingType"/> enum bit field. The
        /// default value at construction time is <see cref="ESRI.ArcGIS.Mobile.FeatureCaching.SnappingType.None"/>.
        /// </summary>
        public SnappingType SnappingType { get; set; }

        /// <summary>
        /// Gets the feature source associated with the snapping agent.
        /// </summary>
        public FeatureSource FeatureSource { get; private set; }

        /// <summary>
        /// Gets the name of added column names to be added to the feature 
        /// data reader used when snapping through <see cref="Snap(ESRI.ArcGIS.Mobile.Geometries.Coordinate,System.Boolean,System.Double)"/>.
        /// The default implementation does not add other columns than the geometry and fid 
        /// columns (this method is a virtual one to be overriden by implementers).
        /// </summary>
        /// <param name="columns">The colomns to add.</param>
        protected virtual void GetAddtionalFeatureDataReaderColumns(IList<string> columns)
        {
        }

        /// <summary>
        /// Called whenever a snap is found, so as to allow derived classes to keep additional
        /// mappings from features to snap. This method is intended to be overriden, as the
        /// default implementation does nothing. in whichever way features are mapped to the
        /// fids that come by from the <paramref name="featureSnappingResult"/> parameter.
        /// An example could be a derived class that stores a mapping from features to rows
        /// in a grid control, where a snap event marks these rows as colored.
        /// </summary>
        /// <param name="reader">The reader in whose domain the snapping ocoured.</param>
        /// <param name="featureSnappingResult">A <see cref="FeatureSnappingResult"/> object that
        /// stores information about the snapped feature.</param>
        protected virtual void SnapFound(FeatureDataReader reader, FeatureSnappingResult featureSnappingResult)
        {
        }

        /// <summary>
        /// Snaps to a given <see cref="ESRI.ArcGIS.Mobile.Geometries.Coordinate"/> with the given tolerance.
        /// This implementation first performs a filtering of the snappable entities, by using a
        /// <see cref="FeatureDataReader"/> with a query filter taken as the envelope of the
        /// <paramref name="coordinate"/> with tolerance added. It then iterates through the elements
        /// to find the nearest one.
        /// After all snaps are checked, the agent places the nearest snapped coordinate into the
        /// original <paramref name="coordinate"/>, and returns either the snapping result, or null
        /// if no snap has occured.
        /// </summary>
        /// <param name="coordinate">The coordinate to perform the snap.</param>
        /// <param name="singleHit">if set to <see langword="true"/> snapping stops after the first hit is found, 
        /// which might not be the most accurate.</param>
        /// <param name="tolerance">The maximum distance the snapping operation may move a coordinate.</param>
        /// <returns>
        /// Either the snapping result, or null
        /// if no snap has occured.
        /// </returns>
        public SnappingResult Snap(Coordinate coordinate, bool singleHit, double tolerance)
        {
            if (coordinate == null)
                throw new ArgumentNullException("coordinate");

            //return without snapping if agent is inactive or no snapping requested
            if (!Active || SnappingType == FeatureCaching.SnappingType.None)
                return null;

            //return without snapping if no features are available
            if (FeatureSource == null)
                    return null;

            // Each snap attempt moves the caller's coordinate. This copy keeps the tapped point so
            // every attempt can start again from it.
            var origC = new Coordinate(coordinate);

            // Tolerance is squared so it can be compared with squared distances without a square
            // root. For example, a tolerance of 5 gives 25.
            double squareRadius = Math.Pow(tolerance, 2);
            //Construct the envelope of the snap search...
            var queryEnv = new Envelope(coordinate, tolerance * 2, tolerance * 2);
            // The intersect filter only narrows the candidate features to the search box. The
            // exact tolerance test is made later, per feature, in SnapToVertex and SnapToEdge.
            var filter = new QueryFilter(queryEnv, GeometricRelationshipType.Intersect);

            // Derived classes may add columns first. Fid and geometry are appended only if they
            // are missing, so neither appears twice. The reader needs both for GetFid and
            // GetGeometry.
            var columns = new List<string>();
            GetAddtionalFeatureDataReaderColumns(columns);
            //Make sure the fid and geometry columns are present.
            if (!columns.Contains(FeatureSource.Schema.FidColumnName))
                columns.Add(FeatureSource.Schema.FidColumnName);
            if (!columns.Contains(FeatureSource.Schema.GeometryColumnName))
                columns.Add(FeatureSource.Schema.GeometryColumnName);

            // double.MaxValue means no nearest snap has been recorded yet.
            double minDistanceSquared = double.MaxValue;
            var minCoordinate = new Coordinate();

            // The result collects every vertex and edge hit within tolerance, not only the nearest
            // one.
            var snappingResult = new SnappingResult(this);
            snappingResult.FeatureSnappingResults = new List<FeatureSnappingResult>();

            using (FeatureDataReader fdr = new FeatureDataReader(FeatureSource, filter, true, columns.ToArray()))
            {
                while (fdr.Read())
                {
                    Geometry featureGeometry = fdr.GetGeometry();

                    // The previous feature may have moved the coordinate, so it is reset to the
                    // tapped point before each feature.
                    coordinate.Assign(origC);

                    // -1 means no part or segment. The values are filled through ref by the
                    // geometry search.
                    int iPart = -1, iSegment = -1;

                    //
                    // In case of a vertex snapping request:
                    // 
                    if (SnapToVertex(featureGeometry, squareRadius, coordinate, ref iPart, ref iSegment))
                    {
                        // The caller's coordinate instance is assigned here. Its value is
                        // overwritten by later attempts, and at the end by the nearest snap.
                        snappingResult.SnappedCoordinate = coordinate;

                        var fsr = new FeatureSnappingResult
                                      {
                                          SnappingType =  ESRI.ArcGIS.Mobile.FeatureCaching.SnappingType.Vertex, 
                                          Fid = fdr.GetFid(),
                                          PartIndex = iPart,
                                          SegmentIndex = iSegment
                                      };
                        snappingResult.FeatureSnappingResults.Add(fsr);

                        //notify derived listeners that a snap has been found
                        //with the geometry and iPart, iSegment information as well:
                        SnapFound(fdr, fsr);

                        //break the loop as soon as a hit is found if requested
                        if (singleHit)
                            return snappingResult;

                        //note the minimal snap within the snappable features...
                        double d = origC.Distance(coordinate);
                        // A hit at distance 0, exactly on the tapped point, is never recorded as
                        // nearest. If every hit is at distance 0, the method returns null even
                        // though results were collected.
                        if (d > 0 && d < minDistanceSquared)
                        {
                            minDistanceSquared = d;
                            minCoordinate.Assign(coordinate);
                        }
                    } //End vertex snapping

                    //
                    // In case of an edge snapping request:
                    //
                    coordinate.Assign(origC);
                    // The edge test runs after the vertex test on the same feature, so one feature
                    // can add both a vertex result and an edge result. With singleHit, a vertex
                    // hit returns before the edge is tried.
                    if (SnapToEdge(featureGeometry, squareRadius, coordinate, ref iPart,
                                   ref iSegment))
                    {
                        snappingResult.SnappedCoordinate = coordinate;

                        var fsr = new FeatureSnappingResult
                                      {
                                          SnappingType =  ESRI.ArcGIS.Mobile.FeatureCaching.SnappingType.Edge, 
                                          Fid = fdr.GetFid(),
                                          PartIndex = iPart,
                                          SegmentIndex = iSegment
                                      };
                        snappingResult.FeatureSnappingResults.Add(fsr);

                        //notify derived listeners that a snap has been found
                        //with the geometry and iPart, iSegment information as well:
                        SnapFound(fdr, fsr);

                        //break the loop as soon as a hit is found if requested
                        if (singleHit)
                            return snappingResult;

                        double d = origC.Distance(coordinate);
                        // This applies the same nearest-hit rule as the vertex branch, across
                        // vertex and edge hits of all features.
                        if (d > 0 && d < minDistanceSquared)
                        {
                            minDistanceSquared = d;
                            minCoordinate.Assign(coordinate);
                        }
                    } //End edge snapping
                }
                // Null is returned when nothing was within tolerance or no hit moved the point.
                // The coordinate is then left at the value of the last attempt.
                if (minDistanceSquared == 0 || minDistanceSquared == double.MaxValue)
                    return null;

                // The caller's coordinate receives the nearest snap point among all features read.
                coordinate.Assign(minCoordinate);
            }
            return snappingResult;
        }

        /// <summary>
        /// Returns false and leaves the coordinate unchanged when edge snapping is off, no nearest
        /// point is found, or that point lies beyond the squared tolerance. On success the
        /// coordinate is moved onto the edge.
        /// </summary>
        private bool SnapToEdge(Geometry geometry, double squareRadius, Coordinate coordinateToSnap, ref int iPart, ref int iSegment)
        {
            // SnappingType is a bit field, so Vertex and Edge can be enabled together. Here only
            // the Edge bit is tested.
            if ((SnappingType & FeatureCaching.SnappingType.Edge) != SnappingType.Edge)
                return false;

            var snapCoord = new Coordinate();
            double distanceSquared = double.MaxValue;
            if (!geometry.GetNearestCoordinate(coordinateToSnap, snapCoord, ref iPart, ref iSegment,
                                               ref distanceSquared))
                return false;
            if (distanceSquared > squareRadius)
                return false;
            coordinateToSnap.Assign(snapCoord);
            return true;
        }

        /// <summary>
        /// This mirrors SnapToEdge for vertices. It returns false without moving the coordinate
        /// when vertex snapping is off, no vertex is found, or the vertex is farther than the
        /// tolerance.
        /// </summary>
        private bool SnapToVertex(Geometry geometry, double squareRadius, Coordinate coordinateToSnap, ref int iPart, ref int iSegment)
        {
            if ((SnappingType & FeatureCaching.SnappingType.Vertex) != SnappingType.Vertex)
                return false;

            var snapCoord = new Coordinate();
            double distanceSquared = double.MaxValue;
            if (!geometry.GetNearestVertex(coordinateToSnap, snapCoord, ref iPart, ref iSegment,
                                           ref distanceSquared))
                return false;
            if (distanceSquared > squareRadius)
                return false;

            coordinateToSnap.Assign(snapCoord);
            return true;
        }
    }
}
