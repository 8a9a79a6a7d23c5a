using System;
using System.Collections.Generic;
using ESRI.ArcGIS.Mobile.Geometries.Graphs;

namespace ESRI.ArcGIS.Mobile.Geometries.Algorithms
{
    /// <summary>
    /// Computes the intersections between segments of <see cref="Edge"/>s
    /// and records them on the edges.
    /// </summary>
    /// <remarks>
    /// Property <see cref="HasProperIntersection"/> is set to <c>true</c> if a proper intersection
    /// which is not at a boundary node has been found.
    /// </remarks>
    internal class SegmentIntersector
    {
        /// <summary>
        /// Both envelopes are reused on every recursion step to avoid allocating new ones.
        /// </summary>
        Envelope m_envelope1 = new Envelope();
        Envelope m_envelope2 = new Envelope();

        /// <summary>
        /// When false, proper crossings still set the flags but are not recorded on the edges.
        /// </summary>
        private bool m_includeProper;

        /// <summary>
        /// When true, any intersection at all, trivial ones included, marks both edges as not
        /// isolated.
        /// </summary>
        private bool m_recordIsolated;
        private bool m_hasProper;
        private bool m_hasProperInterior;

        private IList<Node> m_boundaryNodes1;
        private IList<Node> m_boundaryNodes2;

        public SegmentIntersector(bool includeProper, bool recordIsolated)
        {
            m_includeProper = includeProper;
            m_recordIsolated = recordIsolated;
        }

        /// <summary>
        /// Tests whether a <see cref="SegmentIntersector"/> has
        /// found an intersection at a non-endpoint of at least one input segment.
        /// </summary>
        /// <value>
        /// <c>true</c> if the segment intersector has found at least one proper intersection.
        /// </value>
        public bool HasProperIntersection
        {
            get { return m_hasProper; }
        }

        /// <summary>
        /// Tests whether a <c>SegmentIntersector</c> has
        /// found an intersection at a non-endpoint of at least one input segment.
        /// </summary>
        /// <remarks>
        /// This property should be queried after computing a <c>SegmentIntersector</c>
        /// </remarks>
        /// <value>
        /// <c>true</c> if the SegmentIntersector has found at
        /// least one intersection which is not an endpoint
        /// of either segment.
        /// </value>
        public bool HasProperInteriorIntersection
        {
            get { return m_hasProperInterior; }
        }

        /// <summary>
        /// Determines if two segments are adjacent is one index apart.
        /// </summary>
        /// <param name="i1">The first index.</param>
        /// <param name="i2">The second index.</param>
        /// <returns><c>true</c> if the indices are adjacent; otherwise, <c>false</c>.</returns>
        public static bool AreSegmentsAdjacent(int i1, int i2)
        {
            // Only a difference of exactly one counts; equal indices are not adjacent.
            return Math.Abs(i1 - i2) == 1;
        }

        /// <summary>
        /// Determines if <see cref="LineIntersection"/> is a trivial intersection.
        /// </summary>
        /// <remarks>
        /// Trivial intersections are intersection which occur between adjacent segments in the
        /// same edge, or at the start and end of a ring. They should be ignored for some analysis
        /// (such as self-crossing analysis and end of line touches).
        /// A trivial intersection is either:
        /// <list type="">
        /// <item>Adjacent segments, including any shared vertex</item>
        /// <item>A ring together with segments attached to its start and end.</item>
        /// </list>
        /// </remarks>
        /// <param name="ineIntersection">The current line intersection.</param>
        /// <param name="e0">The first edge.</param>
        /// <param name="segIndex0">The first edge segment index.</param>
        /// <param name="e1">The second edge.</param>
        /// <param name="segIndex1">The second edge segment index.</param>
        /// <returns><c>true</c> if the intersection is trivial.</returns>
        private bool IsIntersectionTrivial(LineIntersection ineIntersection,
          Edge e0, int segIndex0,
          Edge e1, int segIndex1)
        {
            // Trivial intersections can only occur within a single edge.
            if (!Object.ReferenceEquals(e0, e1))
                return false;
            // Collinear overlaps between segments are never treated as trivial, even when
            // adjacent.
            if (ineIntersection.IntersectionType != IntersectionType.Intersection)
                return false;
            if (AreSegmentsAdjacent(segIndex0, segIndex1))
                return true;
            if (!e0.Coordinates.IsARing)
                return false;
            // LastIndex of a ring is the closing point, so the last segment index is LastIndex
            // minus 1; e.g. a 5-point ring closes between segment 0 and segment 3.
            int numPoints = e0.Coordinates.LastIndex;
            if ((segIndex0 == 0 && (segIndex1 + 1) == numPoints) ||
                (segIndex1 == 0 && (segIndex0 + 1) == numPoints))
                return true;
            return false;
        }

        /// <summary>
        /// Recursively finds the intersections between two ranges of edge segments.
        /// </summary>
        /// <param name="edge0"></param>
        /// <param name="fromSegmentIndex0"></param>
        /// <param name="toSegmentIndex0"></param>
        /// <param name="edge1"></param>
        /// <param name="fromSegmentIndex1"></param>
        /// <param name="toSegmentIndex1"></param>
        public void Overlap(Edge edge0, int fromSegmentIndex0, int toSegmentIndex0,
          Edge edge1, int fromSegmentIndex1, int toSegmentIndex1)
        {
            // terminating condition for the recursion
            if (toSegmentIndex0 - fromSegmentIndex0 == 1 && toSegmentIndex1 - fromSegmentIndex1 == 1)
            {
                // Ranges one apart cover exactly one segment each, so they are tested directly.
                Intersect(edge0, fromSegmentIndex0, edge1, fromSegmentIndex1);
                return;
            }

            // Envelopes can't intersect if coordinates don't
            m_envelope1.Initialize(edge0.Coordinates[fromSegmentIndex0], edge0.Coordinates[toSegmentIndex0]);
            m_envelope2.Initialize(edge1.Coordinates[fromSegmentIndex1], edge1.Coordinates[toSegmentIndex1]);
            // Bounding boxes of the range end points only; the range is assumed to be monotone so
            // its end points bound every vertex between them.
            if (!m_envelope1.Intersects(m_envelope2))
                return;

            // overlap not terminated, so recurse
            int mid0 = (fromSegmentIndex0 + toSegmentIndex0) >> 1;
            int mid1 = (fromSegmentIndex1 + toSegmentIndex1) >> 1;
            if (fromSegmentIndex0 < mid0)
            {
                if (fromSegmentIndex1 < mid1) Overlap(edge0, fromSegmentIndex0, mid0, edge1, fromSegmentIndex1, mid1);
                if (mid1 < toSegmentIndex1) Overlap(edge0, fromSegmentIndex0, mid0, edge1, mid1, toSegmentIndex1);
            }
            if (mid0 < toSegmentIndex0)
            {
                if (fromSegmentIndex1 < mid1) Overlap(edge0, mid0, toSegmentIndex0, edge1, fromSegmentIndex1, mid1);
                if (mid1 < toSegmentIndex1) Overlap(edge0, mid0, toSegmentIndex0, edge1, mid1, toSegmentIndex1);
            }
        }

        /// <summary>
        /// Processes the intersections for two segments of the <see cref="Edge"/>s being intersected.
        /// </summary>
        /// <param name="edge0"></param>
        /// <param name="segmentIndex0"></param>
        /// <param name="edge1"></param>
        /// <param name="segmentIndex1"></param>
        public void Intersect(Edge edge0, int segmentIndex0, Edge edge1, int segmentIndex1)
        {
            // A segment always meets itself, so comparing it with itself is skipped.
            if (Object.ReferenceEquals(edge0, edge1) && segmentIndex0 == segmentIndex1)
                return;

            LineIntersection li = LineIntersector.ComputeIntersection(edge0.Coordinates[segmentIndex0],
              edge0.Coordinates[segmentIndex0 + 1],
              edge1.Coordinates[segmentIndex1],
              edge1.Coordinates[segmentIndex1 + 1]);

            if (!li.HasIntersection)
                return;

            // Isolation is recorded before the trivial check, so a ring touching only itself is
            // still marked.
            if (m_recordIsolated)
            {
                edge0.IsNotIsolated = true;
                edge1.IsNotIsolated = true;
            }

            if (IsIntersectionTrivial(li, edge0, segmentIndex0, edge1, segmentIndex1))
                return;

            // Non-proper intersections are always recorded; proper ones only when the constructor
            // asked for them.
            if (m_includeProper || !li.IsProper)
            {
                edge0.AddIntersections(li, segmentIndex0, 0);
                edge1.AddIntersections(li, segmentIndex1, 1);
            }

            // Proper crossings at a boundary node are expected and do not count as interior
            // crossings.
            if (li.IsProper && !IsBoundaryPoint(li, m_boundaryNodes1, m_boundaryNodes2))
            {
                m_hasProper = true;
                m_hasProperInterior = true;
            }

        }

        private static bool IsBoundaryPoint(LineIntersection lineIntersection,
          IEnumerable<Node> boundaryNodes1,
          IEnumerable<Node> boundaryNodes2)
        {
            if (IsBoundaryPoint(lineIntersection, boundaryNodes1))
                return true;
            if (IsBoundaryPoint(lineIntersection, boundaryNodes2))
                return true;
            return false;
        }

        /// <summary>
        /// Determines whether the <see cref="LineIntersection"/>
        /// is at one of the <see cref="Node"/>s in the parameter on this
        /// <see cref="Edge"/>
        /// </summary>
        /// <param name="lineIntersection">The intersection to use.</param>
        /// <param name="boundaryNodes">The boundary nodes to use.</param>
        /// <returns><c>true</c> if the coordinates intersect on an end point;
        ///  otherwise, <c>false</c></returns>
        private static bool IsBoundaryPoint(LineIntersection lineIntersection, IEnumerable<Node> boundaryNodes)
        {
            // Null node lists mean no boundary was set, so no point is treated as a boundary.
            if (boundaryNodes == null)
            {
                return false;
            }

            foreach (Node node in boundaryNodes)
            {
                if (lineIntersection.IsIntersection(node.Coordinate))
                    return true;
            }
            // Did not find an intersection, so all is good.
            return false;
        }


        /// <summary>
        /// Call before intersecting; until then no proper intersection is excluded as a boundary
        /// point.
        /// </summary>
        public void SetBoundaryNodes(IList<Node> boundaryNodes1, IList<Node> boundaryNodes2)
        {
            m_boundaryNodes1 = boundaryNodes1;
            m_boundaryNodes2 = boundaryNodes2;
        }
    }
}
