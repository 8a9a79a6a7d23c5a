using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.SpatialReferences;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile
{
  /// <summary>
  /// Constraints combine spatial, attribute and feature id parts, and each has its own Has flag.
  /// </summary>
  public class QueryFilter
  {
    public QueryFilter() { }
    /// <summary>
    /// Builds a filter that matches features by id only.
    /// </summary>
    public QueryFilter(IEnumerable<int> fids) { }
    /// <summary>
    /// Sets the spatial and the attribute constraint at once, so both apply together.
    /// </summary>
    public QueryFilter(IGeometry geometry, GeometricRelationshipType geometricRelationship, string whereClause, bool ignoreCase) { }
    /// <summary>
    /// The ignoreCase flag travels with the where clause and is not part of the spatial constraint.
    /// </summary>
    public QueryFilter(string whereClause, bool ignoreCase) { }
    public QueryFilter(IGeometry geometry, GeometricRelationshipType geometricRelationship) { }
    public bool HasSpatialConstraint { get;}
    public bool HasAttributeConstraint { get;}
    /// <summary>
    /// FidList and Fids both expose the id set, one as a collection and one as an indexed list.
    /// </summary>
    public ICollection<int> FidList { get;}
    public IList<int> Fids { get;}
    public IGeometry Geometry { set { } }
    public GeometricRelationshipType GeometricRelationship { set { } }
    public string WhereClause { set { } }
    public bool IgnoreCase { set { } }
    /// <summary>
    /// IsEmpty sits beside the Has flags, so callers can test for a filter with no constraints
    /// without checking each one.
    /// </summary>
    public bool IsEmpty { get;}
    public bool HasFidList { get;}
    public bool HasFidFilter { get;}
    /// <summary>
    /// Takes any sequence of ids, so duplicates or an empty sequence reach the filter unchanged.
    /// </summary>
    public void AddFidRange(IEnumerable<int> fids) { }
  }
}
