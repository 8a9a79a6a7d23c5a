using System;

#pragma warning disable 1591

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs {
	/// <summary>
	/// Represents a point on an edge which intersects with another edge.
	///	
	/// The intersection point is either a single point, or a range of points.
	/// If the intersection is a range of points, the point stored for this
	/// EdgeIntersection is the start point of the range.
	/// </summary>
	internal class EdgeIntersection : System.IComparable<EdgeIntersection> {
		private Coordinate m_coordinate;
		private double m_distance;

		private int m_segmentIndex;

		public EdgeIntersection(Coordinate coordinate, int segmentIndex, double dist) {
			m_coordinate = coordinate;
			m_segmentIndex = segmentIndex;
			m_distance = dist;
		}

		public Coordinate Coordinate {
			get {
				return m_coordinate;
			}
		}

		public double Distance {
			get {
				return m_distance;
			}
		}

		public int SegmentIndex {
			get {
				return m_segmentIndex;
			}
		}

		/// <summary>
		/// The order is by segment index first, then by distance along that segment; for example
		/// (2, 0.5) comes before (3, 0.0).
		/// </summary>
		public int Compare(int segmentIndex, double distance) {
			if (m_segmentIndex < segmentIndex)
				return -1;
			if (m_segmentIndex > segmentIndex)
				return 1;
			if (m_distance < distance)
				return -1;
			if (m_distance > distance)
				return 1;
			// Equal segment and distance give 0. A NaN distance also gives 0, because every
			// comparison with NaN is false.
			return 0;
		}

		public int CompareTo(EdgeIntersection other) {
			// A null argument throws NullReferenceException, because its members are read without
			// a check.
			return Compare(other.SegmentIndex, other.Distance);
		}
	}
}
