using System;
using System.Collections.Generic;
using System.IO;


using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.FeatureCaching;
using ESRI.ArcGIS.Mobile.CoreApi;


namespace ESRI.ArcGIS.Mobile.FeatureCaching
{
    /// <summary>
    /// Used to set the constraint on spatial and non-spatial attributes, and feature identifiers when querying a cache.
    /// </summary>
    public class QueryFilter
    {
        /// <summary>
        /// Initializes a new QueryFilter object.
        /// </summary>
        public QueryFilter()
        {
            // A new filter has no constraint: the relationship Any turns off the spatial test, and
            // the fid list starts empty rather than null.
            GeometricRelationship = GeometricRelationshipType.Any;
            Fids = new List<int>();
        }

        /// <summary>
        /// Initializes a new QueryFilter object.
        /// </summary>
        /// <param name="fidList">The list of fids used to query features from the cache.</param>
        public QueryFilter(IEnumerable<int> fidList) : this()
        {
            // This copies the given sequence, so later changes to the caller's collection do not
            // affect the filter. A null sequence makes the List constructor throw
            // ArgumentNullException.
            Fids = new List<int>(fidList);
        }

        /// <summary>
        /// Initializes a new QueryFilter object.
        /// </summary>
        /// <param name="geometry">The spatial constraint to control spatial intersection on features in the cache.</param>
        /// <param name="spatialRelation">Describes how the geometry of a spatial constraint compares with the geometries of the spatial intersected features.</param>
        /// <param name="whereClause">The where clause of the query.</param>
        /// <remarks>
        /// <para>
        /// Parameter <paramref name="whereClause"/> contains an SQL-92 expression used by the query to return features. The syntax 
        /// is similar to a standard SQL WHERE clause except that it is limited to a single table and thus the FROM clause is 
        /// implied. In addition keywords, such as AS, BETWEEN, IN, IS, LIKE, and NOT, are supported.
        /// </para>
        /// <para>
        /// Whether or not the Length of parameter <paramref name="whereClause"/> is less than zero specifies whether or not the 
        /// QueryFilter instance will have attribute constraint. For example, the following expression will result in a QueryFilter
        /// object that has no attribute constraint:
        /// <c>new QueryFilter(geometryFilter, GeometricRelationshipType.Overlaps, null)</c>.
        /// </para>
        /// </remarks>
        public QueryFilter(IGeometry geometry, GeometricRelationshipType spatialRelation, string whereClause) : this()
        {
            Geometry = geometry;
            GeometricRelationship = spatialRelation;

            // A null or empty clause leaves WhereClause null, so HasAttributeConstraint stays
            // false.
            if (!string.IsNullOrEmpty(whereClause))
            {
                WhereClause = whereClause;
            }
        }

        /// <summary>
        /// Initializes a new QueryFilter object.
        /// </summary>
        /// <param name="whereClause">The where clause of the query.</param>
        /// <remarks>
        /// <para>
        /// Parameter <paramref name="whereClause"/> contains an SQL-92 expression used by the query to return features. The syntax 
        /// is similar to a standard SQL WHERE clause except that it is limited to a single table and thus the FROM clause is 
        /// implied. In addition keywords, such as AS, BETWEEN, IN, IS, LIKE, and NOT, are supported.
        /// </para>
        /// <para>
        /// Whether or not the Length of parameter <paramref name="whereClause"/> is less than zero specifies whether or not the 
        /// QueryFilter instance will have attribute constraint.
        /// </para>
        /// </remarks>
        public QueryFilter(string whereClause) : this()
        {
            if (!string.IsNullOrEmpty(whereClause))
            {
                WhereClause = whereClause;
            }
        }

        /// <summary>
        /// Initializes a new QueryFilter object.
        /// </summary>
        /// <param name="geometry">The spatial constraint to control spatial intersection on features in the cache.</param>
        /// <param name="spatialRelation">Describes how the geometry of a spatial constraint compares with the geometries of the spatial intersected features.</param>
        public QueryFilter(IGeometry geometry, GeometricRelationshipType spatialRelation) : this()
        {
            Geometry = geometry;
            GeometricRelationship = spatialRelation;
        }

        private IGeometry _geometry;
        private aldeVio.Geometry _borgGeometry;

        #region QueryFilter Members

        /// <summary>
        /// Determines whether the query has a spatial constraint set.
        /// </summary>
        public bool HasSpatialConstraint
        {
            // A spatial test needs all three: a geometry, a non-empty extent, and a relationship
            // other than Any. If any one is missing, ValidateGeometry accepts every feature.
            // Geometry must implement IBoundable, or the cast throws.
            get
            {
                // check geometry        
                if (Geometry == null) return false;

                // check geometry extent
                if (((IBoundable)Geometry).Extent.IsEmpty) return false;

                // check geomtric relationship
                if (this.GeometricRelationship == GeometricRelationshipType.Any) return false;

                // the query filter have valid geometry and geometric relationship
                return true;
            }
        }

        /// <summary>
        /// Determines whether the query has an attribute constraint set.
        /// </summary>
        public bool HasAttributeConstraint
        {
            get
            {
                return !string.IsNullOrEmpty(this.WhereClause);
            }
        }

        /// <summary>
        /// Gets or sets the list of fids used to query features from the cache. 
        /// </summary>
        public IList<int> Fids { get; set; }

        /// <summary>
        /// Gets or sets the spatial constraint.
        /// </summary>
        /// <remarks>
        /// Any value of Geometric Relationship will be set back to GeometricRelationshipType_Any if you set this property to <see langword="null"/> (<b>Nothing</b> in Visual Basic).
        /// </remarks>
        public IGeometry Geometry
        {
            get
            {
                return _geometry;
            }
            set
            {
                // A new geometry drops the cached converted geometry, so ValidateGeometry converts
                // again on its next call.
                _geometry = value;
                _borgGeometry = null;
            }
        }

        /// <summary>
        /// Gets the envelope of the current spatial constraint. The spatial constraint is described in property Geometry.
        /// </summary>
        /// <returns>The envelope of current spatial constraint.</returns>
        public Envelope Extent
        {
            get
            {
                if (this.Geometry == null) return null;

                return ((IBoundable)Geometry).Extent;
            }
        }

        /// <summary>
        /// Gets or sets a value that indicates how the geometry of a spatial constraint compares with the geometries of features drawn on the map.
        /// </summary>
        public GeometricRelationshipType GeometricRelationship { get; set; }

        /// <summary>
        /// Gets or sets an SQL-92 expression that is used to return a set of features from the cache. The syntax 
        /// is similar to a standard SQL WHERE clause except that keywords, such as AS, BETWEEN, <c>IN</c>, NULL, NOT, LIKE, are supported.
        /// </summary>
        /// <remarks>If value of Length is less than zero, this <see cref="QueryFilter"/> object has no WHERE clause.</remarks>
        public string WhereClause { get; set; }

        /// <summary>
        /// Determines whether the query has any constraint that will restrict the number of features to be returned
        /// </summary>
        public bool IsEmpty
        {
            get
            {
                if (!string.IsNullOrEmpty(this.WhereClause)) return false;
                // This does not look at GeometricRelationship. A non-empty geometry with Any makes
                // IsEmpty false even though HasSpatialConstraint is false.
                if (this.Geometry != null && !this.Geometry.IsEmpty) return false;
                if (this.HasFidFilter) return false;

                return true;
            }
        }

        /// <summary>
        /// Gets whether the query filter has a feature IDs filter.
        /// </summary>
        public bool HasFidFilter
        {
            get
            {
                return Fids != null && Fids.Count > 0;
            }
        }

        #endregion QueryFilter Members

        /// <summary>
        /// Layout: a tag byte, then the shape, then the relationship byte, then the where clause as
        /// a length-prefixed string, then an int32 fid count and one int32 per fid. Fids [5, 9] add
        /// 2, 5, 9 as three int32 values (12 bytes). Fids must not be null here.
        /// </summary>
        internal Envelope WriteBinary(System.IO.BinaryWriter bw)
        {
            Envelope resultExtent;

            // write spatial filter
            if (this.Geometry == null || GeometricRelationship == GeometricRelationshipType.Any)
            {
                // empty Constraint
                bw.Write((byte)0);
                // With no spatial part, an empty envelope is returned instead of null.
                resultExtent = new Envelope();
            }
            else
            {
                if (Geometry is Envelope)
                {
                    bw.Write((byte)1); // rectangle
                    Envelope envelope = (Envelope)Geometry;
                    bw.Write(envelope.XMin);
                    bw.Write(envelope.YMin);
                    bw.Write(envelope.XMax);
                    bw.Write(envelope.YMax);
                }
                else
                {
                    bw.Write((byte)2); // polygon
                    byte[] buffer = Geometry.ExportToEsriShape();
                    // The int32 length comes before the shape bytes so the reader knows how many
                    // bytes belong to the shape.
                    bw.Write(buffer.Length);
                    bw.Write(buffer);
                }

                resultExtent = ((IBoundable)Geometry).Extent;
            }

            // The same condition as the tag choice, so a relationship byte appears exactly when
            // tag 1 or 2 was written.
            if (this.Geometry != null && GeometricRelationship != GeometricRelationshipType.Any)
            {
                bw.Write((byte)(GeometricRelationship)); // SpatialRelationship
                if (GeometricRelationship == GeometricRelationshipType.Relation)
                {
                    // Only Relation carries this fixed relation pattern string after its byte.
                    bw.Write("FF*FF****");
                }
            }            

            // write attribute filter
            bw.Write(HasAttributeConstraint ? WhereClause : String.Empty);

            // write fid filter
            if (Fids.Count > 0)
            {
                bw.Write(Fids.Count);
                foreach (int fid in Fids)
                {
                    bw.Write(fid);
                }
            }
            else
            {
                bw.Write(0);
            }

            return resultExtent;
        }


        /// <summary>
        /// Validates a geometry with the current QueryFilter instance.
        /// </summary>
        /// <param name="geometry">The geometry to be validated.</param>
        /// <returns>
        /// <see langword="true"/> if <paramref name="geometry"/> passes the spatial validation; otherwise <see langword="false"/>.
        /// </returns>
        public bool ValidateGeometry(IGeometry geometry)
        {
            if (!HasSpatialConstraint)
            {
                return true;
            }

            // Geometries not implementing IBorgGeometry are related directly, with no conversion
            // or caching.
            IBorgGeometry queryBorgGeometry = Geometry as IBorgGeometry;

            if (queryBorgGeometry == null)
            {
                return Geometry.Relate(geometry, GeometricRelationship);
            }

            // The converted query geometry is reused across calls and reset only by the Geometry
            // setter. The candidate geometry is converted on every call.
            if (_borgGeometry == null)
            {
                _borgGeometry = Geometry.ConvertGeometry();
            }

            return queryBorgGeometry.Relate(_borgGeometry, geometry.ConvertGeometry(), GeometricRelationship);
        }
    }
}
