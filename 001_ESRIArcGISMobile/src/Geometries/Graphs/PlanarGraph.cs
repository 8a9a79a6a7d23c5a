using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
	/// <summary>
	/// Represent a planar graph of nodes and edges.
	/// </summary>
	class PlanarGraph
	{
		/// <summary>
		/// Nodes contained in this instance of <see cref="PlanarGraph"/>
		/// </summary>
		protected NodeDictionary m_nodes;

		/// <summary>
		/// Edges contained in this instance of <see cref="PlanarGraph"/>
		/// </summary>
		protected List<Edge> m_edges = new List<Edge>();

		/// <summary>
		/// Edge ends contained in this instance of <see cref="PlanarGraph"/>
		/// </summary>
		protected List<EdgeEnd> m_edgeEnds = new List<EdgeEnd>();

		/// <summary>
		/// Hidden ctor for serialize purposes
		/// </summary>
		private PlanarGraph()
		{
		}
		
		/// <summary>
		/// Construct a new instance of <see cref="PlanarGraph"/>
		/// </summary>
		/// <param name="factory">
		/// Builder of new nodes
		/// </param>
		public PlanarGraph(NodeFactory factory)
		{
			// Every node in this graph is created through the given factory.
			m_nodes = new NodeDictionary(factory);
		}

		/// <summary>
		/// Initialize a new nodes with a coordinate and add it to this graph
		/// </summary>
		/// <param name="coordinate">
		/// <see cref="Coordinate"/> that represents the new node.
		/// </param>
		/// <returns></returns>
		protected Node AddNode(Coordinate coordinate)
		{
			// GeometryGraph reads the label of the node returned here to apply the parity rule.
			// That only works if adding an existing coordinate yields the node already stored for
			// it.
			return m_nodes.AddNode(coordinate);
		}		

		/// <summary>
		/// Gets the <see cref="NodeDictionary"/> contained in this instance of <see cref="PlanarGraph"/>
		/// </summary>
		public NodeDictionary Nodes
		{
			get
			{
				return m_nodes;
			}
		}

		/// <summary>
		/// Gets list of <see cref="Edge"/> contained in this instance of <see cref="PlanarGraph"/>
		/// </summary>
		public IList<Edge> Edges
		{
			get
			{
				// This returns the live list; ComputeEdgeIntersections on another graph reads it
				// directly.
				return m_edges;
			}
		}
	}
}
