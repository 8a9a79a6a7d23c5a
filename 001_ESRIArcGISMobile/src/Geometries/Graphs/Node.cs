namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
	internal class Node : GraphElement
	{
		#region Fields

		protected Coordinate m_coordinate;
		protected EdgeEndStar m_edgeEnds;
		#endregion

		#region Constructor

		/// <summary>
		/// Private constructor to avoid its member invocation
		/// </summary>
		private Node() { }

		/// <summary>
		/// Instantiates a node with its coordinate 
		/// </summary>
		/// <param name="coordinate">
		/// The coordinate for the node
		/// </param>
		/// <param name="edges">
		/// edges contain the edges of the node 
		/// </param>
		public Node(Coordinate coordinate, EdgeEndStar edges)
		{
			m_coordinate = coordinate;
			m_edgeEnds = edges;

			// Starts with an empty label for geometry 0.
			m_label = new Label(0, TopologyLocation.Null);
		}

		#endregion

		#region Public methods

		public void Add(EdgeEnd edgeEnd)
		{
			m_edgeEnds.Insert(edgeEnd);
			// Links the end back to this node so both sides refer to each other.
			edgeEnd.Node = this;
		}

		#endregion

		#region Properties

		public bool IsIsolated
		{
			get
			{
				// True when the label covers exactly one geometry.
				return (m_label.GetGeometryCount() == 1);
			}
		}

		public Coordinate Coordinate
		{
			get
			{
				return m_coordinate;
			}
		}

		public EdgeEndStar EdgeEnds
		{
			get
			{
				return m_edgeEnds;
			}
		}

		#endregion

		#region Methods

		public void SetLabel(int geometryIndex, TopologyLocation on)
		{
			if (m_label == null)
			{
				m_label = new Label(geometryIndex, on);
			}
			else
			{
				m_label.SetLocation(geometryIndex, on);
			}
		}

		public void SetLabelBoundary(int geometryIndex)
		{
			// determine the current location for the point (if any)
			TopologyLocation boundary = TopologyLocation.Null;
			if (m_label != null)
			{
				boundary = m_label.GetLocation(geometryIndex);
			}

			// flip the boundary state
			TopologyLocation newLocation;
			// Each time the point is a boundary point again, the state flips, so an even count
			// leaves it Interior; with no prior location it becomes Boundary.
			switch (boundary)
			{
				case TopologyLocation.Boundary:
					newLocation = TopologyLocation.Interior;
					break;

				case TopologyLocation.Interior:
					newLocation = TopologyLocation.Boundary;
					break;

				default:
					newLocation = TopologyLocation.Boundary;
					break;
			}

			m_label.SetLocation(geometryIndex, newLocation);

		}

		#endregion
	}
}
