/*
 * Creates a graph node at a coordinate, passing null as the second argument; NewNode is virtual so
 * a derived factory can return another node type.
 */
namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    internal class NodeFactory
    {
        public virtual Node NewNode(Coordinate coordinate)
        {
            return new Node(coordinate, null);
        }
    }
}
