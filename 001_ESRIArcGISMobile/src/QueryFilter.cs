using System;
using ESRI.ArcGIS.Mobile.Geometries;
using System.IO;
using System.Collections.Generic;
using System.ComponentModel;

namespace ESRI.ArcGIS.Mobile
{
	/// <summary>
	/// Represents query parameters to fetch rows from a table.
	/// </summary>
	public class QueryFilter
	{
		Geometries.IGeometry m_geometry = null;
		/// <summary>
		/// Defaults: Intersect relation, an empty where clause that is never null, case-insensitive
		/// matching, and no FIDs.
		/// </summary>
		GeometricRelationshipType m_spatialRel = GeometricRelationshipType.Intersect;
		string m_whereClause = string.Empty;
		bool m_ignoreCase = true;
		List<int> m_fidList = new List<int>();

		/// <summary>
		/// Constructs a new instance of <see cref="QueryFilter"/>
		/// </summary>		
		public QueryFilter()
		{

		}

		/// <summary>
		/// Constructor that takes a collection of FIDs
		/// </summary>
		/// <param name="fidList"></param>
		public QueryFilter(IEnumerable<int> fidList)
		{
			// A filter built only from FIDs keeps the Intersect relation but has no geometry, so
			// HasSpatialConstraint is false.
			AddFidRange(fidList);
		}

		/// <summary>
		/// Constructs a new instance of <see cref="QueryFilter"/> which includes a geometry, spatial relation, 
		/// where clause, and case sensitivity information.
		/// </summary>
		/// <param name="geometry">Geometry used to limit data by spatial constraints. If null, the spatial relation parameter will be ignored.</param>
		/// <param name="spatialRelation">Spatial relationship to search against the geometry. 
		/// Supported spatial relations are: Overlaps, Within, Touch, Cross, Equals, Disjoint.</param>
		/// <param name="whereClause">Where clause used to limit data by attributes. To ignore attribute constraints pass in Null or an empty string.</param>
		/// <param name="ignoreCase">If true, requests will ignore the case of the query.</param>
		public QueryFilter(ESRI.ArcGIS.Mobile.Geometries.IGeometry geometry, GeometricRelationshipType spatialRelation, string whereClause, bool ignoreCase)
		{
			m_geometry = geometry;
			m_spatialRel = spatialRelation;
			if (!string.IsNullOrEmpty(whereClause))
				m_whereClause = whereClause;
			m_ignoreCase = ignoreCase;
		}

		/// <summary>
		/// Constructs a new instance of <see cref="QueryFilter"/> that includes a where clause and case sensitivity information.
		/// </summary>
		/// <param name="whereClause">Where clause used to limit data by attributes. To ignore attribute constraints pass in Null or an empty string.</param>
		/// <param name="ignoreCase">If true, requests will ignore the case of the query.</param>
		public QueryFilter(string whereClause, bool ignoreCase)
		{
			// Any is set explicitly so that a geometry assigned later still adds no spatial
			// constraint until the relation is changed.
			m_spatialRel = GeometricRelationshipType.Any;
			if (!string.IsNullOrEmpty(whereClause))
				m_whereClause = whereClause;
			m_ignoreCase = ignoreCase;
		}

		/// <summary>
		/// Constructs a new instance of <see cref="QueryFilter"/> that includes a geometry and a spatial relation.
		/// </summary>
		/// <param name="geometry">Geometry used to limit data by spatial constraints. If null, the spatial relation parameter will be ignored.</param>
		/// <param name="spatialRelation">Spatial relationship to search against the geometry. 
		/// Supported spatial relations are: Overlaps, Within, Touch, Cross, Equals, Disjoint.</param>
		public QueryFilter(ESRI.ArcGIS.Mobile.Geometries.IGeometry geometry, GeometricRelationshipType spatialRelation)
		{
			m_geometry = geometry;
			m_spatialRel = spatialRelation;
		}

		/// <summary>
		/// Gets the value indicating whether or not the <see cref="QueryFilter"/> instance has spatial constraints.
		/// </summary>
		public bool HasSpatialConstraint
		{
			get
			{
				if (m_geometry == null)
					return false;
				// A geometry whose extent is empty counts as no spatial constraint, whatever the
				// relation.
				if (m_geometry.Extent.IsEmpty)
					return false;
				if (m_spatialRel == GeometricRelationshipType.Any)
					return false;
				return true;
			}
		}

		/// <summary>
		/// Gets the value indicating whether or not the <see cref="QueryFilter"/> instance has where clause restriction.
		/// </summary>
		public bool HasAttributeConstraint
		{
			get
			{
				return !string.IsNullOrEmpty(m_whereClause);
			}
		}

		/// <summary>
		/// Gets the list of FIDs with available data that match the given filter constraints.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use Fids")]
		public ICollection<int> FidList
		{
			get
			{
				return m_fidList;
			}
		}

		/// <summary>
		/// Gets the list of FIDs with available data that match the given filter constraints.
		/// </summary>
		public IList<int> Fids
		{
			get
			{
				// This returns the live list; changes made through it alter the filter.
				return m_fidList;
			}
		}

		/// <summary>
		/// Adds a range of FIDs for rows to be returned.
		/// </summary>
		/// <param name="fidList">Collection of FIDs to be added</param>
		public void AddFidRange(IEnumerable<int> fidList)
		{
			if (fidList == null)
				throw new ArgumentNullException("fidList");
			// Duplicate FIDs are kept. A null argument throws before anything is added.
			m_fidList.AddRange(fidList);
		}

		/// <summary>
		/// Gets or sets the geometry to use for spatial constraint.
		/// </summary>
		public IGeometry Geometry
		{
			set { m_geometry = value; }
			get { return m_geometry; }
		}

		/// <summary>
		/// Gets the query geometry extent
		/// </summary>
		/// <remarks>
		/// In order to get the <see cref="Geometries.Envelope"/> of the geometry
		/// have a look a <see cref="Geometries.IGeometry.GetExtent"/>
		/// </remarks>
		[EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use GetExtent")]
		public ESRI.ArcGIS.Mobile.Geometries.Envelope GetEnvelope()
		{
			if (m_geometry == null)
				return null;
			else
				return m_geometry.Extent;
		}

		/// <summary>
		/// Gets the query geometry extent
		/// </summary>
		public ESRI.ArcGIS.Mobile.Geometries.Envelope GetExtent()
		{
			if (m_geometry == null)
				return null;
			else
				return m_geometry.Extent;
		}

		/// <summary>
		/// Gets or sets the spatial relationship
		/// </summary>
		/// <remarks>
		/// <para>If set to <see cref="GeometricRelationshipType.Any"/>, then any overlapping geometry extent is returned.
		/// If set to <see cref="GeometricRelationshipType.Union"/>, then the union of graphics within the geometry extent is returned.
		/// If set to <see cref="GeometricRelationshipType.Custom"/> then a custom relationship should be defined as a 9-Intersection Model for the filtered geometry.</para>
		/// </remarks>
		public GeometricRelationshipType GeometricRelationship
		{
			set { m_spatialRel = value; }
			get { return m_spatialRel; }
		}

		/// <summary>
		/// Gets or sets the attribute query constraint.
		/// </summary>
		/// <remarks>
		/// You can construct valid where clauses using standard SQL92 expressions.  
		/// For information on where clause syntax, see ArcGIS Help.
		/// </remarks>
		public string WhereClause
		{
			get { return m_whereClause; }
			set
			{
				// Null is stored as an empty string, so WhereClause never returns null.
				// BinaryWriter.Write(string) in WriteBinary depends on that, since it throws on
				// null.
				if (!string.IsNullOrEmpty(value))
					m_whereClause = value;
				else
					m_whereClause = string.Empty;
			}
		}

		/// <summary>
		/// Gets or sets whether string field comparisons should ignore case sensitivity.
		/// </summary>
		public bool IgnoreCase
		{
			get { return m_ignoreCase; }
			set { m_ignoreCase = value; }
		}

		/// <summary>
		/// Returns true when the query filter doesn't define neither a where clause nor a spatial filter
		/// </summary>
		public bool IsEmpty
		{
			get
			{
				// && binds tighter than ||, so this reads as: where clause, or (non-null and
				// non-empty geometry), or FIDs. Unlike HasSpatialConstraint, it ignores the
				// relation. A geometry with relation Any still makes the filter non-empty.
				if ((!String.IsNullOrEmpty(this.WhereClause)) || (this.Geometry != null) && (!this.Geometry.IsEmpty) || (HasFidFilter))
					return false;
				return true;

			}
		}

		/// <summary>
		/// defines whether or not a list of FIDs is present for the query.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use HasFidFilter")]
		public bool HasFidList
		{
			get
			{
				return Fids != null && Fids.Count > 0;
			}
		}

		/// <summary>
		/// defines whether or not a list of FIDs is present for the query.
		/// </summary>
		public bool HasFidFilter
		{
			get
			{
				return Fids != null && Fids.Count > 0;
			}
		}

		internal Envelope WriteBinary(BinaryWriter bw)
		{
			Envelope extent;
			// Layout: a geometry tag byte, then the relation, the where clause and the FIDs. Tag 0
			// means no geometry follows and the returned extent is a new empty envelope.
			if (Geometry == null || GeometricRelationship == GeometricRelationshipType.Any)
			{
				bw.Write(Convert.ToByte(0));
				extent = new Envelope();
			}
			else
			{
				Envelope env = Geometry as Envelope;
				if (env != null)
				{
					// Tag 1 is followed by four doubles, 8 bytes each, in the order XMin, YMin,
					// XMax, YMax.
					bw.Write(Convert.ToByte(1));
					bw.Write(env.XMin);
					bw.Write(env.YMin);
					bw.Write(env.XMax);
					bw.Write(env.YMax);
				}
				else
				{
					// Tag 2 is followed by an Int32 byte count and then the shape bytes.
					bw.Write(Convert.ToByte(2));
					byte[] geomBytes = Geometry.ExportToEsriShape();
					bw.Write(geomBytes.Length);
					bw.Write(geomBytes);
				}
				extent = Geometry.Extent;
            }

			// This condition must stay the same as the tag-0 test above. The relation byte is
			// present exactly when a geometry was written.
			if (Geometry != null && GeometricRelationship != GeometricRelationshipType.Any)
			{
				// Convert.ToByte throws OverflowException if the relation's numeric value is
				// outside 0 to 255.
				bw.Write(Convert.ToByte(GeometricRelationship));
				if (GeometricRelationship > GeometricRelationshipType.Custom)
					bw.Write("FF*FF****");
			}

			bw.Write(WhereClause);

			// The FID section is always an Int32 count followed by that many Int32 values. An
			// empty list writes a count of 0 and nothing else. For example, two FIDs take 4 + 2 ×
			// 4 = 12 bytes.
			if (m_fidList.Count > 0)
			{
				bw.Write(m_fidList.Count);
				foreach (int fid in m_fidList)
					bw.Write(fid);
			}
			else
				bw.Write(0);

            return extent;
		}

		/// <summary>
		/// Checks whether a geometry satisfies the spatial constraint of this filter.
		/// </summary>
		public bool ValidateGeometry(IGeometry geometry)
		{
			// Without a spatial constraint every geometry passes, including null.
			if (!HasSpatialConstraint)
				return true;
			return Geometry.Relate(geometry, GeometricRelationship);
		}
	}
}
