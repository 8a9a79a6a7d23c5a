/*
 * Finds how pairs of 2D line segments, one from a primary feature and one from a secondary
 * feature, meet, and records the result in shared per-line arrays and a growing list of
 * intersection points. A caller sets ovlinetestdata2D.m_ov to a LOVDATA whose pf and sf hold the
 * two features and whose arrays are sized for their lines, then calls linetest with each segment
 * pair to compare. Each call may flag lines as common, set bits in pcflag, mark shells as sected
 * and append up to two INTERSECTPOINT entries at ipbase[iintersect_point]. The comparers order
 * SgIntPoint values and the collected intersection points, grouping points by owning feature and
 * line and then by distance along that line.
 */
namespace SolriRo.loverlay
{
    using System;
    using System.Collections.Generic;

    #region "loverlay.cs"

    /// <summary>
    /// Shared state for one overlay run between the primary feature pf and the secondary feature
    /// sf; linetest reads and writes it across calls, so results accumulate until the caller resets
    /// or consumes them.
    /// </summary>
    class LOVDATA
    {
        /// <summary>
        /// Per primary line: set to PLC_COMMON when linetest finds that line sharing an endpoint,
        /// overlap or touch with a secondary line; markbase2 and common2 do the same for secondary
        /// lines, and the common arrays count such hits as bytes.
        /// </summary>
        public byte[] markbase1;
        public byte[] common1;
        /// <summary>
        /// Indexed by iline1 and iline1 + 1, so it needs one entry more than the last primary line
        /// index; bit 1 marks a contact that falls exactly on the first or second end of the
        /// primary segment, and bit 2 is set in several overlap cases.
        /// </summary>
        public byte[] pcflag;
        public byte[] markbase2;
        public byte[] common2;
        /// <summary>
        /// Output buffer for intersection points; linetest writes at index iintersect_point and
        /// then advances it, so the array must leave room for two more entries before each call or
        /// an IndexOutOfRangeException follows.
        /// </summary>
        public INTERSECTPOINT[] ipbase;
        /// <summary>
        /// Count of filled ipbase entries and the index of the next free slot.
        /// </summary>
        public int iintersect_point;
        public int operation;
        public int touching;
        public int threeD;
        /// <summary>
        /// Both feature specs are created here, so pf and sf are never null after construction,
        /// though their point and shell data must still be filled before linetest runs.
        /// </summary>
        public SE_FEATURESPEC pf;
        public SE_FEATURESPEC sf;
        public LOVDATA()
        {
            pf = new SE_FEATURESPEC();
            sf = new SE_FEATURESPEC();
        }
    }

    /// <summary>
    /// Orders points lexicographically by x, then y, then z, then m, smallest first; for example
    /// (1,5) sorts before (2,0) because x is compared first.
    /// </summary>
    class ovSdepsort : IComparer<SgIntPoint>
    {
        /// <summary>
        /// Returns 0 only when all four coordinates are equal, so equal points group together after
        /// a sort.
        /// </summary>
        public virtual int Compare(SgIntPoint a, SgIntPoint b)
        {
            int ret;
            if (a.x != b.x)
            {
                ret = (a.x >= b.x) ? 1 : -1;
            }
            else if (a.y != b.y)
            {
                ret = (a.y >= b.y) ? 1 : -1;
            }
            else if (a.z != b.z)
            {
                ret = (a.z >= b.z) ? 1 : -1;
            }
            else if (a.m != b.m)
            {
                ret = (a.m >= b.m) ? 1 : -1;
            }
            else
            {
                ret = 0;
            }
            return ret;
        }
    }

    /// <summary>
    /// Orders intersection points for a 2D walk: all points with nonzero bPF come before those with
    /// zero bPF, then by ifrompt ascending, then by squared distance from frompt, so points on one
    /// line appear in the order met from its start.
    /// </summary>
    class ovIpsort2D : IComparer<INTERSECTPOINT>
    {
        public virtual int Compare(INTERSECTPOINT a, INTERSECTPOINT b)
        {
            int ret;
            // Only zero versus nonzero bPF matters here, so any nonzero option value groups with
            // the others.
            if (a.bPF != 0 && b.bPF == 0)
            {
                ret = -1;
            }
            else if (a.bPF == 0 && b.bPF != 0)
            {
                ret = 1;
            }
            else if (a.ifrompt != b.ifrompt)
            {
                ret = (a.ifrompt >= b.ifrompt) ? 1 : -1;
            }
            else if (a.ip.x == b.ip.x && a.ip.y == b.ip.y)
            {
                if (a.type != b.type)
                {
                    ret = (a.type <= b.type) ? 1 : -1;
                }
                else
                {
                    ret = 0;
                }
            }
            else
            {
                // Squared distances avoid a square root and keep the same order; for frompt (0,0),
                // ip (3,4) gives 25 and ip (1,1) gives 2, so (1,1) sorts first.
                double e, d, tmp1, tmp2;
                e = a.ip.x - a.frompt.x;
                d = a.ip.y - a.frompt.y;
                tmp1 = e * e + d * d;
                e = b.ip.x - b.frompt.x;
                d = b.ip.y - b.frompt.y;
                tmp2 = e * e + d * d;
                // Exactly equal distances at different positions fall back to the same
                // type-descending rule used for coincident points.
                if (tmp1 != tmp2)
                {
                    ret = (tmp1 < tmp2) ? -1 : 1;
                }
                else if (a.type != b.type)
                {
                    ret = (a.type <= b.type) ? 1 : -1;
                }
                else
                {
                    ret = 0;
                }
            }
            return ret;
        }
    }

    /// <summary>
    /// Same ordering as ovIpsort2D, except that coincidence also compares z and the distance
    /// includes the z offset from fromz, the z of the starting point.
    /// </summary>
    class ovIpsort3D : IComparer<INTERSECTPOINT>
    {
        public virtual int Compare(INTERSECTPOINT a, INTERSECTPOINT b)
        {
            int ret;
            if (a.bPF != 0 && b.bPF == 0)
            {
                ret = -1;
            }
            else if (a.bPF == 0 && b.bPF != 0)
            {
                ret = 1;
            }
            else if (a.ifrompt != b.ifrompt)
            {
                ret = (a.ifrompt >= b.ifrompt) ? 1 : -1;
            }
            else if (a.ip.x == b.ip.x && a.ip.y == b.ip.y && a.ip.z == b.ip.z)
            {
                if (a.type != b.type)
                {
                    ret = (a.type <= b.type) ? 1 : -1;
                }
                else
                {
                    ret = 0;
                }
            }
            else
            {
                double d1, d2, d3, tmp1, tmp2;
                d1 = a.ip.x - a.frompt.x;
                d2 = a.ip.y - a.frompt.y;
                // The start z comes from fromz rather than frompt, so fromz must hold the z of the
                // line's first vertex for this distance to be meaningful.
                d3 = a.ip.z - a.fromz;
                tmp1 = d1 * d1 + d2 * d2 + d3 * d3;
                d1 = b.ip.x - b.frompt.x;
                d2 = b.ip.y - b.frompt.y;
                d3 = b.ip.z - b.fromz;
                tmp2 = d1 * d1 + d2 * d2 + d3 * d3;
                if (tmp1 != tmp2)
                {
                    ret = (tmp1 < tmp2) ? -1 : 1;
                }
                else if (a.type != b.type)
                {
                    ret = (a.type <= b.type) ? 1 : -1;
                }
                else
                {
                    ret = 0;
                }
            }
            return ret;
        }
    }

    /// <summary>
    /// Segment-pair test for the 2D overlay; it works entirely through m_ov, which must be set
    /// before linetest is called.
    /// </summary>
    class ovlinetestdata2D : linetestdatabase
    {
        public LOVDATA m_ov;
        /// <summary>
        /// Classifies how primary segment iline1 and secondary segment iline2 meet: shared or
        /// coincident endpoints, a degenerate point segment, an endpoint lying on the other
        /// segment, or a proper crossing. It writes flags and intersection points into m_ov. Every
        /// path returns 0.
        /// </summary>
        public override int linetest(ref SE_COMPLINE compLine)
        {
            SE_FEATURESPEC pf;
            SE_FEATURESPEC sf;
            LOVDATA ov = m_ov;
            pf = ov.pf;
            sf = ov.sf;
            int ret, pshell, sshell, flag, found = 0;
            long firstz = 0;
            long firstz2 = 0;
            pshell = compLine.ishell1;
            sshell = compLine.ishell2;
            SgSimpleIntLine plinea = default(SgSimpleIntLine);
            SgSimpleIntLine slinea = default(SgSimpleIntLine);
            getLine(ref plinea, pf.feat.pt, compLine.iline1);
            getLine(ref slinea, sf.feat.pt, compLine.iline2);
            // fromz for each recorded point is the z of the segment's first vertex when the
            // feature has z values, and 0 otherwise.
            if (pf.feat.zpt != null)
            {
                firstz = pf.feat.zpt[compLine.iline1];
            }
            if (sf.feat.zpt != null)
            {
                firstz2 = sf.feat.zpt[compLine.iline2];
            }
            // found is a bit mask of coincident endpoints: 1 for p1 = s1, 2 for p1 = s2, 4 for p2
            // = s1, 8 for p2 = s2.
            if (plinea.p1.x == slinea.p1.x && plinea.p1.y == slinea.p1.y)
            {
                found |= 1;
            }
            if (plinea.p1.x == slinea.p2.x && plinea.p1.y == slinea.p2.y)
            {
                found |= 2;
            }
            if (plinea.p2.x == slinea.p1.x && plinea.p2.y == slinea.p1.y)
            {
                found |= 4;
            }
            if (plinea.p2.x == slinea.p2.x && plinea.p2.y == slinea.p2.y)
            {
                found |= 8;
            }
            // Subtracting 3 maps the multi-bit masks onto the cases below: found 5 and 10 become 2
            // and 7, found 3 and 12 become 0 and 9, and found 6, 9 and 15 become 3, 6 and 12;
            // found values 0, 1, 2, 4 and 8 go to default.
            flag = found;
            flag -= 3;
            switch (flag)
            {
                // Both primary endpoints match the same secondary endpoint, so the primary segment
                // is a single point on the secondary end; only the primary line is flagged common.
                case 2:
                case 7:

                    ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                    ov.common1[compLine.iline1]++;
                    ov.pcflag[compLine.iline1 + 1] |= 2;
                    pf._shells[pshell].sected = (byte)1;
                    ret = 0;
                    break;

                // Both secondary endpoints match the same primary endpoint, so the secondary
                // segment collapses to a point; only the secondary line is flagged.
                case 0:
                case 9:

                    ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                    ov.common2[compLine.iline2]++;
                    sf._shells[sshell].sected = (byte)1;
                    ret = 0;
                    break;


                // The segments are identical (found 9), reversed (found 6), or both collapse to
                // the same point (found 15), so both lines are flagged common and both shells
                // marked.
                case 3:
                case 6:
                case 12:
                    ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                    ov.common1[compLine.iline1]++;
                    ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                    ov.common2[compLine.iline2]++;
                    ov.pcflag[compLine.iline1 + 1] |= 2;
                    sf._shells[sshell].sected = (byte)1;
                    pf._shells[pshell].sected = (byte)1;
                    ret = 0;
                    break;

                // No endpoint pair fully explains the contact: found is 0 or a single bit.
                default:
                    ENVELOPE penv, senv;

                    // Axis-aligned bounding boxes of both segments, used for the degenerate tests
                    // here and the overlap tests further down.
                    penv.minx = Math.Min(plinea.p1.x, plinea.p2.x);
                    penv.maxx = Math.Max(plinea.p1.x, plinea.p2.x);
                    penv.miny = Math.Min(plinea.p1.y, plinea.p2.y);
                    penv.maxy = Math.Max(plinea.p1.y, plinea.p2.y);
                    senv.minx = Math.Min(slinea.p1.x, slinea.p2.x);
                    senv.maxx = Math.Max(slinea.p1.x, slinea.p2.x);
                    senv.miny = Math.Min(slinea.p1.y, slinea.p2.y);
                    senv.maxy = Math.Max(slinea.p1.y, slinea.p2.y);
                    //	２線分が点にまで縮退していたら、特別な処理をおこなう
                    if (penv.minx == penv.maxx && penv.miny == penv.maxy)
                    {
                        // A primary segment that is one point counts as common only when getsense
                        // is nonzero for that point against the secondary segment; nothing is
                        // added to ipbase.
                        if (getsense(ref slinea, ref plinea.p1) != 0)
                        {
                            ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            ov.common1[compLine.iline1]++;
                            pf._shells[pshell].sected = (byte)1;
                        }
                        ret = 0;
                        break;
                    }
                    else if (senv.minx == senv.maxx && senv.miny == senv.maxy)
                    {
                        // Mirror case: a point-sized secondary segment is tested against the
                        // primary segment.
                        if (getsense(ref plinea, ref slinea.p1) != 0)
                        {
                            ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            ov.common2[compLine.iline2]++;
                            sf._shells[sshell].sected = (byte)1;
                        }
                        ret = 0;
                        break;
                    }

                    // The slot is bound before deciding, but it only counts as written once
                    // iintersect_point is advanced; paths that return early leave it unused.
                    ref INTERSECTPOINT ip = ref ov.ipbase[ov.iintersect_point];
                    // Handles exactly one shared endpoint: found 1, 2, 4 or 8 maps to cases 0, 1,
                    // 3 and 7.
                    switch (found - 1)
                    {
                        // p1 = s1. If the far secondary end s2 passes getsense on the primary
                        // segment it becomes a primary-side point; otherwise the far primary end
                        // p2 is tried on the secondary segment.
                        case 0:

                            if (getsense(ref plinea, ref slinea.p2) != 0)
                            {
                                ip.bPF = 1;
                                ip.ifrompt = compLine.iline1;
                                ip.fromz = firstz;
                                ip.ip.x = slinea.p2.x;
                                ip.ip.y = slinea.p2.y;
                                ip.ip.z = 0;
                                ip.ip.m = 0;
                                ip.type = (int)IntersectType.IP_TOUCH;
                                ov.iintersect_point++;
                            }
                            else
                            {
                                if (getsense(ref slinea, ref plinea.p2) != 0)
                                {
                                    ip.bPF = 0;
                                    ip.ifrompt = compLine.iline2;
                                    ip.fromz = firstz2;
                                    ip.ip.x = plinea.p2.x;
                                    ip.ip.y = plinea.p2.y;
                                    ip.ip.z = 0;
                                    ip.ip.m = 0;
                                    ip.type = (int)IntersectType.IP_TOUCH;
                                    ov.iintersect_point++;
                                }
                                else
                                {
                                    // Neither far end passes getsense, so the segments meet only
                                    // at p1; bit 1 on pcflag[iline1] records that touch and no
                                    // point is stored.
                                    ov.pcflag[compLine.iline1] |= 1;
                                    return 0;
                                }
                            }
                            // Reached only when a point was stored; both shells are marked and
                            // both lines flagged and counted.
                            sf._shells[compLine.ishell2].sected = (byte)1;
                            pf._shells[compLine.ishell1].sected = (byte)1;
                            ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            ov.common1[compLine.iline1]++;
                            ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            ov.common2[compLine.iline2]++;
                            return 0;


                        // p1 = s2, so the far ends to test are s1 and p2; here the secondary-side
                        // point is typed IP_TOUCH_COMMON with common set.
                        case 1:

                            if (getsense(ref plinea, ref slinea.p1) != 0)
                            {
                                ip.bPF = 1;
                                ip.ifrompt = compLine.iline1;
                                ip.fromz = firstz;
                                ip.ip.x = slinea.p1.x;
                                ip.ip.y = slinea.p1.y;
                                ip.ip.z = 0;
                                ip.ip.m = 0;
                                ip.type = (int)IntersectType.IP_TOUCH;
                                ov.iintersect_point++;
                                // This branch flags the secondary line without incrementing
                                // common2, unlike case 0.
                                ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            }
                            else
                            {
                                if (getsense(ref slinea, ref plinea.p2) != 0)
                                {
                                    ip.bPF = 0;
                                    ip.ifrompt = compLine.iline2;
                                    ip.fromz = firstz2;
                                    ip.ip.x = plinea.p2.x;
                                    ip.ip.y = plinea.p2.y;
                                    ip.ip.z = 0;
                                    ip.ip.m = 0;
                                    ip.type = (int)IntersectType.IP_TOUCH_COMMON;
                                    ip.common = 1;
                                    ov.iintersect_point++;
                                }
                                else
                                {
                                    ov.pcflag[compLine.iline1] |= 1;
                                    return 0;
                                }
                            }
                            sf._shells[compLine.ishell2].sected = (byte)1;
                            pf._shells[compLine.ishell1].sected = (byte)1;
                            ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            ov.common1[compLine.iline1]++;
                            return 0;


                        // p2 = s1, the mirror of case 1: the far ends tested are s2 and p1, and a
                        // miss sets bit 1 on pcflag[iline1 + 1] because the touch is at p2.
                        case 3:

                            if (getsense(ref plinea, ref slinea.p2) != 0)
                            {
                                ip.bPF = 1;
                                ip.ifrompt = compLine.iline1;
                                ip.fromz = firstz;
                                ip.ip.x = slinea.p2.x;
                                ip.ip.y = slinea.p2.y;
                                ip.ip.z = 0;
                                ip.ip.m = 0;
                                ip.type = (int)IntersectType.IP_TOUCH_COMMON;
                                ip.common = 1;
                                ov.iintersect_point++;
                            }
                            else
                            {
                                if (getsense(ref slinea, ref plinea.p1) != 0)
                                {
                                    ip.bPF = 0;
                                    ip.ifrompt = compLine.iline2;
                                    ip.fromz = firstz2;
                                    ip.ip.x = plinea.p1.x;
                                    ip.ip.y = plinea.p1.y;
                                    ip.ip.z = 0;
                                    ip.ip.m = 0;
                                    ip.type = (int)IntersectType.IP_TOUCH;
                                    ov.iintersect_point++;
                                    ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                                }
                                else
                                {
                                    ov.pcflag[compLine.iline1 + 1] |= 1;
                                    return 0;
                                }
                            }
                            sf._shells[compLine.ishell2].sected = (byte)1;
                            pf._shells[compLine.ishell1].sected = (byte)1;
                            // After either stored point, the secondary line is flagged and
                            // counted; only the p1 branch also flagged the primary line.
                            ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            ov.common2[compLine.iline2]++;
                            return 0;


                        // p2 = s2: both possible points are IP_TOUCH_COMMON, and each branch flags
                        // only the other feature's line, with no common counters changed.
                        case 7:

                            if (getsense(ref plinea, ref slinea.p1) != 0)
                            {
                                ip.bPF = 1;
                                ip.ifrompt = compLine.iline1;
                                ip.fromz = firstz;
                                ip.ip.x = slinea.p1.x;
                                ip.ip.y = slinea.p1.y;
                                ip.ip.z = 0;
                                ip.ip.m = 0;
                                ip.type = (int)IntersectType.IP_TOUCH_COMMON;
                                ip.common = 1;
                                ov.iintersect_point++;
                                ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            }
                            else
                            {
                                if (getsense(ref slinea, ref plinea.p1) != 0)
                                {
                                    ip.bPF = 0;
                                    ip.ifrompt = compLine.iline2;
                                    ip.fromz = firstz2;
                                    ip.ip.x = plinea.p1.x;
                                    ip.ip.y = plinea.p1.y;
                                    ip.ip.z = 0;
                                    ip.ip.m = 0;
                                    ip.type = (int)IntersectType.IP_TOUCH_COMMON;
                                    ip.common = 1;
                                    ov.iintersect_point++;
                                    ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                                }
                                else
                                {
                                    ov.pcflag[compLine.iline1 + 1] |= 1;
                                    return 0;
                                }
                            }
                            sf._shells[compLine.ishell2].sected = (byte)1;
                            pf._shells[compLine.ishell1].sected = (byte)1;
                            return 0;
                    }

                    // No shared endpoint remains. pklv collects secondary endpoints for which
                    // getsense on the primary segment is nonzero, and sklv collects primary
                    // endpoints tested against the secondary segment; each holds at most two.
                    int klue, pklue, sklue;
                    SgSimpleIntPoint[] pklv = new SgSimpleIntPoint[2];
                    SgSimpleIntPoint[] sklv = new SgSimpleIntPoint[2];
                    pklue = 0;
                    sklue = 0;
                    if (getsense(ref plinea, ref slinea.p1) != 0)
                    {
                        klue = pklue;
                        pklv[klue] = slinea.p1;
                        pklue++;
                    }
                    if (getsense(ref plinea, ref slinea.p2) != 0)
                    {
                        klue = pklue;
                        pklv[klue] = slinea.p2;
                        pklue++;
                    }
                    if (getsense(ref slinea, ref plinea.p1) != 0)
                    {
                        klue = sklue;
                        sklv[klue] = plinea.p1;
                        sklue++;
                    }
                    if (getsense(ref slinea, ref plinea.p2) != 0)
                    {
                        klue = sklue;
                        sklv[klue] = plinea.p2;
                        sklue++;
                    }
                    //	妥当な stab点が2つ見つかっている場合を考える  。
                    if ((pklue + sklue) == 2)
                    {
                        // Both secondary endpoints pass against the primary segment, so the whole
                        // secondary segment lies along it; two primary-side points are stored,
                        // nearer one first.
                        if (pklue == 2)
                        {
                            ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            ov.common2[compLine.iline2]++;
                            sf._shells[sshell].sected = (byte)1;
                            pf._shells[pshell].sected = (byte)1;
                            // Squared distances from p1 pick the nearer stab point: with p1 (0,0),
                            // pklv[0] (5,0) and pklv[1] (2,0), tmp1 25 is not less than tmp2 4, so
                            // sa = 1 and (2,0) is stored first. Equal distances also choose sa =
                            // 1.
                            double d41, d42, tmp1, tmp2;
                            int pa, sa;
                            d41 = pklv[0].x - plinea.p1.x;
                            d42 = pklv[0].y - plinea.p1.y;
                            tmp1 = d41 * d41 + d42 * d42;
                            d41 = pklv[1].x - plinea.p1.x;
                            d42 = pklv[1].y - plinea.p1.y;
                            tmp2 = d41 * d41 + d42 * d42;
                            if (tmp1 < tmp2)
                            {
                                sa = 0;
                                pa = 1;
                            }
                            else
                            {
                                sa = 1;
                                pa = 0;
                            }

                            // The nearer point starts the shared stretch and is typed
                            // IP_TOUCH_COMMON; the farther point, stored next, is IP_TOUCH.
                            ref INTERSECTPOINT tip = ref ov.ipbase[ov.iintersect_point];
                            tip.bPF = (int)IntersectOption.IP_FIRST_P;
                            tip.ifrompt = compLine.iline1;
                            tip.fromz = firstz;
                            tip.ip.x = pklv[sa].x;
                            tip.ip.y = pklv[sa].y;
                            tip.ip.z = 0;
                            tip.ip.m = 0;
                            tip.type = (int)IntersectType.IP_TOUCH_COMMON;
                            tip.common = 1;
                            ov.iintersect_point++;

                            ref INTERSECTPOINT tip2 = ref ov.ipbase[ov.iintersect_point];
                            tip2.bPF = (int)IntersectOption.IP_FIRST_P;
                            tip2.ifrompt = compLine.iline1;
                            tip2.fromz = firstz;
                            tip2.ip.x = pklv[pa].x;
                            tip2.ip.y = pklv[pa].y;
                            tip2.ip.z = 0;
                            tip2.ip.m = 0;
                            tip2.type = (int)IntersectType.IP_TOUCH;
                            ov.iintersect_point++;
                        }
                        else if (sklue == 2)
                        {
                            // Mirror case: the primary segment lies along the secondary one;
                            // points are ordered by distance from s1 and stored on the secondary
                            // side with IP_FIRST_S.
                            ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                            ov.common1[compLine.iline1]++;
                            ov.pcflag[compLine.iline1 + 1] |= 2;
                            sf._shells[sshell].sected = (byte)1;
                            pf._shells[pshell].sected = (byte)1;
                            double d41, d42, tmp1, tmp2;
                            int pa, sa;
                            d41 = sklv[0].x - slinea.p1.x;
                            d42 = sklv[0].y - slinea.p1.y;
                            tmp1 = d41 * d41 + d42 * d42;
                            d41 = sklv[1].x - slinea.p1.x;
                            d42 = sklv[1].y - slinea.p1.y;
                            tmp2 = d41 * d41 + d42 * d42;
                            if (tmp1 < tmp2)
                            {
                                sa = 0;
                                pa = 1;
                            }
                            else
                            {
                                sa = 1;
                                pa = 0;
                            }

                            ref INTERSECTPOINT tip = ref ov.ipbase[ov.iintersect_point];
                            tip.bPF = (int)IntersectOption.IP_FIRST_S;
                            tip.ifrompt = compLine.iline2;
                            tip.fromz = firstz2;
                            tip.ip.x = sklv[sa].x;
                            tip.ip.y = sklv[sa].y;
                            tip.ip.z = 0;
                            tip.ip.m = 0;
                            tip.type = (int)IntersectType.IP_TOUCH_COMMON;
                            tip.common = 1;
                            ov.iintersect_point++;

                            ref INTERSECTPOINT tip2 = ref ov.ipbase[ov.iintersect_point];
                            tip2.bPF = (int)IntersectOption.IP_FIRST_S;
                            tip2.ifrompt = compLine.iline2;
                            tip2.fromz = firstz2;
                            tip2.ip.x = sklv[pa].x;
                            tip2.ip.y = sklv[pa].y;
                            tip2.ip.z = 0;
                            tip2.ip.m = 0;
                            tip2.type = (int)IntersectType.IP_TOUCH;
                            ov.iintersect_point++;
                        }
                        else
                        {
                            // One stab point on each side: the segments partly overlap, with one
                            // secondary endpoint on the primary segment and one primary endpoint
                            // on the secondary segment.
                            ref INTERSECTPOINT tip = ref ov.ipbase[ov.iintersect_point];
                            sf._shells[sshell].sected = (byte)1;
                            pf._shells[pshell].sected = (byte)1;
                            // Whether p1 lies inside the secondary box decides the primary point's
                            // type; when p1 is outside, the primary line is not flagged and bit 2
                            // is set on pcflag[iline1 + 1] instead.
                            if ((plinea.p1.x >= senv.minx) && (plinea.p1.x <= senv.maxx) &&
                                 (plinea.p1.y >= senv.miny) && (plinea.p1.y <= senv.maxy))
                            {
                                ov.markbase1[compLine.iline1] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                                ov.common1[compLine.iline1]++;
                                tip.type = (int)IntersectType.IP_TOUCH;
                            }
                            else
                            {
                                tip.type = (int)IntersectType.IP_TOUCH_COMMON;
                                tip.common = 1;
                                ov.pcflag[compLine.iline1 + 1] |= 2;
                            }
                            // The primary-side point is the secondary endpoint found on the
                            // primary segment.
                            tip.bPF = (int)IntersectOption.IP_FIRST_P;
                            tip.ifrompt = compLine.iline1;
                            tip.fromz = firstz;
                            tip.ip.x = pklv[0].x;
                            tip.ip.y = pklv[0].y;
                            tip.ip.z = 0;
                            tip.ip.m = 0;
                            ov.iintersect_point++;

                            ref INTERSECTPOINT sip = ref ov.ipbase[ov.iintersect_point];
                            // The same test with s1 against the primary box sets the secondary
                            // point's type; the point stored is the primary endpoint found on the
                            // secondary segment.
                            if ((slinea.p1.x >= penv.minx) && (slinea.p1.x <= penv.maxx) &&
                                 (slinea.p1.y >= penv.miny) && (slinea.p1.y <= penv.maxy))
                            {
                                ov.markbase2[compLine.iline2] = (byte)(int)PlaceCommonVal.PLC_COMMON;
                                ov.common2[compLine.iline2]++;
                                sip.type = (int)IntersectType.IP_TOUCH;
                            }
                            else
                            {
                                sip.type = (int)IntersectType.IP_TOUCH_COMMON;
                                sip.common = 1;
                            }
                            sip.bPF = (int)IntersectOption.IP_FIRST_S;
                            sip.ifrompt = compLine.iline2;
                            sip.fromz = firstz2;
                            sip.ip.x = sklv[0].x;
                            sip.ip.y = sklv[0].y;
                            sip.ip.z = 0;
                            sip.ip.m = 0;
                            ov.iintersect_point++;
                        }
                        ret = 0;
                        break;
                    }
                    // Any other stab count falls through to a plain crossing test using the ZLINE
                    // form of both segments.
                    ZLINE pzline = default(ZLINE);
                    ZLINE szline = default(ZLINE);
                    toZLine(ref pzline, ref plinea);
                    toZLine(ref szline, ref slinea);
                    SgSimpleIntPoint crossp = default(SgSimpleIntPoint);

                    // Only a crossPoint result of 1 yields a point in crossp; any other result
                    // ends the test with nothing recorded.
                    if (crossPoint(ref pzline, ref szline, ref crossp) != 1)
                    {
                        ret = 0;
                        break;
                    }
                    // A crossing exactly at a primary endpoint is not stored as a point; the
                    // matching bit 1 in pcflag is set for p1 or p2 instead.
                    if (crossp.x == plinea.p1.x && crossp.y == plinea.p1.y)
                    {
                        ov.pcflag[compLine.iline1] |= 1;
                    }
                    else if (crossp.x == plinea.p2.x && crossp.y == plinea.p2.y)
                    {
                        ov.pcflag[compLine.iline1 + 1] |= 1;
                    }
                    else
                    {

                        // An interior crossing on the primary segment is stored on the primary
                        // side and marks only the primary shell.
                        ref INTERSECTPOINT p = ref ov.ipbase[ov.iintersect_point];
                        pf._shells[pshell].sected = (byte)1;
                        p.bPF = (int)IntersectOption.IP_FIRST_P;
                        p.type = (int)IntersectType.IP_CROSS;
                        p.ifrompt = compLine.iline1;
                        p.fromz = firstz;
                        p.ip.x = crossp.x;
                        p.ip.y = crossp.y;
                        p.ip.z = 0;
                        p.ip.m = 0;
                        ov.iintersect_point++;
                    }
                    // A crossing at a secondary endpoint stores no secondary point and leaves the
                    // secondary shell unmarked here.
                    if (crossp.x == slinea.p1.x && crossp.y == slinea.p1.y)
                    {
                        ret = 0;
                        break;
                    }
                    else if (crossp.x == slinea.p2.x && crossp.y == slinea.p2.y)
                    {
                        ret = 0;
                        break;
                    }
                    else
                    {

                        // Interior crossing on the secondary segment: the same location is stored
                        // a second time, on the secondary side, so each feature's line gets its
                        // own split point.
                        ref INTERSECTPOINT p = ref ov.ipbase[ov.iintersect_point];
                        sf._shells[sshell].sected = (byte)1;
                        p.bPF = (int)IntersectOption.IP_FIRST_S;
                        p.type = (int)IntersectType.IP_CROSS;
                        p.ifrompt = compLine.iline2;
                        p.fromz = firstz2;
                        p.ip.x = crossp.x;
                        p.ip.y = crossp.y;
                        p.ip.z = 0;
                        p.ip.m = 0;
                        ov.iintersect_point++;
                    }
                    ret = 0;
                    break;
            }
            // ret is 0 on every path through the switch, so callers get no distinction between a
            // hit and a miss from the return value.
            return ret;
        }
    }

    #endregion
}
