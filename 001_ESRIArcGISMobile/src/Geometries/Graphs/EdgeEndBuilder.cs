using System.Collections;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries;

namespace ESRI.ArcGIS.Mobile.Geometries.Graphs
{
    /// <summary>
    /// Utility functions for working with <see cref="EdgeEnd"/>s.
    /// </summary>
    internal static class EdgeEndBuilder
    {
        /// <summary>
        /// Computes the <c>EdgeEnd</c>s for all the edges in a collection.
        /// The edge ends lie in the context of the parent edges' topology.
        /// <remarks>Only <see cref="Edge"/>s with edge intersections are considered as having end points.</remarks>
        /// </summary>
        /// <param name="edges">A collection of edges to be processed.</param>
        /// <returns>A list of <see cref="EdgeEnd"/> instances.</returns>
        public static IList<EdgeEnd> ComputeEdgeEnds(IList<Edge> edges)
        {
            // One shared list collects the ends of every edge, in the order the edges are given.
            List<EdgeEnd> edgeEndList = new List<EdgeEnd>();
            foreach (Edge e in edges)
            {
                ComputeEdgeEnds(e, edgeEndList);
            }
            return edgeEndList;
        }

        /// <summary>
        /// Adds the endpoints of the edge to its <c>EdgeIntersection</c>s and
        /// computes the <c>EdgeEnd</c>s for the edge.
        /// </summary>
        /// <remarks>
        /// The edge ends lie in the context of the parent edges' topology.
        /// </remarks>
        /// <param name="edge">The Edge to compute end points for</param>
        /// <param name="edgeEnds">A list to add EdgeEnds to.</param>
        private static void ComputeEdgeEnds(Edge edge, IList<EdgeEnd> edgeEnds)
        {
            // Endpoints are added before the count check, so an edge with no crossings still
            // yields its two end points as intersections.
            EdgeIntersectionCollection eic = edge.EdgeIntersections;
            eic.AddEndpoints();

            // With no intersections at all there is nothing to anchor an edge end to.
            if (eic.Count == 0)
            {
                return;
            }

            EdgeIntersection eiPrev = null;
            EdgeIntersection eiCurr = null;

            // The walk keeps a sliding window of previous, current and next intersections so each
            // end can stop at a neighbouring intersection on the same segment.
            IEnumerator<EdgeIntersection> eiIt = eic.GetEnumerator();
            eiIt.MoveNext();
            EdgeIntersection eiNext = eiIt.Current;
            bool hasNextEI = true;

            while (hasNextEI)
            {
                eiPrev = eiCurr;
                eiCurr = eiNext;

                if (eiIt.MoveNext())
                {
                    eiNext = eiIt.Current;
                    hasNextEI = true;
                }
                else
                {
                    eiNext = null;
                    hasNextEI = false;
                }

                // A null current entry ends the walk early and drops any ends not yet built.
                if (eiCurr == null)
                {
                    return;
                }

                // Each intersection gets one end pointing back along the edge and one pointing
                // forward; either may be skipped at the edge's extremes.
                CreateEdgeEndBeforeIntersection(edge, edgeEnds, eiCurr, eiPrev);
                CreateEdgeEndAfterIntersection(edge, edgeEnds, eiCurr, eiNext);
            }
        }

        private static void CreateEdgeEndBeforeIntersection(Edge edge,
          IList<EdgeEnd> edgeEnds, EdgeIntersection currentEdgeIntersection, EdgeIntersection previousEdgeIntersection)
        {
            int current = currentEdgeIntersection.SegmentIndex;
            // An intersection lying exactly on a vertex belongs to the previous segment when
            // looking backwards; at vertex 0 there is nothing behind, so no end is made.
            if (currentEdgeIntersection.Distance == 0.0d)
            {
                if (current == 0)
                {
                    return;
                }
                current--;
            }

            // For example, an intersection at distance 0 on segment 3 uses coordinate 2 as the
            // direction point.
            Coordinate p1 = edge.Coordinates[current];
            
            // if there is a previous edge intersection on or after this segment,
            // use its coordinate as the next point of this edge end.
            if (previousEdgeIntersection != null)
            {
                // A previous intersection on or after this segment sits between the two points, so
                // it becomes the nearer direction point.
                if (previousEdgeIntersection.SegmentIndex >= current)
                {
                    p1 = previousEdgeIntersection.Coordinate;
                }
            }


            Label label = new Label(edge.Label);
            // The backward end sees the edge in reverse, so its sides are swapped relative to the
            // edge label.
            label.Flip();

            EdgeEnd ee = new EdgeEnd(edge, currentEdgeIntersection.Coordinate, p1, label);
            edgeEnds.Add(ee);
        }

        private static void CreateEdgeEndAfterIntersection(Edge edge,
          IList<EdgeEnd> edgeEnds,
          EdgeIntersection currentEdgeIntersection,
          EdgeIntersection nextEdgeIntersection)
        {
            // edge intersection list is sorted, so (ei1.SegmentIndex <= ei.SegmentIndex)
            int i = currentEdgeIntersection.SegmentIndex + 1;

            // If there's no more coordinates, and there's no upcoming edge intersection
            if (i >= edge.Coordinates.Count && nextEdgeIntersection == null)
            {
                // At the last coordinate, with no following intersection, nothing lies ahead.
                return;
            }

            // use the next coordinate in the list.
            Coordinate p1 = edge.Coordinates[i];

            // if the next edge intersection lies on the same segment,
            // use its coordinate instead.
            if (nextEdgeIntersection != null)
            {
                // Only a following intersection on the very same segment is nearer than the next
                // vertex.
                if (nextEdgeIntersection.SegmentIndex == currentEdgeIntersection.SegmentIndex)
                {
                    p1 = nextEdgeIntersection.Coordinate;
                }
            }

            // The forward end keeps the edge label unflipped.
            EdgeEnd e = new EdgeEnd(edge, currentEdgeIntersection.Coordinate, p1, new Label(edge.Label));
            edgeEnds.Add(e);
        }

    }
}
