using ESRI.ArcGIS.Mobile.Geometries.Algorithms;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
	internal class Edge : GraphElement
	{
		#region Private Fields

		private CoordinateCollection m_coordinates;
		private bool m_isNotIsolated;
		private MonotoneChains m_monotoneChains;
		EdgeIntersectionCollection m_edgeIntersections;

		#endregion

		#region Constructor

		public Edge(CoordinateCollection coordinates, Label label)
		{
			m_edgeIntersections = new EdgeIntersectionCollection(this);

			m_label = label;
			m_coordinates = coordinates;
		}

		#endregion

		#region Public Properties

		public CoordinateCollection Coordinates
		{
			get { return m_coordinates; }
		}

		/// <summary>
		/// Set by graph building code; an edge starts out isolated.
		/// </summary>
		public bool IsNotIsolated
		{
			get { return m_isNotIsolated; }
			set { m_isNotIsolated = value; }
		}

		/// <inheritdoc/>
		protected override void ComputeRelationship(GeometricRelationship geometricRelationship)
		{
			geometricRelationship.Update(m_label);
		}

		public MonotoneChains MonotoneChains
		{
			// Chains are built on first use and cached, so later changes to the coordinates are
			// not reflected.
			get
			{
				if (m_monotoneChains == null)
				{
					m_monotoneChains = new MonotoneChains(this);
				}
				return m_monotoneChains;
			}
		}

		#endregion

		#region Line Intersection Related Members

		/// <summary>
		/// Add intersections from a line intersection into the edge instance.
		/// </summary>
		/// <param name="lineIntersection">The line intersection.</param>
		/// <param name="segmentIndex">The index of the segment to which the 
		/// intersections are being added.</param>
		/// <param name="geometryIndex">The index of the geometry of the 
		/// <paramref name="lineIntersection"/>.</param>
		public void AddIntersections(LineIntersection lineIntersection, 
			int segmentIndex, int geometryIndex)
		{
			for (int i = 0; i < lineIntersection.IntersectionCount; i++)
			{
				AddIntersection(lineIntersection, segmentIndex, geometryIndex, i);
			}
		}

		/// <summary>
		/// Add an intersection from line intersectionto the edge instance.
		/// </summary>
		/// <param name="lineIntersection">The line intersection.</param>
		/// <param name="segmentIndex">The index of the segment to which the 
		/// intersections are being added.</param>
		/// <param name="geometryIndex">The index of the geometry of the 
		/// <paramref name="lineIntersection"/>.</param>
		/// <param name="intersectionIndex">The index of the intersection.</param>
		public void AddIntersection(LineIntersection lineIntersection, 
			int segmentIndex, int geometryIndex, int intersectionIndex)
		{
			// record intersection info for segment
			int segIndex = segmentIndex;
			// Each intersection is recorded against a segment index plus a distance along it.
			double edgeDist = lineIntersection.GetEdgeDistance(geometryIndex, intersectionIndex);
			int next = segIndex + 1;
			// A point on the next vertex is stored as distance 0 on the following segment, so the
			// same vertex is not recorded under two segments.
			if (next < m_coordinates.Count 
				&& lineIntersection.IntersectionCoordinates[intersectionIndex].EquivalentTo(m_coordinates[next]))
			{
				segIndex = next;
				edgeDist = 0.0;
			}
			m_edgeIntersections.Add(
				lineIntersection.IntersectionCoordinates[intersectionIndex],
				segIndex, edgeDist);
		}

		public EdgeIntersectionCollection EdgeIntersections
		{
			get { return m_edgeIntersections; }
		}

		#endregion

		public bool EquivalentTo(Edge other)
		{
			return this.Coordinates.EquivalentTo(other.Coordinates);
		}
	}
}
