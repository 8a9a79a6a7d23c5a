using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries.Algorithms;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    /// <summary>
    /// MonotoneChains are a way of partitioning the segments of an edge to 
    /// allow for fast searching of intersections.
    /// It has the following properties:
    /// <ul>
    /// <li>the segments within a monotone chain will never intersect each other
    /// <li>the envelope of any contiguous subset of the segments in a monotone chain 
    ///     is simply the envelope of the endpoints of the subset.
    /// </ul>
    /// Property 1 means that there is no need to test pairs of segments from within the 
    /// same monotone chain for intersection.
    /// Property 2 allows 
    /// binary search to be used to find the intersection points of two monotone chains.
    /// For many types of real-world data, these properties eliminate a large number of 
    /// segment comparisons, producing substantial speed gains.
    /// </summary>
    internal class MonotoneChains
    {
        private Edge m_edge;
        private readonly List<int> m_chainStartIndexList = new List<int>();
        /// <summary>
        /// Initializes a new instance of the <see cref="MonotoneChains"/> class.
        /// </summary>
        /// <param name="edge">The edge.</param>
        public MonotoneChains(Edge edge)
        {
            // Keep a reference to Edge which this object belongs to
            m_edge = edge;

            // Build the monotone chains by segmenting the Edge based on its 
            // quadrant changes
            BuildChainStartIndices(edge.Coordinates);
        }

        private void BuildChainStartIndices(CoordinateCollection coordinates)
        {
            int chainStartIndex = 0;
            m_chainStartIndexList.Add(chainStartIndex);

            // LastIndex is read as the index of the final coordinate. FindChainEndIndex reads
            // start + 1, so the edge needs at least two coordinates.
            int lastIndex = coordinates.LastIndex;
            // Use do-while loop to ensure that we never create empty monotone chains
            // i.e. zero-length chains
            do
            {
                int chainEndIndex = FindChainEndIndex(coordinates, chainStartIndex);
                // Each end index is also the start of the next chain, so neighbouring chains share
                // an endpoint. For 5 points that turn once at index 2, the list is 0, 2, 4.
                m_chainStartIndexList.Add(chainEndIndex);

                // Create the new startIndex for the next chain
                chainStartIndex = chainEndIndex;

            } while (chainStartIndex < lastIndex);
        }

        /// <summary>
        /// Finds the next index in a monotone chain.
        /// </summary>
        /// <param name="coordinates">Collection of <see cref="Coordinate"/> objects.</param>
        /// <param name="chainStartIndex">Starting point of a monotone chain.</param>
        /// <returns>Return the index of the next monotone chain start.</returns>
        private static int FindChainEndIndex(CoordinateCollection coordinates, int chainStartIndex)
        {
            // Determine quadrant for chain. MonotoneChain
            int chainQuadrant = QuadrantLocator.ComputeQuadrantLocation(
                    coordinates[chainStartIndex],
                    coordinates[chainStartIndex + 1]);
            // The first segment sets the quadrant. The scan starts at the second segment and stops
            // at the first one in another quadrant.
            int nextChainIndex = chainStartIndex + 2;
            int lastIndex = coordinates.LastIndex;
            for (; nextChainIndex <= lastIndex; nextChainIndex++)
            {
                if (QuadrantLocator.ComputeQuadrantLocation(
                        coordinates[nextChainIndex - 1],
                        coordinates[nextChainIndex])
                    != chainQuadrant)
                    break;
            }
            // The vertex before the break, or the last vertex when the whole rest of the edge
            // stays in one quadrant.
            return nextChainIndex - 1;
        }

        /// <summary>
        /// Gets a list of <see cref="ChainStartIndex"/>.
        /// </summary>
        /// <value>The monotone chain start index list.</value>
        public IList<int> ChainStartIndexList
        {
            get
            {
                return m_chainStartIndexList;
            }
        }
        /// <summary>
        /// Gets the edge.
        /// </summary>
        /// <value>The edge.</value>
        public Edge Edge
        {
            get
            {
                return m_edge;
            }
        }

        /// <summary>
        /// Gets the min X from the monotone chain.
        /// </summary>
        /// <param name="chainIndex">Index of the chain.</param>
        public double GetMinX(int chainIndex)
        {
            // A chain is monotone, so its x range comes from its two endpoints. The last valid
            // chainIndex is the list count minus 2.
            double x1 = m_edge.Coordinates[m_chainStartIndexList[chainIndex]].X;
            double x2 = m_edge.Coordinates[m_chainStartIndexList[chainIndex + 1]].X;
            return x1 < x2 ? x1 : x2;
        }

        /// <summary>
        /// Gets the max X from the monotone chain.
        /// </summary>
        /// <param name="chainIndex">Index of the chain.</param>
        public double GetMaxX(int chainIndex)
        {
            double x1 = m_edge.Coordinates[m_chainStartIndexList[chainIndex]].X;
            double x2 = m_edge.Coordinates[m_chainStartIndexList[chainIndex + 1]].X;
            return x1 > x2 ? x1 : x2;
        }
    }
}
