using System;
using System.Collections.Generic;

using ESRI.ArcGIS.Mobile.Geometries.Algorithms;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
	/// <summary>
	/// Represent a graph from a geometry (mainly <see cref="Polyline"/> and <see cref="Polygon"/>).
	/// </summary>
	/// <remarks>
	/// Represents a graph with nodes and edges and has all required logic implemented what means
	/// that this type knows how to establish the graph based on a <see cref="Polyline"/> or <see cref="Polygon"/>
	/// using odd/even rule and topology calculations.  
	/// Please refer to DO SDK documentation for more information.
	/// </remarks>
	class GeometryGraph : PlanarGraph
	{
		/// <summary>
		/// Geometry that is representec by this graph
		/// </summary>
		protected IGeometry m_geometry;

		/// <summary>
		/// Index of the geometry [0,1]
		/// </summary>
		protected int m_geometryIndex;

		/// <summary>
		/// Determine if odd/even rule should be used.
		/// </summary>
		private bool m_useBoundaryDeterminationRule;

		/// <summary>
		/// Returns array (sorted of <see cref="Node"/> from boundary)
		/// </summary>
		private IList<Node> m_boundaryNodes;

		/// <summary>
		/// Construct a new instance of <see cref="GeometryGraph"/>
		/// </summary>
		/// <param name="geometryIndex">
		/// Index of the geometry used to create the graph.
		/// </param>
		/// <param name="geometry">
		/// <see cref="Geometry"/> used to create the graph.
		/// </param>
		public GeometryGraph(int geometryIndex, IGeometry geometry)
			: base(new NodeFactory())
		{
			m_geometry = geometry;

			// A flat envelope has no area, so it is replaced before the graph is built. Both sides
			// zero gives a point; one side zero gives a two-point polyline. For example, an
			// envelope at (2,1) with width 0 and height 5 becomes the line (2,1)-(2,6).
			if (geometry.GeometryType == GeometryType.Envelope)
			{
				Envelope env = geometry as Envelope;

				double width = env.Width;
				double height = env.Height;
				if (width == 0 || height == 0)
				{
					if (env.Width == 0 && env.Height == 0)
					{
						m_geometry = new Point(env.GetBottomLeft());
					}
					else
					{
						CoordinateCollection coordinateCollection = new CoordinateCollection(env.GetBottomLeft());
						if (env.Width == 0)
							coordinateCollection.Add(env.GetUpperLeft());
						else
							coordinateCollection.Add(env.GetBottomRight());

						m_geometry = new Polyline(coordinateCollection);
					}
				}
			}

			m_geometryIndex = geometryIndex;

			// An empty geometry leaves the graph with no nodes and no edges.
			if (!m_geometry.IsEmpty)
			{
				Add(m_geometry);
			}
		}

		/// <summary>
		/// Gets <see cref="IGeometry"/> handled by this instance of <see cref="GeometryGraph"/>
		/// </summary>
		public IGeometry Geometry
		{
			get
			{
				return m_geometry;
			}
		}

		/// <summary>
		/// Add a geometry to the graph.
		/// </summary>
		/// <param name="geometry"></param>
		private void Add(IGeometry geometry)
		{
			if (geometry.IsEmpty)
				return;

			switch (geometry.GeometryType)
			{
				case GeometryType.Point:
					InsertCoordinate(((Point)geometry).Coordinate, TopologyLocation.Interior);
					return;
				case GeometryType.Multipoint:
				case GeometryType.Polyline:
				case GeometryType.Polygon:
				case GeometryType.Envelope:
					{
						// The mod-2 boundary rule applies only to multipoints and polylines.
						// Polygon boundaries come from rings.
						if (geometry.GeometryType == GeometryType.Multipoint ||
							geometry.GeometryType == GeometryType.Polyline)
							m_useBoundaryDeterminationRule = true;

						AddCollection(geometry);
						break;
					}
				default:
					throw new InvalidOperationException(Mobile.Properties.Resources.InvalidOperationException_InvalidGeometryType);
			}
		}

		/// <summary>
		/// Add a coordinate to this graph
		/// </summary>
		/// <param name="coordinate"></param>
		private void InsertCoordinate(Coordinate coordinate, TopologyLocation onLocation)
		{
			Node node = AddNode(coordinate);
			node.Label.SetLocation(m_geometryIndex, onLocation);
		}

		/// <summary>
		/// Add a <see cref="IGeometry"/> to this graph
		/// </summary>
		/// <param name="geometry"></param>
		private void AddCollection(IGeometry geometry)
		{						
			GeometryType geometryType = geometry.GeometryType;

			IList<CoordinateCollection> parts = geometry.Parts;
			int partsCount = parts.Count;

			for (int i = 0; i < partsCount; i++)
			{
				CoordinateCollection part = new CoordinateCollection(parts[i]);
				// Duplicates are removed before the count checks in AddLine and AddRing. A part
				// that collapses, such as a line of two equal points, is therefore added as
				// separate interior nodes instead of an edge.
				part.RemoveDuplicatedCoordinates();
			
				switch (geometryType)
				{
					case GeometryType.Polyline:
						AddLine(part);
						break;	
					case GeometryType.Polygon:
					case GeometryType.Envelope:
						AddRing(part);
						break;
					default:
						AddCoordinates(part);
						break;
				}
			}			
		}

		/// <summary>
		/// Add a collection of <see cref="Coordinate"/> to this graph.
		/// </summary>
		/// <param name="coordinates"></param>
		private void AddCoordinates(CoordinateCollection coordinates)
		{
			foreach (Coordinate coordinate in coordinates)
				InsertCoordinate(coordinate, TopologyLocation.Interior);
		}

		/// <summary>
		/// Add a collection of <see cref="Coordinate"/> from a <see cref="Polygon"/> to this graph.
		/// </summary>
		/// <param name="coordinates"></param>
		private void AddRing(CoordinateCollection ring)
		{
			// Fewer than 3 coordinates cannot enclose an area, so the ring is added as separate
			// interior nodes with no edge.
			if (ring.Count < 3)
			{
				AddCoordinates(ring);
				return;
			}

			// For an outer ring the right side is exterior and the left is interior. Holes swap
			// the two sides.
			TopologyLocation rightLocation = TopologyLocation.Exterior;
			TopologyLocation leftLocation = TopologyLocation.Interior;

			if (ring.IsAHole)
			{
				rightLocation = TopologyLocation.Interior;
				leftLocation = TopologyLocation.Exterior;
			}

			Edge edge = new Edge(ring, new Label(m_geometryIndex, TopologyLocation.Boundary, rightLocation, leftLocation));
			m_edges.Add(edge);

			// Only the ring's first coordinate becomes a node, labeled Boundary.
			InsertCoordinate(ring[0], TopologyLocation.Boundary);
		}

		/// <summary>
		/// Add a collection of <see cref="Coordinate"/> from a <see cref="Polyline"/> to this graph.
		/// </summary>
		/// <param name="coordinates"></param>
		private void AddLine(CoordinateCollection line)
		{
            if (line.Count < 2)
            {
                AddCoordinates(line);
                return;
            }

			Edge edge = new Edge(line, new Label(m_geometryIndex, TopologyLocation.Interior));
			m_edges.Add(edge);
			
			// Both endpoints go through the parity rule. A closed line whose last coordinate
			// equals its first gets the node twice: Boundary after the first call, Interior after
			// the second.
			InsertBoundaryCoordinate(line[0]);
			InsertBoundaryCoordinate(line[line.LastIndex]);
		}

		/// <summary>
		/// Insert a coordinate in the boundary of this graph
		/// </summary>
		/// <param name="coordinate"></param>
		private void InsertBoundaryCoordinate(Coordinate coordinate)
		{
			Node node = AddNode(coordinate);

			// This count only tracks parity. A node that is already Boundary becomes Interior, and
			// any other node becomes Boundary. Three line ends meeting at one point give Boundary,
			// Interior, Boundary.
			int boundaryCount = 1;
			TopologyLocation loc = node.Label.GetLocation(m_geometryIndex, GeometryPosition.On);
			if (loc == TopologyLocation.Boundary)
				boundaryCount += 1;

			TopologyLocation newLoc = DetermineBoundary(boundaryCount);

			node.Label.SetLocation(m_geometryIndex, newLoc);
		}

		/// <summary>
		/// Gets list of <see cref="Node"/> from boundary of this graph
		/// </summary>
		/// <returns>
		/// Gets sorted (by coordinates) list of <see cref="Node"/> if this instance represents a polyline graph.
		/// Gets an empty collection if this instance represents a polygon graph
		/// </returns>
		public IList<Node> BoundaryNodes
		{
			get
			{
				// The list is computed on first read and cached. Boundary nodes added after that
				// first read are not included.
				if (m_boundaryNodes == null)
					m_boundaryNodes = m_nodes.GetBoundaryNodes(m_geometryIndex);

				return m_boundaryNodes;
			}
		}

		/// <summary>
		/// Determine the topology location according to the boundary count
		/// </summary>
		/// <param name="boundaryCount"></param>
		/// <returns>
		/// <see cref="TopologyLocation.Boundary"/> if odd count number, otherwise <see cref="TopologyLocation.Interior"/>
		/// </returns>
		public static TopologyLocation DetermineBoundary(int boundaryCount)
		{
			return (IsInBoundary(boundaryCount)) ? TopologyLocation.Boundary : TopologyLocation.Interior;
		}

		/// <summary>
		/// Determine if location is in boundary
		/// </summary>
		/// <param name="boundaryCount"></param>
		/// <returns>
		/// <b>TRUE</b> if odd count number, otherwise <b>FALSE</b>.
		/// </returns>
		public static bool IsInBoundary(int boundaryCount)
		{
			// In C# the sign of % follows the dividend, so -1 % 2 is -1 and a negative odd count
			// returns false. For example, 3 gives true, 4 gives false, and -1 gives false.
			return boundaryCount % 2 == 1;
		}

		internal SegmentIntersector ComputeSelfNodes(bool computeRingSelfIntersectingNodes)
		{
			SegmentIntersector intersector = new SegmentIntersector(true, false);
			MonotoneChainSweepLineIntersector.ComputeEdgesIntersections(m_edges, intersector, !computeRingSelfIntersectingNodes && m_geometry.Dimension == GeometryDimension.Area);

			// This must run after the sweep, because it reads the EdgeIntersections of each edge.
			AddSelfIntersectionNodes();

			return intersector;
		}

		private void AddSelfIntersectionNodes()
		{
			foreach (Edge edge in m_edges)
			{
				TopologyLocation loc = edge.Label.GetLocation(m_geometryIndex);
				foreach (EdgeIntersection ei in edge.EdgeIntersections)
				{
					AddSelfIntersectionNode(ei.Coordinate, loc);
				}
			}
		}

		public bool IsBoundaryNode(Coordinate coordinate)
		{
			Node node;
			if (!m_nodes.TryGetValue(coordinate, out node))
				return false;

			Label label = node.Label;
			if (label != null && label.GetLocation(m_geometryIndex) == TopologyLocation.Boundary)
				return true;

			return false;
		}

		void AddSelfIntersectionNode(Coordinate coordinate, TopologyLocation location)
		{
			// A node already labeled Boundary is left alone. This keeps an intersection at a line
			// end from flipping its parity again.
			if (IsBoundaryNode(coordinate))
				return;

			if (location == TopologyLocation.Boundary && m_useBoundaryDeterminationRule)
				InsertBoundaryCoordinate(coordinate);
			else
				InsertCoordinate(coordinate, location);
		}

		public SegmentIntersector ComputeEdgeIntersections(GeometryGraph g)
		{
			SegmentIntersector intersector = new SegmentIntersector(false, true);
			// The boundary nodes of both graphs are handed to the intersector before the sweep
			// starts.
			intersector.SetBoundaryNodes(this.BoundaryNodes, g.BoundaryNodes);

			MonotoneChainSweepLineIntersector.ComputeEdgesIntersections(m_edges, g.Edges, intersector);

			return intersector;
		}
	}
}
