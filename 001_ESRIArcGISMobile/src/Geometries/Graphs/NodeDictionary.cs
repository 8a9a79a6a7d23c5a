/*
 * Keeps graph nodes sorted by coordinate and creates them through the factory, so each coordinate
 * has at most one node. Edge ends are attached to the node at their coordinate.
 */
using System.Collections.Generic;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    internal class NodeDictionary : SortedList<Coordinate, Node>
    {
        private NodeFactory m_nodeFactory;

        /// <summary>
        /// Being private, the parameterless constructor cannot be called from outside, so outside
        /// code must supply a factory.
        /// </summary>
        private NodeDictionary() { }

        public NodeDictionary(NodeFactory factory) 
        {
            m_nodeFactory = factory;
        }

        public IList<Node> GetBoundaryNodes(int geometryIndex)
        {
            List<Node> endList = new List<Node>();
            foreach (Node node in Values)
            {
                // Returns the nodes on the boundary of the given geometry, in coordinate order.
                if (node.Label.GetLocation(geometryIndex) == TopologyLocation.Boundary)
                    endList.Add(node);
            }
            return endList;
        }

        public Node AddNode(Coordinate coordinate)
        {
            Node node = null;
            // A coordinate already present returns its existing node, so repeated adds share it.
            if (TryGetValue(coordinate, out node)) 
            {
                return node;
            }

            node = m_nodeFactory.NewNode(coordinate);

            Add(coordinate, node);
            return node;
        }

        //Adds the edge end at the specified coordinate.
        public void Add(EdgeEnd e)
        {
            Node node = AddNode(e.Coordinate);
            node.Add(e);
        }
    }
}
