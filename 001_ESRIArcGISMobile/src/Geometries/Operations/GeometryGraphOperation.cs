
/*
 * Wraps two geometries in a two-element array of geometry graphs, each built with its array
 * position, so later steps reach either input by index.
 */
namespace ESRI.ArcGIS.Mobile.Geometries.Operations
{
    class GeometryGraphOperation
    {
        protected ESRI.ArcGIS.Mobile.Geometries.Graphs.GeometryGraph[] m_graphs;

        public GeometryGraphOperation(IGeometry geometry0, IGeometry geometry1)
        {
            m_graphs = new Geometries.Graphs.GeometryGraph[2];
            m_graphs[0] = new Geometries.Graphs.GeometryGraph(0, geometry0);
            m_graphs[1] = new Geometries.Graphs.GeometryGraph(1, geometry1);
        }

        /// <summary>
        /// Only indexes 0 and 1 exist; any other index throws IndexOutOfRangeException.
        /// </summary>
        public IGeometry GetGeometry(int index)
        {
            return m_graphs[index].Geometry;
        }

    }
}
