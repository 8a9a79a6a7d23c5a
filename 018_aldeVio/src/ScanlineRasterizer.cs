/*
 * Fills polygons by scanline: polygon edges are mapped to device space, clipped to a width×height
 * surface, and reported as horizontal pixel spans to a caller-supplied ScanCallback. Edges live in
 * parallel arrays indexed by edge number, holding the fixed-point x, the x step per row, prev/next
 * links and a packed row count. Each edge is first placed in a per-row bucket for the row where it
 * starts. While drawing, rows are walked top to bottom: active edges are stepped and re-sorted,
 * new edges are merged in, and spans between crossings are buffered and flushed.
 * SetRenderingSurface and SetTransform must be called before either Fill method.
 */
using System;

namespace aldeVio
{
    internal sealed class ScanlineRasterizer
    {
        /// <summary>
        /// Current x of each edge in 33.31 fixed point, advanced by m_edgeDX once per scanline.
        /// </summary>
        private DynamicArray<Int64> m_edgeX;
        private DynamicArray<Int64> m_edgeDX;
        /// <summary>
        /// Two ints per edge: slot 2*i is the previous edge and slot 2*i+1 the next, with -1
        /// meaning none. The same links serve first as the start-row bucket lists and then as the
        /// active edge list.
        /// </summary>
        private DynamicArray<Int32> m_edgePREV_NEXT;
        /// <summary>
        /// Low 30 bits hold the number of rows the edge still covers; bit 30 is set when the edge
        /// was reversed, meaning it ran from larger to smaller y, which gives the winding
        /// direction.
        /// </summary>
        private DynamicArray<Int32> m_edgeNYSTEPS;

        /// <summary>
        /// Scratch list of edge indices, reused both by _SortAET and by _AddNewEdgesToAET.
        /// </summary>
        private DynamicArray<int> m_scanlineSortBuffer;
        /// <summary>
        /// Pending spans, three ints each (x start, x end, y); m_scanCount counts spans, not ints.
        /// </summary>
        private int[] m_scanBuffer;

        private Int32 m_scanCount;
        private Int32 m_edgeCount;

        private Transformation2D m_worldToDevice;
        private Envelope2D m_scissorRect;
        /// <summary>
        /// Same y limits as m_scissorRect but unbounded in x, so clipping against it only cuts
        /// edges in y.
        /// </summary>
        private Envelope2D m_scissorRectYBand;

        /// <summary>
        /// One bucket per device row: index of the first edge starting on that row, or -1. Buckets
        /// are emptied as rows are drawn, so the array can be reused by the next fill.
        /// </summary>
        private int[] m_edgeList;

        /// <summary>
        /// Head of the active edge list, kept sorted by current x; -1 when empty. m_AETSize holds
        /// its length.
        /// </summary>
        private int m_AET;
        private int m_AETSize;

        /// <summary>
        /// Row range to scan, clamped to [0, height-1]; kept inverted (m_ymin &gt; m_ymax) while no
        /// edges have been added.
        /// </summary>
        private int m_ymin;
        private int m_ymax;
        private int m_xmin;
        private int m_xmax;
        private int m_maxCoordValue;
        private double m_maxCoordValueD;
        private bool m_bInitialized;
        private ScanCallback m_scanCallback;
        private int m_width;
        private int m_height;

        public ScanlineRasterizer()
        {
            // 0x7FFFFFF is 134217727, i.e. 2^27 - 1. Multiplied by the 2^31 fixed-point factor, it
            // stays well inside Int64.
            m_maxCoordValue = 0x7FFFFFF;
            m_maxCoordValueD = 134217727.0;
            m_ymin = 0;
            m_ymax = 0;
            m_xmax = 0;
            m_xmin = 0;
            m_width = 0;
            m_height = 0;
            m_AET = -1;
            m_bInitialized = false;
            m_scanCount = 0;
        }

        /// <summary>
        /// The scan callback receives every span this rasterizer produces, so it must be set before
        /// filling.
        /// </summary>
        public void SetRenderingSurface(int width, int height, ScanCallback scan)
        {
            m_width = width;
            m_height = height;
            m_scanCallback = scan;
            
            // Pixel centres sit on integer coordinates, so the scissor runs half a pixel beyond
            // them. For a width of 4 it spans x from -0.5 to 3.5, covering pixels 0..3.
            m_scissorRect.xmin = -0.5;
            m_scissorRect.ymin = -0.5;
            m_scissorRect.xmax = m_width - 0.5;
            m_scissorRect.ymax = m_height - 0.5;
            m_scissorRect.Normalize();
            
            m_scissorRectYBand.xmin = Double.NegativeInfinity;
            m_scissorRectYBand.ymin = m_scissorRect.ymin;
            m_scissorRectYBand.xmax = Double.PositiveInfinity;
            m_scissorRectYBand.ymax = m_scissorRect.ymax;
            m_scissorRectYBand.Normalize();
        }

        /// <summary>
        /// Allocates bucket storage lazily. A new bucket array starts all -1, and an existing one
        /// big enough is reused on the assumption that drawing emptied its buckets. The edge arrays
        /// are created once with room for 256 edges and grow as needed.
        /// </summary>
        private void _InitEdgeStruct()
        {
            Int32 i;

            // A reallocation happens only when the surface grew taller than the current bucket
            // array.
            if (m_edgeList == null || m_edgeList.Length < m_height)
            {
                i = m_height;
                m_edgeList = new System.Int32[i];
                for (i = 0; i < m_height; i++)
                {
                    m_edgeList[i] = -1;
                }

            }

            if (!m_bInitialized)
            {
                m_bInitialized = true;

                m_edgeX = new DynamicArray<Int64>(256);
                m_edgeDX = new DynamicArray<Int64>(256);
                m_edgePREV_NEXT = new DynamicArray<Int32>(256 * 2);
                m_edgeNYSTEPS = new DynamicArray<Int32>(256);
            }
        }

        private Int32 _GetAETSize()
        {
            return m_AETSize;
        }

        /// <summary>
        /// Writes edge record number m_edgeCount. The arrays only grow, so after a fill resets
        /// m_edgeCount the old slots are overwritten; a new slot is appended only when the edge
        /// count passes the largest seen so far.
        /// </summary>
        private void _AddEdgeToScanline(
                Int64 x,
                Int64 dx,
                Int32 prev,
                Int32 next,
                Int32 nysteps,
                bool reversed)
        {
            Int32 index = m_edgeCount;
            if (m_edgeX.Size() == index)
            {
                m_edgeX.Add(x);
                m_edgeDX.Add(dx);
                m_edgePREV_NEXT.Add(prev);
                m_edgePREV_NEXT.Add(next);
                // A placeholder is appended first so the Set below has a slot to write into.
                m_edgeNYSTEPS.Add(0x00000000);
                Int32 mask = reversed ? 1 : 0;
                // The reversed flag is packed into bit 30 above the row count. Example: a reversed
                // edge covering 5 rows stores (1 << 30) | 5.
                m_edgeNYSTEPS.Set(m_edgeCount, (mask << 30) | nysteps);
            }
            else
            {
                m_edgeX.Set(index, x);
                m_edgeDX.Set(m_edgeCount, dx);
                m_edgePREV_NEXT.Set(m_edgeCount << 1, prev);
                m_edgePREV_NEXT.Set((m_edgeCount << 1) + 1, next);
                Int32 mask = reversed ? 1 : 0;
                m_edgeNYSTEPS.Set(m_edgeCount, (mask << 30) | nysteps);
            }
            m_edgeCount++;
        }

        private Int64 EDGE_GetCurrentX(Int32 edge_index)
        {
            return m_edgeX.Get(edge_index);
        }

        private void EDGE_SetCurrentX(Int32 edge_index, Int64 newval)
        {
            m_edgeX.Set(edge_index, newval);
        }

        private void EDGE_IncCurrentX(Int32 edge_index)
        {
            m_edgeX.Set(edge_index, m_edgeDX.Get(edge_index) + m_edgeX.Get(edge_index));
        }

        private Int64 EDGE_GetDX(Int32 edge_index)
        {
            return m_edgeDX.Get(edge_index);
        }

        private void EDGE_SetDX(Int32 edge_index, Int64 newval)
        {
            m_edgeDX.Set(edge_index, newval);
        }

        private Int32 EDGE_GetPREV(Int32 edge_index)
        {
            // Slot 2*i holds the previous link. For edge 3 that is slot 6, and its next link is in
            // slot 7.
            return m_edgePREV_NEXT.Get(edge_index << 1);
        }

        private void EDGE_SetPREV(Int32 edge_index, Int32 newval)
        {
            m_edgePREV_NEXT.Set(edge_index << 1, newval);
        }

        private Int32 EDGE_GetNEXT(Int32 edge_index)
        {
            return m_edgePREV_NEXT.Get((edge_index << 1) + 1);
        }

        private void EDGE_SetNEXT(Int32 edge_index, Int32 newval)
        {
            m_edgePREV_NEXT.Set((edge_index << 1) + 1, newval);
        }

        private Int32 EDGE_GetDIR(Int32 edge_index)
        {
            return m_edgeNYSTEPS.Get(edge_index) & 0x3FFFFFFF;
        }

        private Int32 EDGE_GetNYSTEPS(Int32 edge_index)
        {
            return m_edgeNYSTEPS.Get(edge_index) & 0x40000000;
        }

        /// <summary>
        /// Packs the direction flag into bit 30 above the row count, using the same layout as
        /// _AddEdgeToScanline.
        /// </summary>
        private void EDGE_SetNYSTEPS(Int32 edge_index, Int32 newval, Int32 dir)
        {
            m_edgeNYSTEPS.Set(edge_index, (dir << 30) | newval);
        }

        /// <summary>
        /// Counts down the rows left on an edge while keeping its direction bit. It returns false
        /// when the count reaches zero, and then leaves the stored value unchanged because the
        /// caller drops the edge from the active list.
        /// </summary>
        private bool EDGE_DecNYSTEPS(Int32 edge_index)
        {
            Int32 nsteps;
            Int32 dir = m_edgeNYSTEPS.Get(edge_index);

            Int32 direction = dir & 0x40000000;
            nsteps = dir & 0x3FFFFFFF;
            byte b = nsteps > 0 ? (byte)1 : (byte)0;
            System.Diagnostics.Debug.Assert(b != 0);
            nsteps--;
            if (nsteps == 0)
                return false;

            m_edgeNYSTEPS.Set(edge_index, (Int32)(nsteps | direction));
            return true;
        }

        /// <summary>
        /// Moves an edge down one row: if rows remain, x advances by dx. Example: x = 2.0 and dx =
        /// 0.5 give 2.5 on the next row. A false return means the edge is finished.
        /// </summary>
        private bool EDGE_Step(Int32 edge_index)
        {
            if (EDGE_DecNYSTEPS(edge_index))
            {
                m_edgeX.Set(edge_index, m_edgeDX.Get(edge_index) + m_edgeX.Get(edge_index));
                return true;
            }
            return false;
        }

        /// <summary>
        /// 2^31: fixed-point values carry 31 fractional bits.
        /// </summary>
        private const Int64 FIXEDPOINT_FACTOR = 2147483648L;
        /// <summary>
        /// One half in fixed point, added before the shift so that conversion to int rounds to the
        /// nearest integer.
        /// </summary>
        private const Int64 FIXEDPOINT_HALF = (1L << 30);

        private Int64 _ToFixedPoint(double v)
        {
            // 2147483648.0 == 2^31
            Int64 d = (Int64)(System.Math.Round(v * FIXEDPOINT_FACTOR));
            // Debug-only check that converting back lands within half a unit of the input, which
            // would fail if the multiplication overflowed Int64.
            byte bCheck = (System.Math.Abs(v - (int)((d + FIXEDPOINT_HALF) >> 31)) < 0.000001 + 0.5) ? (byte)1 : (byte)0;
            System.Diagnostics.Debug.Assert(bCheck != 0);
            return d;
        }

        private Int32 _FromFixedToInt(Int64 fp)
        {
            // Example: 2.5 is stored as 5·2^30. Adding 2^30 gives 6·2^30, and shifting right by 31
            // gives 3. A negative value shifts arithmetically, so -1.5 comes back as -1.
            return (Int32)((fp + FIXEDPOINT_HALF) >> 31);
        }

        /// <summary>
        /// Adds one edge to the bucket of the row where it starts. The end points are ordered by y
        /// so that every edge runs downward, with 'reversed' recording the original direction for
        /// winding fills. The edge is then transformed to device space, rejected or clipped in y,
        /// squashed in x when it lies fully outside, and converted to fixed point. Edges that round
        /// to zero rows are dropped.
        /// </summary>
        private void _AddEdge(Point2D pt0_, Point2D pt1_)
        {
            Point2D pt0 = pt0_;
            Point2D pt1 = pt1_;

            bool reversed = pt0.y > pt1.y ? true : false;
            if (reversed)
            {
                Point2D tmp = pt0;
                pt0 = pt1;
                pt1 = tmp;
            }

            Transformation2D worldToDevice = m_worldToDevice;
            worldToDevice.Transform(ref pt0);
            worldToDevice.Transform(ref pt1);

            // Trivial rejection in Y direction.
            if (pt0.y < m_scissorRect.ymin)
            {
                if (pt1.y < m_scissorRect.ymin)
                    return;
            }
            else if ((pt0.y > m_scissorRect.ymax) && (pt1.y > m_scissorRect.ymax))
            {
                return;
            }

            // Clip entirely in the Y direction
            if (m_scissorRectYBand.ClipLine(ref pt0, ref pt1) != 0)
            {
                // Then trivial rejection in X direction.
                if (pt0.x < m_scissorRect.xmin && pt1.x < m_scissorRect.xmin)
                {
                    Double d = m_scissorRect.xmin - 1.0;
                    pt0.x = d;
                    pt1.x = d;
                }
                else if (pt0.x > m_scissorRect.xmax && pt1.x > m_scissorRect.xmax)
                {
                    Double d = m_scissorRect.xmax + 1.0;
                    pt0.x = d;
                    pt1.x = d;
                }

                //clip to the fixedpoint max and min
                double clipped0x = System.Math.Min(Math.Max(pt0.x, -m_maxCoordValueD), m_maxCoordValueD);
                pt0.x = clipped0x;
                double clipped1x = System.Math.Min(Math.Max(pt1.x, -m_maxCoordValueD), m_maxCoordValueD);
                pt1.x = clipped1x;

                Int64 startedge_x = _ToFixedPoint(clipped0x);
                Int64 start_y = _ToFixedPoint(pt0.y);
                Int64 end_x = _ToFixedPoint(clipped1x);
                Int64 end_y = _ToFixedPoint(pt1.y);
                // Rows are found by rounding. An edge is live on rows start_yi through end_yi - 1,
                // so where two edges meet at a shared vertex the row is counted once.
                Int32 start_yi = (Int32)(Math.Round(pt0.y));
                Int32 end_yi = (Int32)(Math.Round(pt1.y));

                if (start_yi != end_yi)
                {

                    // Done only once an edge is known to be kept, so a fill with no edges leaves
                    // the buckets untouched.
                    _InitEdgeStruct();

                    Int32 ymin = Math.Min(start_yi, m_ymin);
                    Int32 ymax = Math.Max(end_yi, m_ymax);
                    m_ymin = ymin;
                    m_ymax = ymax;

                    // The row range grows to cover this edge but is clamped to [0, height-1], so
                    // _DrawInternal never indexes outside m_edgeList.
                    Int32 minex = m_height - 1;
                    Int32 maxex = m_height - 1;

                    Int32 st_m = (ymin >= 0) ? ymin : 0;
                    st_m = (st_m <= minex) ? st_m : minex;
                    m_ymin = st_m;
                    Int32 en_m = (ymax >= 0) ? ymax : 0;
                    en_m = (en_m <= maxex) ? en_m : maxex;
                    m_ymax = en_m;

                    m_xmin = Math.Min((Int32)Math.Round(pt0.x), m_xmin);
                    m_xmin = Math.Min((Int32)Math.Round(pt1.x), m_xmin);
                    m_xmax = Math.Max((Int32)Math.Round(pt0.x), m_xmax);
                    m_xmax = Math.Max((Int32)Math.Round(pt1.x), m_xmax);

                    // Change in x per device row, which EDGE_Step adds once per row. Example: from
                    // (0,0) to (4,2) this is 2.0.
                    double tdx = (pt1.x - pt0.x) / (pt1.y - pt0.y);
                    Int64 fx_dx = _ToFixedPoint(tdx);

                    Int32 nysteps = end_yi - start_yi;
                    byte bNonZeroYsteps = (nysteps > 0) ? (byte)1 : (byte)0;
                    System.Diagnostics.Debug.Assert(bNonZeroYsteps != 0);

                    // Add the edge record to the list
                    Int32 PREV = -1;
                    Int32 NEXT = m_edgeList[start_yi];
                    m_edgeList[start_yi] = m_edgeCount;
                    if (NEXT >= 0)
                    {
                        m_edgePREV_NEXT.Set(NEXT << 1, m_edgeCount);
                    }
                    else
                        NEXT = -1;

                    Int32 reversedi = reversed ? 1 : 0;
                    _AddEdgeToScanline(startedge_x, fx_dx, PREV, NEXT, nysteps, reversedi != 0);
                }
            }
        }

        /// <summary>
        /// Re-sorts the whole active list by current x. It copies the linked indices into the
        /// scratch buffer, sorts them with ScanlineRasterizerEdgeComparer built on this rasterizer,
        /// and then relinks prev/next in sorted order with the first index as the new head.
        /// </summary>
        private void _SortAET()
        {
            byte bNonNegativeIndex = (m_AET >= 0) ? (byte)1 : (byte)0;
            System.Diagnostics.Debug.Assert(bNonNegativeIndex != 0);
            Int32 index = m_AET;

            if(m_scanlineSortBuffer == null)
            {
                Int32 defaultCapacity = m_AETSize;
                m_scanlineSortBuffer = new DynamicArray<Int32>(defaultCapacity);
            }

            Int32 i;
            Int32 given_xSize = m_AETSize;
            // Sized to the active count so every index can be written with Set; the assert below
            // checks that the list length and m_AETSize agree.
            m_scanlineSortBuffer.Resize(given_xSize);
            i = 0;
            if (index >= 0)
            {
                do
                {
                    m_scanlineSortBuffer.Set(i, index);
                    i++;
                    index = m_edgePREV_NEXT.Get((index << 1) + 1);
                }
                while (index >= 0);
            }

            System.Diagnostics.Debug.Assert(i == m_AETSize);
            ScanlineRasterizerEdgeComparer edgeComparer = new ScanlineRasterizerEdgeComparer(this);

            m_scanlineSortBuffer.GetContainer().Sort(0, i, edgeComparer);

            Int32 x = m_scanlineSortBuffer.Get(0);
            m_AET = x;
            Int32 prev = x;
            // The new head has no predecessor, and the last edge's next link is cut off after the
            // loop, so the list ends with -1 at both ends.
            m_edgePREV_NEXT.Set(x << 1, -1);
            for (int n = 1; n < i; ++n)
            {
                Int32 y = m_scanlineSortBuffer.Get(n);
                m_edgePREV_NEXT.Set(y << 1, prev);
                m_edgePREV_NEXT.Set((prev << 1) + 1, y);
                prev = y;
            }
            m_edgePREV_NEXT.Set((prev << 1) + 1, -1);
        }

        /// <summary>
        /// Resets the row and column range to an inverted state, so the first edge sets it, and
        /// empties both the edge store and the active list.
        /// </summary>
        private void _BuildEdgeListPrepare()
        {
            m_ymin = m_height + 1;
            m_ymax = -1;
            m_xmin = m_width + 1;
            m_xmax = -1;
            m_AET = -1;
            m_edgeCount = 0;
            m_AETSize = 0;
        }

        /// <summary>
        /// Builds edges for a closed ring of count vertices, including a closing edge from the last
        /// vertex back to the first. With fewer than three vertices no edge is added, so the
        /// inverted row range makes drawing a no-op.
        /// </summary>
        private void _BuildEdgeList(Point2D[] convexPoly, Int32 count)
        {
            _BuildEdgeListPrepare();
            if (count < 3)
            {
                return;
            }

            Point2D first = convexPoly[0];
            Point2D pt1 = first;
            Point2D pt2;
            for (Int32 ind = 1; ind < count; ind++)
            {
                pt2 = convexPoly[ind];
                _AddEdge(pt1, pt2);
                pt1 = pt2;
            }

            _AddEdge(pt1, first);
        }

        /// <summary>
        /// Turns every segment of every path in the multipath into an edge. Only straight line
        /// segments are supported; any other segment type raises an internal-error
        /// GeometryException.
        /// </summary>
        private void _BuildEdgeList(MultiPathImpl polygon)
        {
            _BuildEdgeListPrepare();

            Segment currentSeg;
            MultiPathImpl.SegmentIteratorImpl segIter = new MultiPathImpl.SegmentIteratorImpl(polygon);

            while (segIter.NextPath())
            {
                while (segIter.HasNextSegment())
                {
                    currentSeg = segIter.NextSegment();
                    if (currentSeg.GetGeometryType() != Geometry.GeometryType.enumLine)
                    {
                        if (GeometryException.m_assertOnException)
                            System.Diagnostics.Debug.Assert(false);
                        throw new GeometryException(GeometryException.Reason.internal_error);
                    }
                    Point2D start = new Point2D();
                    start.x = currentSeg.m_xStart;
                    start.y = currentSeg.m_yStart;
                    Point2D end = new Point2D();
                    end.x = currentSeg.m_xEnd;
                    end.y = currentSeg.m_yEnd;

                    _AddEdge(start, end);
                }
            }
        }

        // Step all the edges in the active edge list (AET) by one y-step.
        // Returns true if the edge ordering in the x direction has changed.
        private bool _NextScanline()
        {
            // Walks the active list once, from head to tail. NEXT is read before stepping, so
            // unlinking the current edge does not lose the walk position.
            Int32 AETi;
            Int32 NEXT;
            Int32 PREV;
            Int32 AET = m_AET;
            if (AET == -1)
                return false;

            bool changed = false;
            AETi = AET;
            if (AETi >= 0)
            {
                do
                {
                    PREV = m_edgePREV_NEXT.Get((AETi * 2));
                    NEXT = m_edgePREV_NEXT.Get((AETi * 2) + 1);
                    if (EDGE_Step(AETi))
                    {
                        // An edge still active whose new x is left of its predecessor means two
                        // edges crossed, so the caller must re-sort.
                        if (PREV > -1 && (m_edgeX.Get(PREV) > m_edgeX.Get(AETi)))
                            changed = true;
                    }
                    else
                    {
                        // A finished edge is unlinked from both neighbours, and the head moves
                        // when it was the first edge.
                        if (PREV >= 0)
                            m_edgePREV_NEXT.Set((PREV << 1) + 1, NEXT);
                        if (NEXT >= 0)
                            m_edgePREV_NEXT.Set(NEXT << 1, PREV);
                        if (AETi == m_AET)
                            m_AET = NEXT;
                        m_AETSize--;
                    }
                    AETi = NEXT;
                } while (NEXT >= 0);
            }

            return changed;
        }

        // Adds any edges starting on y-scan to the active edge list
        private void _AddNewEdgesToAET(Int32 y)
        {
            if(m_scanlineSortBuffer == null)
            {
                Int32 defaultCapacity = 256;
                m_scanlineSortBuffer = new DynamicArray<int>(defaultCapacity);
            }

            m_scanlineSortBuffer.Clear();
            Int32 NewET;
            Int32 scan_y;
            Int32 next;
            Int32[] m = m_edgeList;
            NewET = m[y];
            m[y] = -1;
            Int32 _size = 0;
            byte NewET_gez = (NewET >= 0) ? (byte)1 : (byte)0;
            System.Diagnostics.Debug.Assert(NewET_gez != 0);
            if (NewET >= 0)
            {            
                do
                {
                    m_scanlineSortBuffer.Add(NewET);
                    _size++;
                    scan_y = m_edgePREV_NEXT.Get((NewET << 1) + 1);
                    NewET = scan_y;
                }
                while (NewET >= 0);
            }
            ScanlineRasterizerEdgeComparer edgeComparer = new ScanlineRasterizerEdgeComparer(this);
            m_scanlineSortBuffer.GetContainer().Sort(0, _size, edgeComparer);
            
            Int32 cur_ea = m_AET;
            Int32 AET_p;
            Int32 AET_n;
            Int32 ea;
            Int32 i = 0;
            bool bAppendRest = true;
            if (cur_ea >= 0)
            {
                bAppendRest = false;
                while (i < _size)
                {
                    ea = m_scanlineSortBuffer.Get(i);

                    // A new edge is placed before the first active edge with a larger x, so ties
                    // keep the active edge first. The walk does not move back, because the new
                    // edges are already in x order.
                    if (m_edgeX.Get(ea) < m_edgeX.Get(cur_ea))
                    {
                        //ea positioned before current
                        AET_n = m_edgePREV_NEXT.Get(cur_ea << 1);
                        m_edgePREV_NEXT.Set(cur_ea << 1, ea);
                        m_edgePREV_NEXT.Set((ea << 1) + 1, cur_ea);
                        m_edgePREV_NEXT.Set(ea << 1, AET_n);
                        if (AET_n == -1)
                        {
                            //ea is first in the AET
                            m_AET = ea;
                        }
                        else
                        {
                            //point last prev -> ea                        
                            m_edgePREV_NEXT.Set((AET_n << 1) + 1, ea);
                        }
                        i++;
                    }
                    else
                    {
                        // The active tail was reached, so every remaining new edge is larger than
                        // all active edges and is appended.
                        AET_p = m_edgePREV_NEXT.Get((cur_ea << 1) + 1);
                        if (AET_p == -1)
                        {
                            bAppendRest = true;
                            break;
                        }
                        cur_ea = AET_p;
                    }
                }
            }

            //the remaining edges are last in the AET :insert last
            if (bAppendRest)
            {
                while (i < _size)
                {
                    next = m_scanlineSortBuffer.Get(i);
                    if (cur_ea >= 0)
                        m_edgePREV_NEXT.Set((cur_ea << 1) + 1, next);
                    else
                        m_AET = next;
                    m_edgePREV_NEXT.Set(next << 1, cur_ea);
                    m_edgePREV_NEXT.Set((next << 1) + 1, -1);
                    cur_ea = next;
                    i++;
                }
            }
            m_AETSize += _size;
        }

        // Executes odd-even scan conversion of AET
        private void _DrawAET(Int32 y, bool bWinding)
        {
            Int32 AET = m_AET;
            if (AET != -1)
            {
                if (m_scanBuffer == null)
                    m_scanBuffer = new Int32[150];
                Int32 eai;
                
                Int32 scanstart_x;
                
                Int32 fp_xing;
                
                Int32 take_emax;
                
                Int32 take_smin;
                
                Int32 windingCount;

                bool bInSpan;

                Int32 count;

                eai = AET;
                bInSpan = false;
                scanstart_x = -m_maxCoordValue;
                windingCount = 0;
                Int32 minex = m_width - 1;
                Int32 maxex = m_width - 1;
                // Continues after any spans already buffered in earlier rows.
                count = m_scanCount * 3;
                while (eai >= 0)
                {
                    // Crossing x rounded to a pixel column, the same way as _FromFixedToInt. The
                    // assert depends on the active list being sorted by x.
                    Int32 xIntRounded = (Int32)(m_edgeX.Get(eai) + FIXEDPOINT_HALF >> 31);
                    byte bCheck = xIntRounded >= scanstart_x ? (byte)1 : (byte)0;
                    System.Diagnostics.Debug.Assert(bCheck != 0);
                    fp_xing = xIntRounded;

                    bool bInside;
                    if (bWinding)
                    {
                        Int32 add = (m_edgeNYSTEPS.Get(eai) & 0x40000000) != 0 ? 1 : -1;
                        windingCount = add + windingCount;
                        bInside = windingCount != 0;
                    }
                    else
                    {
                        // Even-odd toggles the count between 0 and 1. Example: crossings at
                        // columns 2 and 7: the first enters (count 0 to 1) and starts at 2, the
                        // second leaves and emits the span (2, 7, y).
                        bInside = windingCount == 0;
                        windingCount = bInside ? 1 : 0;
                    }

                    if (bInside)
                    {
                        if (!bInSpan)
                            scanstart_x = fp_xing;
                        bInSpan = true;
                    }
                    else
                    {
                        if (bInSpan && scanstart_x < fp_xing)
                        {
                            // Both ends are clamped to [0, width-1]. Example: width 10 and
                            // crossings -3 and 12 give the span (0, 9).
                            if (scanstart_x < 0)
                                take_smin = 0;
                            else
                            {
                                take_smin = scanstart_x <= minex ? scanstart_x : minex;
                            }
                            scanstart_x = take_smin;
                            if (fp_xing < 0)
                                take_emax = 0;
                            else
                            {
                                take_emax = fp_xing <= maxex ? fp_xing : maxex;
                            }
                            m_scanBuffer[count] = take_smin;
                            m_scanBuffer[count + 1] = take_emax;
                            m_scanBuffer[count + 2] = y;
                            m_scanCount++;
                            count += 3;
                            // The buffer fills exactly when count reaches the length, because each
                            // span adds exactly 3 ints and the length is a multiple of 3.
                            if (count == m_scanBuffer.Length)
                            {
                                // _FlushScans resets m_scanCount, which matches setting count back
                                // to 0 here.
                                _FlushScans();
                                count = 0;
                            }
                        }
                        bInSpan = false;
                    }
                    eai = m_edgePREV_NEXT.Get((eai << 1) + 1);
                }
            }
        }

        /// <summary>
        /// Scans rows m_ymin..m_ymax in order. For each row it first steps the edges already active
        /// and re-sorts them if they crossed, then merges edges starting on this row, then emits
        /// spans. A new edge is therefore drawn on its start row before it is first stepped. Spans
        /// still buffered at the end are sent in one last flush.
        /// </summary>
        private void _DrawInternal(bool bWinding)
        {
            Int32 ymin = m_ymin;
            if (ymin <= m_ymax)
            {
                do
                {
                    if (_NextScanline()) // returns true (when order of edges in the x direction has changed)
                    {
                        //resort the AET in x order
                        _SortAET();
                    }
                    Int32[] m = m_edgeList;
                    // Add any edges starting on y-scan to the active edge list (AET)
                    if (m[ymin] >= 0)
                    {
                        _AddNewEdgesToAET(ymin);
                    }
                    if (m_AET >= 0)
                    {
                        _DrawAET(ymin, bWinding);
                    }
                    ymin++;
                }
                while (ymin <= m_ymax);
            }
            Int32 scancount = m_scanCount;
            if (scancount != 0)
            {
                m_scanCallback.Flush(m_scanBuffer, scancount);
                m_scanCount = 0;
            }
        }

        /// <summary>
        /// Sends the buffered spans to the callback and starts a new batch; does nothing when no
        /// span is pending.
        /// </summary>
        private void _FlushScans()
        {
            Int32 scancount = m_scanCount;
            if (scancount != 0)
            {
                m_scanCallback.Flush(m_scanBuffer, scancount);
                m_scanCount = 0;
            }
        }

        /// <summary>
        /// Point filling is not supported: it always raises an internal-error GeometryException.
        /// </summary>
        public void FillPoints(MultiPointImpl multiPoint, Double tolerance)
        {
            if (GeometryException.m_assertOnException)
                System.Diagnostics.Debug.Assert(false);
            throw new GeometryException(GeometryException.Reason.internal_error);
        }

        /// <summary>
        /// bWinding selects nonzero winding; false uses the even-odd rule.
        /// </summary>
        public void FillMultiPath(MultiPathImpl polygon, bool bWinding)
        {
            m_scanCount = 0;
            m_edgeCount = 0;
            _BuildEdgeList(polygon);
            _DrawInternal(bWinding);
        }

        /// <summary>
        /// Always uses the even-odd rule, which gives the same result as winding for a convex
        /// polygon.
        /// </summary>
        public void FillConvexPolygon(Point2D[] fan, Int32 vertexCount)
        {
            m_scanCount = 0;
            m_edgeCount = 0;
            _BuildEdgeList(fan, vertexCount);

            _DrawInternal(false);
        }

        /// <summary>
        /// Maps world coordinates to device pixels. It is applied to every edge at the time the
        /// edge is added, so it must be set before filling.
        /// </summary>
        public void SetTransform(Transformation2D worldToDevice)
        {
            m_worldToDevice = worldToDevice;
        }

        /// <summary>
        /// Orders two edges by current fixed-point x: -1, 0 or 1. Edges at equal x compare equal.
        /// </summary>
        internal Int32 _CompareEdges(Int32 i1, Int32 i2)
        {
            Int32 returnV;
            Int64 edgeX1 = m_edgeX.Get(i1);
            Int64 edgeX2 = m_edgeX.Get(i2);
            if (edgeX1 < edgeX2)
            {
                returnV = -1;
            }
            else if (edgeX1 == edgeX2)
            {
                returnV = 0;
            }
            else
            {
                returnV = 1;
            }
            return returnV;
        }

        /// <summary>
        /// Receives batches of spans; scans holds count triples of (x start, x end, y), with x
        /// already clamped to [0, width-1].
        /// </summary>
        public abstract class ScanCallback
        {
            public abstract void Flush(int[] scans, int count);
        }
    }

}
