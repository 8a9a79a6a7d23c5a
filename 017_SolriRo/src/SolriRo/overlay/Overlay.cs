/*
 * Holds the shared data and pairwise segment tests for a polygon overlay. Each linetest gets an
 * SE_COMPLINE that names one pf segment and one sf segment, plus the shell each belongs to. It
 * looks for shared endpoints, endpoints lying on the other segment, and true crossings. What it
 * finds is written into the owning data object: flag bytes in the markbase arrays, split points
 * appended to ipbase at iintersect_point, and sected on the touched shells. The 2D test works on
 * OVDATA and the 3D test on LOVDATA, which also compares z; the comparer classes sort intersection
 * points, line records, vectors and shells.
 */
using System;
using System.Collections.Generic;

namespace SolriRo.overlay
{

    /// <summary>
    /// A line record that names its points by index; a picks the array the indices refer to, so the
    /// record holds no coordinates and can only be read against the OVDATA it was built from.
    /// </summary>
    struct OV_LDEX
    {
        public byte a;		/*0:pf,1:sf,2:ipline */
        public int ip1;		/*start point of line */
        public int ip2;		/*end point of line */
        public int imid;	/*middle point of line */
        public int index;
        public byte type;
        public byte delflag;
        public byte ndelflag;
        public int used;
        public int canned;
        public int sected;
        public int selfonly;

        /// <summary>
        /// Returns point i from the array chosen by a; any value of a other than 0, 1 or 2 gives a
        /// default point. i must be a valid index into that array, since nothing here checks the
        /// range.
        /// </summary>
        public SgSimpleIntPoint pi(int i, OVDATA m)
        {
            switch (a)
            {
                case 0:
                    return m.pf.feat.pt[i];
                case 1:
                    return m.sf.feat.pt[i];
                case 2:
                    return m.ipstringbase[i];
            }
            return new SgSimpleIntPoint();
        }
        /// <summary>
        /// p1, p2 and mid resolve the stored ip1, ip2 and imid the same way pi resolves i; ovLbcomp
        /// uses them as its sort keys.
        /// </summary>
        public SgSimpleIntPoint p1(OVDATA m)
        {
            switch (a)
            {
                case 0:
                    return m.pf.feat.pt[ip1];
                case 1:
                    return m.sf.feat.pt[ip1];
                case 2:
                    return m.ipstringbase[ip1];
            }
            return new SgSimpleIntPoint();
        }
        public SgSimpleIntPoint p2(OVDATA m)
        {
            switch (a)
            {
                case 0:
                    return m.pf.feat.pt[ip2];
                case 1:
                    return m.sf.feat.pt[ip2];
                case 2:
                    return m.ipstringbase[ip2];
            }
            return new SgSimpleIntPoint();
        }
        public SgSimpleIntPoint mid(OVDATA m)
        {
            switch (a)
            {
                case 0:
                    return m.pf.feat.pt[imid];
                case 1:
                    return m.sf.feat.pt[imid];
                case 2:
                    return m.ipstringbase[imid];
            }
            return new SgSimpleIntPoint();
        }
    }

    /// <summary>
    /// The 2D pair test for overlay data; m_ov must be set before linetest runs, because every
    /// point read and every mark written goes through it.
    /// </summary>
    class ovlinetestdata : linetestdatabase
    {
        public OVDATA m_ov;
        /// <summary>
        /// Always returns 0, on every path; all of its result is left in m_ov as marks, ipbase
        /// entries and shell flags.
        /// </summary>
        public override int linetest(ref SE_COMPLINE compLine)
        {
            OVDATA a = m_ov;
            int s;
            int i;
            SgSimpleIntLine pf = new SgSimpleIntLine(), sf = new SgSimpleIntLine();

            // Shell indices of the two segments; they are used only to set sected on the shells
            // that take part in a contact.
            int shell1 = compLine.ishell1;
            int shell2 = compLine.ishell2;

            SgSimpleIntPoint minpt = new SgSimpleIntPoint();

            // Builds pf and sf from the point arrays; the marks below treat pf.p2 as vertex iline1
            // + 1 and sf.p2 as vertex iline2 + 1.
            Module.SgCreateSimpleIntLineFromIntPoints(ref pf, m_ov.pf.feat.pt, compLine.iline1);
            Module.SgCreateSimpleIntLineFromIntPoints(ref sf, m_ov.sf.feat.pt, compLine.iline2);

            /***************************************************/
            /*********** check for identical points ************/
            /***************************************************/

            i = 0;
            // Bit 1 or 2 records which sf end equals pf.p1, and bit 4 or 8 which sf end equals
            // pf.p2. The else-if means at most one bit from each pair is set, so i is one of 0, 1,
            // 2, 4, 8, 5, 6, 9 or 10.
            if (pf.p1.x == sf.p1.x && pf.p1.y == sf.p1.y)
                i |= 1;
            else if (pf.p1.x == sf.p2.x && pf.p1.y == sf.p2.y)
                i |= 2;

            if (pf.p2.x == sf.p1.x && pf.p2.y == sf.p1.y)
                i |= 4;
            else if (pf.p2.x == sf.p2.x && pf.p2.y == sf.p2.y)
                i |= 8;

            // Any shared endpoint counts as contact, so both shells are flagged before the mask is
            // examined.
            if (i != 0)
            {
                m_ov.sf._shells[shell2].sected = 1;
                m_ov.pf._shells[shell1].sected = 1;
            }
            // With a single shared vertex, bit 1 goes on that vertex in both lines. For example, i
            // = 2 means pf.p1 equals sf.p2, so markbase1[iline1] and markbase2[iline2 + 1] get bit
            // 1. Masks 5 and 10 need pf.p1 and pf.p2 to be the same point; they match no case and
            // leave no mark.
            switch (i)
            {
                case 1:
                    a.markbase1[compLine.iline1] |= 1;
                    a.markbase2[compLine.iline2] |= 1;
                    break;
                case 2:
                    a.markbase1[compLine.iline1] |= 1;
                    a.markbase2[compLine.iline2 + 1] |= 1;
                    break;
                case 4:
                    a.markbase1[compLine.iline1 + 1] |= 1;
                    a.markbase2[compLine.iline2] |= 1;
                    break;
                // Mask 6 means the segments are equal with opposite direction; bit 4 goes on both
                // start vertices and the method returns before the collision tests.
                case 6:
                    a.markbase1[compLine.iline1] |= 4;
                    a.markbase2[compLine.iline2] |= 4;
                    return 0;
                case 8:
                    a.markbase1[compLine.iline1 + 1] |= 1;
                    a.markbase2[compLine.iline2 + 1] |= 1;
                    break;
                // Mask 9 means the segments are equal with the same direction; bit 2 is used
                // instead of bit 4, and the method again returns early.
                case 9:
                    a.markbase1[compLine.iline1] |= 2;
                    a.markbase2[compLine.iline2] |= 2;
                    return 0;
            }

            /***************************************************/
            /******** segment collision test ****************/
            /***************************************************/

            int ret = 0;
            // Each endpoint that is not already a shared vertex is tested for lying on the other
            // segment.
            var minpt2 = pf.p1;
            // (i & 3) == 0 means pf.p1 matched neither sf end; skipping matched ends keeps a
            // shared vertex from being reported a second time.
            if ((i & 3) == 0)
            {
                if (Module.PointOnSegment(ref sf, ref minpt2) != 0)
                {
                    // ret is overwritten by each Module.er call that is made, so after the four
                    // tests it holds the result of the last call only.
                    ret = Module.er(ref minpt2, compLine.iline1, ref sf,
                        compLine.iline2, false, 1, a);
                }
            }

            minpt2 = pf.p2;
            if ((i & 12) == 0)
            {
                if (Module.PointOnSegment(ref sf, ref minpt2) != 0)
                {
                    ret = Module.er(ref minpt2, compLine.iline1 + 1, ref sf,
                        compLine.iline2, false, 1, a);
                }
            }

            minpt2 = sf.p1;
            // (i & 5) == 0 means sf.p1 matched neither pf end. Here the roles swap: the sf vertex
            // and the pf line are passed, with true and 2 in place of false and 1.
            if ((i & 5) == 0)
            {
                if (Module.PointOnSegment(ref pf, ref minpt2) != 0)
                {
                    ret = Module.er(ref minpt2, compLine.iline2, ref pf,
                        compLine.iline1, true, 2, a);
                }
            }

            minpt2 = sf.p2;
            if ((i & 10) == 0)
            {
                if (Module.PointOnSegment(ref pf, ref minpt2) != 0)
                {
                    ret = Module.er(ref minpt2, compLine.iline2 + 1, ref pf,
                        compLine.iline1, true, 2, a);
                }
            }

            // The crossing test runs only when no endpoint was shared and no Module.er call left a
            // nonzero ret.
            if (ret == 0 && i == 0)
            {
                ZLINE zpf = new ZLINE(), zsf = new ZLINE();
                Module.dw(ref zpf, ref pf);
                Module.dw(ref zsf, ref sf);

                ret = Module.dx(ref zpf, ref zsf, ref minpt);

                // Only a result of 1 from Module.dx records a point; minpt then holds the
                // crossing.
                if (ret == 1)
                {
                    // This writes two slots of ipbase; the array is grown when it has no room at
                    // iintersect_point and at the slot after it.
                    if (a.iintersect_point + 1 >= a.ipbase.Length)
                        Array.Resize(ref a.ipbase, a.ipbase.Length * 2 + 2);
                    // Two entries share the crossing point, one per line. For example, with Length
                    // 4 and iintersect_point 3 the array grows to 10 first, and the entries go to
                    // slots 3 and 4.
                    a.ipbase[a.iintersect_point].bPF = true;
                    a.ipbase[a.iintersect_point].frompt = pf.p1;
                    a.ipbase[a.iintersect_point].ifrompt = compLine.iline1;
                    a.ipbase[a.iintersect_point].ip = minpt;
                    a.iintersect_point++;
                    // The second entry is for the sf side; with bPF false, ovSorter places it
                    // after all pf entries.
                    a.ipbase[a.iintersect_point].bPF = false;
                    a.ipbase[a.iintersect_point].frompt = sf.p1;
                    a.ipbase[a.iintersect_point].ifrompt = compLine.iline2;
                    a.ipbase[a.iintersect_point].ip = minpt;
                    a.iintersect_point++;
                }
                else
                {
                    // Any other Module.dx result is reset to 0, so the shells are not flagged for
                    // it.
                    ret = 0;
                }
            }
            // Shells are flagged when a Module.er call or a crossing reported contact; shared
            // vertices already flagged them above.
            if (ret != 0)
            {
                m_ov.sf._shells[shell2].sected = 1;
                m_ov.pf._shells[shell1].sected = 1;
            }

            // The return value does not depend on what was found.
            s = 0;
            return s;
        }
    }
}

namespace SolriRo
{
    /// <summary>
    /// A two-slot point holder indexed 0 or 1, so the 3D test can fill it with a running counter.
    /// Other indexes read a default point, and writes to them are dropped.
    /// </summary>
    internal struct PointPair
    {

        public SgSimpleIntPoint m_0;
        public SgSimpleIntPoint m_1;

        public SgSimpleIntPoint this[int index]
        {
            get
            {
                switch (index)
                {
                    case 0: return m_0;
                    case 1: return m_1;
                }

                return new SgSimpleIntPoint();
            }
            set
            {
                switch (index)
                {
                    case 0: m_0 = value; break;
                    case 1: m_1 = value; break;
                }
            }
        }
    }
}

namespace SolriRo.loverlay
{
    /// <summary>
    /// The 3D pair test on LOVDATA; m_ov must be set before linetest is called.
    /// </summary>
    class ovlinetestdata3D : linetestdatabase
    {
        public LOVDATA m_ov;

        /// <summary>
        /// Returns -2008 when the endpoint matches show one of the segments collapsed to a point;
        /// otherwise returns 0, with its findings written into m_ov.
        /// </summary>
        public override int linetest(ref SE_COMPLINE compLine)
        {
            // zp and zs carry the z of the sf or pf endpoint found on the other segment; the
            // partial-overlap case uses them.
            long zp = 0, zs = 0;
            LOVDATA a = m_ov;
            long[] pfz, sfz;
            int i, w, k, idx1, idx2;
            double temp, dy, dz;
            double len, len2;
            int index, index2;
            long maxz, minz, maxz2, minz2;

            PointPair onpf = new PointPair(), onsf = new PointPair();
            SgSimpleIntLine pf = new SgSimpleIntLine(),
                sf = new SgSimpleIntLine();

            ENVELOPE linebox = new ENVELOPE(), linebox2 = new ENVELOPE();

            LINE3DL zpf = new LINE3DL(), zsf = new LINE3DL();
            POINT3DL minpt3l = new POINT3DL();

            /***************************************************/
            /*********** check for identical points ************/
            /***************************************************/

            Module.SgCreateSimpleIntLineFromIntPoints(ref pf, m_ov.pf.feat.pt, compLine.iline1);
            Module.SgCreateSimpleIntLineFromIntPoints(ref sf, m_ov.sf.feat.pt, compLine.iline2);
            idx1 = compLine.iline1;
            // The z arrays run parallel to the point arrays, so z for vertex idx1 is pfz[idx1],
            // and for pf.p2 it is pfz[idx1 + 1].
            pfz = a.pf.feat.zpt;
            idx2 = compLine.iline2;
            sfz = a.sf.feat.zpt;
            // A match needs x, y and z to be equal. The four tests are independent, so chk can
            // take any of the 16 values from 0 to 15.
            bool eq1 = pf.p1.x == sf.p1.x && pf.p1.y == sf.p1.y && pfz[idx1] == sfz[idx2];
            bool eq2 = pf.p1.x == sf.p2.x && pf.p1.y == sf.p2.y && pfz[idx1] == sfz[idx2 + 1];
            bool eq3 = pf.p2.x == sf.p1.x && pf.p2.y == sf.p1.y && pfz[idx1 + 1] == sfz[idx2];
            bool eq4 = pf.p2.x == sf.p2.x && pf.p2.y == sf.p2.y && pfz[idx1 + 1] == sfz[idx2 + 1];
            int chk = 0;
            if (eq1) chk |= 0x1;
            if (eq2) chk |= 0x2;
            if (eq3) chk |= 0x4;
            if (eq4) chk |= 0x8;
            index = chk;
            // index - 3 maps cases 0, 2, 7, 9 and 12 to masks 3, 5, 10, 12 and 15. Each of these
            // has one endpoint equal to both ends of the other segment. For example, mask 12 = 4 |
            // 8 means pf.p2 equals sf.p1 and sf.p2.
            switch (index - 3)
            {
                case 0:
                case 2:
                case 7:
                case 9:
                case 12:
                    i = -2008;
                    break;
                // Cases 3 and 6 are masks 6 and 9, where both ends coincide; both lines are marked
                // shared and no split point is added.
                case 3:
                case 6:
                    a.markbase1[compLine.iline1] = 2;
                    a.common1[compLine.iline1]++;
                    a.markbase2[compLine.iline2] = 2;
                    a.common2[compLine.iline2]++;
                    a.pcflag[compLine.iline1 + 1] |= 2;
                    a.sf._shells[compLine.ishell2].sected = 1;
                    a.pf._shells[compLine.ishell1].sected = 1;
                    i = 0;
                    break;
                default:
                    // data refers to the next free slot. Each branch fills it and then advances
                    // iintersect_point, so a second entry needs a new ref taken after the
                    // increment.
                    ref INTERSECTPOINT data = ref a.ipbase[a.iintersect_point];
                    // chk - 1 cases 0, 1, 3 and 7 are masks 1, 2, 4 and 8, a single shared
                    // endpoint. Masks 0, 7, 11, 13 and 14 fall through to the general path below.
                    switch (chk - 1)
                    {
                        case 0:
                            // Mask 1 is a shared start. If sf's far end lies on pf, the split goes
                            // on pf; else if pf's far end lies on sf, it goes on sf. Else the
                            // segments only touch, so vertex iline1 gets pcflag bit 1 and nothing
                            // else is marked.
                            if (Module.PointOnSegment3D(ref pf, pfz[idx1], pfz[idx1 + 1], ref sf.p2, sfz[idx2 + 1]) != 0)
                            {
                                data.bPF = 1;
                                data.ifrompt = compLine.iline1;
                                data.fromz = pfz[idx1];
                                data.ip.x = sf.p2.x;
                                data.ip.y = sf.p2.y;
                                data.ip.z = sfz[idx2 + 1];
                                data.ip.m = 0;
                                data.type = 0;
                                /* 区切りタイプ */
                                a.iintersect_point++;
                            }
                            else if (Module.PointOnSegment3D(ref sf, sfz[idx2], sfz[idx2 + 1], ref pf.p2, pfz[idx1 + 1]) != 0)
                            {
                                data.bPF = 0;
                                data.ifrompt = compLine.iline2;
                                data.fromz = sfz[idx2];
                                data.ip.x = pf.p2.x;
                                data.ip.y = pf.p2.y;
                                data.ip.z = pfz[idx1 + 1];
                                data.ip.m = 0;
                                data.type = 0;
                                /* 区切りタイプ */
                                a.iintersect_point++;
                            }
                            else
                            {
                                a.pcflag[compLine.iline1] |= 1;
                                return 0;
                            }
                            // A split point was recorded, so the segments overlap along part of
                            // their length; both lines are marked 2 and both common counters rise.
                            a.sf._shells[compLine.ishell2].sected = 1;
                            a.pf._shells[compLine.ishell1].sected = 1;
                            a.markbase1[compLine.iline1] = 2;
                            a.common1[compLine.iline1]++;
                            a.markbase2[compLine.iline2] = 2;
                            a.common2[compLine.iline2]++;
                            return 0;
                        // Mask 2, where pf.p1 equals sf.p2. A point on pf gives a type 0 entry and
                        // marks sf. A point on sf gives a type 2 entry with common set. In either
                        // case the pf line is marked below.
                        case 1:
                            if (Module.PointOnSegment3D(ref pf, pfz[idx1], pfz[idx1 + 1], ref sf.p1, sfz[idx2]) != 0)
                            {
                                data.bPF = 1;
                                data.ifrompt = compLine.iline1;
                                data.fromz = pfz[idx1];
                                data.ip.x = sf.p1.x;
                                data.ip.y = sf.p1.y;
                                data.ip.z = sfz[idx2];
                                data.ip.m = 0;
                                data.type = 0;
                                /* 区切りタイプ */
                                a.iintersect_point++;
                                a.markbase2[compLine.iline2] = 2; /* sf を再作成 */
                            }
                            else if (Module.PointOnSegment3D(ref sf, sfz[idx2], sfz[idx2 + 1], ref pf.p2, pfz[idx1 + 1]) != 0)
                            {
                                data.bPF = 0;
                                data.ifrompt = compLine.iline2;
                                data.fromz = sfz[idx2];
                                data.ip.x = pf.p2.x;
                                data.ip.y = pf.p2.y;
                                data.ip.z = pfz[idx1 + 1];
                                data.ip.m = 0;
                                data.type = 2;
                                /* 並走する線を分割する */
                                data.common = 1;
                                a.iintersect_point++;
                            }
                            else
                            {
                                a.pcflag[compLine.iline1] |= 1;
                                return 0;
                            }
                            a.sf._shells[compLine.ishell2].sected = 1;
                            a.pf._shells[compLine.ishell1].sected = 1;
                            a.markbase1[compLine.iline1] = 2;
                            a.common1[compLine.iline1]++;
                            return 0;
                        // Mask 4, where pf.p2 equals sf.p1. This mirrors mask 2: a type 2 entry
                        // when sf's far end lies on pf, a type 0 entry that marks pf otherwise,
                        // and the sf line is marked in either case.
                        case 3:
                            if (Module.PointOnSegment3D(ref pf, pfz[idx1], pfz[idx1 + 1], ref sf.p2, sfz[idx2 + 1]) != 0)
                            {
                                data.bPF = 1;
                                data.ifrompt = compLine.iline1;
                                data.fromz = pfz[idx1];
                                data.ip.x = sf.p2.x;
                                data.ip.y = sf.p2.y;
                                data.ip.z = sfz[idx2 + 1];
                                data.ip.m = 0;
                                data.type = 2;
                                /* 並走する線を分割する */
                                data.common = 1;
                                a.iintersect_point++;
                            }
                            else if (Module.PointOnSegment3D(ref sf, sfz[idx2], sfz[idx2 + 1], ref pf.p1, pfz[idx1]) != 0)
                            {
                                data.bPF = 0;
                                data.ifrompt = compLine.iline2;
                                data.fromz = sfz[idx2];
                                data.ip.x = pf.p1.x;
                                data.ip.y = pf.p1.y;
                                data.ip.z = pfz[idx1];
                                data.ip.m = 0;
                                data.type = 0;
                                /* 区切りタイプ */
                                a.iintersect_point++;
                                a.markbase1[compLine.iline1] = 2;
                            }
                            else
                            {
                                a.pcflag[compLine.iline1 + 1] |= 1;
                                return 0;
                            }
                            a.sf._shells[compLine.ishell2].sected = 1;
                            a.pf._shells[compLine.ishell1].sected = 1;
                            a.markbase2[compLine.iline2] = 2;
                            a.common2[compLine.iline2]++;
                            return 0;
                        // Mask 8, where pf.p2 equals sf.p2. Both entry kinds are type 2. Only the
                        // other line's markbase is set, and neither common counter changes.
                        case 7:
                            if (Module.PointOnSegment3D(ref pf, pfz[idx1], pfz[idx1 + 1], ref sf.p1, sfz[idx2]) != 0)
                            {
                                data.bPF = 1;
                                data.ifrompt = compLine.iline1;
                                data.fromz = pfz[idx1];
                                data.ip.x = sf.p1.x;
                                data.ip.y = sf.p1.y;
                                data.ip.z = sfz[idx2];
                                data.ip.m = 0;
                                data.type = 2;
                                /* 並走する線を分割する */
                                data.common = 1;
                                a.iintersect_point++;
                                a.markbase2[compLine.iline2] = 2;
                            }
                            else if (Module.PointOnSegment3D(ref sf, sfz[idx2], sfz[idx2 + 1], ref pf.p1, pfz[idx1]) != 0)
                            {
                                data.bPF = 0;
                                data.ifrompt = compLine.iline2;
                                data.fromz = sfz[idx2];
                                data.ip.x = pf.p1.x;
                                data.ip.y = pf.p1.y;
                                data.ip.z = pfz[idx1];
                                data.ip.m = 0;
                                data.type = 2;
                                /* 並走する線を分割する */
                                data.common = 1;
                                a.iintersect_point++;
                                a.markbase1[compLine.iline1] = 2;
                            }
                            else
                            {
                                a.pcflag[compLine.iline1 + 1] |= 1;
                                return 0;
                            }
                            a.sf._shells[compLine.ishell2].sected = 1;
                            a.pf._shells[compLine.ishell1].sected = 1;
                            return 0;
                    }
                    // w counts sf endpoints that lie on pf and stores them in onpf; k counts pf
                    // endpoints that lie on sf and stores them in onsf. Each count is at most 2.
                    k = 0;
                    w = k;
                    if (Module.PointOnSegment3D(ref pf, pfz[idx1], pfz[idx1 + 1], ref sf.p1, sfz[idx2]) != 0)
                    {
                        onpf[w] = sf.p1;
                        w++;
                        zp = sfz[idx2];
                    }
                    if (Module.PointOnSegment3D(ref pf, pfz[idx1], pfz[idx1 + 1], ref sf.p2, sfz[idx2 + 1]) != 0)
                    {
                        onpf[w] = sf.p2;
                        w++;
                        zp = sfz[idx2 + 1];
                    }
                    if (Module.PointOnSegment3D(ref sf, sfz[idx2], sfz[idx2 + 1], ref pf.p1, pfz[idx1]) != 0)
                    {
                        onsf[k] = pf.p1;
                        k++;
                        zs = pfz[idx1];
                    }
                    if (Module.PointOnSegment3D(ref sf, sfz[idx2], sfz[idx2 + 1], ref pf.p2, pfz[idx1 + 1]) != 0)
                    {
                        onsf[k] = pf.p2;
                        k++;
                        zs = pfz[idx1 + 1];
                    }
                    ref INTERSECTPOINT data1 = ref a.ipbase[a.iintersect_point];
                    // Both sf ends lie on pf, so sf runs inside pf; two split points go on pf, and
                    // the sf line is marked shared.
                    if (w == 2)
                    {
                        a.markbase2[compLine.iline2] = 2;
                        a.common2[compLine.iline2]++;
                        a.sf._shells[compLine.ishell2].sected = 1;
                        a.pf._shells[compLine.ishell1].sected = 1;
                        // Squared 3D distances from pf.p1 order the two points along pf. For
                        // example, with pf from (0,0,0) to (10,0,0) and sf from (8,0,0) to
                        // (2,0,0), len is 64 and len2 is 4. index becomes 1, so the type 2 entry
                        // is at (2,0,0) and the type 0 entry at (8,0,0).
                        temp = onpf[0].x - pf.p1.x;
                        dy = onpf[0].y - pf.p1.y;
                        dz = sfz[idx2] - pfz[idx1];
                        len = temp * temp + dy * dy + dz * dz;
                        temp = onpf[1].x - pf.p1.x;
                        dy = onpf[1].y - pf.p1.y;
                        dz = sfz[idx2 + 1] - pfz[idx1];
                        len2 = temp * temp + dy * dy + dz * dz;
                        if (len < len2)
                        {
                            index = 0;
                            index2 = 1;
                        }
                        else
                        {
                            index = 1;
                            index2 = 0;
                        }

                        data1.bPF = 1;
                        data1.ifrompt = compLine.iline1;
                        data1.fromz = pfz[idx1];
                        data1.ip.x = onpf[index].x;
                        data1.ip.y = onpf[index].y;
                        // sfz[idx2 + index] gives the right z because, when w is 2, onpf[0] is
                        // sf.p1 and onpf[1] is sf.p2.
                        data1.ip.z = sfz[idx2 + index];
                        data1.ip.m = 0;
                        data1.type = 2;/* 並走する線を分割する */
                        data1.common = 1;
                        a.iintersect_point++;
                        ref INTERSECTPOINT data2 = ref a.ipbase[a.iintersect_point];
                        data2.bPF = 1;
                        data2.ifrompt = compLine.iline1;
                        data2.fromz = pfz[idx1];
                        data2.ip.x = onpf[index2].x;
                        data2.ip.y = onpf[index2].y;
                        data2.ip.z = sfz[idx2 + index2];
                        data2.ip.m = 0;
                        data2.type = 0;/* 区切りタイプ */
                        a.iintersect_point++;
                        i = 0;
                    }
                    else if (k == 2)
                    {
                        // Both pf ends lie on sf. This mirrors the case above with the roles
                        // swapped, and it also sets pcflag bit 2 on vertex iline1 + 1.
                        a.markbase1[compLine.iline1] = 2;
                        a.common1[compLine.iline1]++;
                        a.pcflag[compLine.iline1 + 1] |= 2;
                        a.sf._shells[compLine.ishell2].sected = 1;
                        a.pf._shells[compLine.ishell1].sected = 1;
                        temp = onsf[0].x - sf.p1.x;
                        dy = onsf[0].y - sf.p1.y;
                        dz = pfz[idx1] - sfz[idx2];
                        len = temp * temp + dy * dy + dz * dz;
                        temp = onsf[1].x - sf.p1.x;
                        dy = onsf[1].y - sf.p1.y;
                        dz = pfz[idx1 + 1] - sfz[idx2];
                        len2 = temp * temp + dy * dy + dz * dz;
                        if (len < len2)
                        {
                            index = 0;
                            index2 = 1;
                        }
                        else
                        {
                            index = 1;
                            index2 = 0;
                        }

                        ref INTERSECTPOINT data11 = ref a.ipbase[a.iintersect_point];
                        data11.bPF = 0;
                        data11.ifrompt = compLine.iline2;
                        data11.fromz = sfz[idx2];
                        data11.ip.x = onsf[index].x;
                        data11.ip.y = onsf[index].y;
                        data11.ip.z = pfz[idx1 + index];
                        data11.ip.m = 0;
                        data11.type = 2;/* 並走する線を分割する */
                        data11.common = 1;
                        a.iintersect_point++;
                        ref INTERSECTPOINT data22 = ref a.ipbase[a.iintersect_point];
                        data22.bPF = 0;
                        data22.ifrompt = compLine.iline2;
                        data22.fromz = sfz[idx2];
                        data22.ip.x = onsf[index2].x;
                        data22.ip.y = onsf[index2].y;
                        data22.ip.z = pfz[idx1 + index2];
                        data22.ip.m = 0;
                        data22.type = 0;/* 区切りタイプ */
                        a.iintersect_point++;
                        i = 0;
                    }
                    else if (w == 1 && k == 1)
                    {
                        // Each segment has exactly one end on the other, so they overlap in part.
                        // Bounding boxes in x and y, and ranges in z, decide which start vertex
                        // lies inside the other segment.
                        ref INTERSECTPOINT pdata = ref a.ipbase[a.iintersect_point];
                        linebox.minx = Math.Min(pf.p1.x, pf.p2.x);
                        linebox.maxx = Math.Max(pf.p1.x, pf.p2.x);
                        linebox.miny = Math.Min(pf.p1.y, pf.p2.y);
                        linebox.maxy = Math.Max(pf.p1.y, pf.p2.y);
                        minz = Math.Min(pfz[idx1], pfz[idx1 + 1]);
                        maxz = Math.Max(pfz[idx1], pfz[idx1 + 1]);
                        linebox2.minx = Math.Min(sf.p1.x, sf.p2.x);
                        linebox2.maxx = Math.Max(sf.p1.x, sf.p2.x);
                        linebox2.miny = Math.Min(sf.p1.y, sf.p2.y);
                        linebox2.maxy = Math.Max(sf.p1.y, sf.p2.y);
                        minz2 = Math.Min(sfz[idx2], sfz[idx2 + 1]);
                        maxz2 = Math.Max(sfz[idx2], sfz[idx2 + 1]);
                        // For example, take pf from (0,0,0) to (10,0,0) and sf from (5,0,0) to
                        // (15,0,0). pf.p1 at x 0 is outside sf's range of 5 to 15, so pf gets a
                        // type 2 entry at (5,0,0) and pcflag bit 2. sf.p1 at x 5 is inside 0 to
                        // 10, so sf is marked and gets a type 0 entry at (10,0,0).
                        a.sf._shells[compLine.ishell2].sected = 1;
                        a.pf._shells[compLine.ishell1].sected = 1;
                        /* pf check */
                        if (pf.p1.x >= linebox2.minx && pf.p1.x <= linebox2.maxx &&
                            pf.p1.y >= linebox2.miny && pf.p1.y <= linebox2.maxy &&
                            pfz[idx1] >= minz2 && pfz[idx1] <= maxz2)
                        {
                            // pf.p1 lies within sf's box, so the pf line counts as shared, and its
                            // split point is of the separating kind.
                            a.markbase1[compLine.iline1] = 2;
                            a.common1[compLine.iline1]++;
                            pdata.type = 0;
                            /* 区切りタイプ */
                        }
                        else
                        {
                            pdata.type = 2;
                            /* 並走する線を分割する */
                            pdata.common = 1;
                            a.pcflag[compLine.iline1 + 1] |= 2;
                        }
                        pdata.bPF = 1;
                        pdata.ifrompt = compLine.iline1;
                        pdata.fromz = pfz[idx1];
                        pdata.ip.x = onpf[0].x;
                        pdata.ip.y = onpf[0].y;
                        pdata.ip.z = zp;
                        pdata.ip.m = 0;
                        a.iintersect_point++;
                        /* sf check */
                        ref INTERSECTPOINT sdata = ref a.ipbase[a.iintersect_point];
                        if (sf.p1.x >= linebox.minx && sf.p1.x <= linebox.maxx &&
                            sf.p1.y >= linebox.miny && sf.p1.y <= linebox.maxy &&
                            sfz[idx2] >= minz && sfz[idx2] <= maxz)
                        {
                            // This mirrors the pf check: sf.p1 within pf's box marks the sf line
                            // shared. Unlike the pf side, the else branch sets no pcflag.
                            a.markbase2[compLine.iline2] = 2;
                            a.common2[compLine.iline2]++;
                            sdata.type = 0;
                            /* 区切りタイプ */
                        }
                        else
                        {
                            sdata.type = 2;
                            /* 並走する線を分割する */
                            sdata.common = 1;
                        }
                        sdata.bPF = 0;
                        sdata.ifrompt = compLine.iline2;
                        sdata.fromz = sfz[idx2];
                        sdata.ip.x = onsf[0].x;
                        sdata.ip.y = onsf[0].y;
                        sdata.ip.z = zs;
                        sdata.ip.m = 0;
                        a.iintersect_point++;
                        i = 0;
                    }
                    else
                    {
                        // No endpoint relation was found, so this looks for a proper 3D crossing.
                        // If IntersectSegments3D does not return 1, the segments do not meet and nothing is
                        // recorded.
                        zpf.p1.x = pf.p1.x; zpf.p1.y = pf.p1.y; zpf.p1.z = pfz[idx1 + 0];
                        zpf.p2.x = pf.p2.x; zpf.p2.y = pf.p2.y; zpf.p2.z = pfz[idx1 + 1];
                        zsf.p1.x = sf.p1.x; zsf.p1.y = sf.p1.y; zsf.p1.z = sfz[idx2 + 0];
                        zsf.p2.x = sf.p2.x; zsf.p2.y = sf.p2.y; zsf.p2.z = sfz[idx2 + 1];
                        if (Module.IntersectSegments3D(ref zpf, ref zsf, ref minpt3l) != 1)
                        {
                            i = 0;
                            break;
                        }
                        // A crossing at a pf endpoint sets pcflag bit 1 on that vertex instead of
                        // splitting pf. Only an interior crossing adds a type 1 entry and flags
                        // pf's shell.
                        if (minpt3l.x == pf.p1.x && minpt3l.y == pf.p1.y && minpt3l.z == pfz[idx1 + 0])
                        {
                            a.pcflag[compLine.iline1] |= 1;
                        }
                        else if (minpt3l.x == pf.p2.x && minpt3l.y == pf.p2.y && minpt3l.z == pfz[idx1 + 1])
                        {
                            a.pcflag[compLine.iline1 + 1] |= 1;
                        }
                        else
                        {
                            ref INTERSECTPOINT pdata = ref a.ipbase[a.iintersect_point];
                            a.pf._shells[compLine.ishell1].sected = 1;
                            pdata.bPF = 1;
                            pdata.type = 1;
                            pdata.ifrompt = compLine.iline1;
                            pdata.fromz = pfz[idx1 + 0];
                            pdata.ip.x = minpt3l.x;
                            pdata.ip.y = minpt3l.y;
                            pdata.ip.z = minpt3l.z;
                            pdata.ip.m = 0;
                            a.iintersect_point++;
                        }
                        // A crossing at either sf endpoint adds nothing for sf. Otherwise sf gets
                        // its own type 1 entry at the same point.
                        if (minpt3l.x == sf.p1.x && minpt3l.y == sf.p1.y && minpt3l.z == sfz[idx2 + 0])
                        { }
                        else if (minpt3l.x == sf.p2.x && minpt3l.y == sf.p2.y && minpt3l.z == sfz[idx2 + 1])
                        { }
                        else
                        {
                            ref INTERSECTPOINT sdata = ref a.ipbase[a.iintersect_point];
                            a.sf._shells[compLine.ishell2].sected = 1;
                            sdata.bPF = 0;
                            sdata.type = 1;
                            sdata.ifrompt = compLine.iline2;
                            sdata.fromz = sfz[idx2 + 0];
                            sdata.ip.x = minpt3l.x;
                            sdata.ip.y = minpt3l.y;
                            sdata.ip.z = minpt3l.z;
                            sdata.ip.m = 0;
                            a.iintersect_point++;
                        }
                        i = 0;
                    }
                    break;
            }

            // i is -2008 only for the collapsed-segment masks; every other path that reaches here
            // sets it to 0.
            return i;
        }

    }
}

namespace SolriRo.overlay
{
    /// <summary>
    /// Adds only the m_ov field to linetestdatabase.
    /// </summary>
    class ovselflinetestdata : linetestdatabase
    {
        public OVDATA m_ov;
    }

    /// <summary>
    /// Orders intersection entries so that all pf entries (bPF true) come first. They are then
    /// grouped by the vertex they start from, and within a group ordered by distance from frompt.
    /// </summary>
    class ovSorter : IComparer<INTERSECTPOINT>
    {
        public virtual int Compare(INTERSECTPOINT a, INTERSECTPOINT b)
        {
            if (a.bPF && !b.bPF)
            {
                return -1;
            }
            else if (!a.bPF && b.bPF)
            {
                return 1;
            }
            else if (a.ifrompt != b.ifrompt)
            {
                // The ifrompt values differ here, so <= gives a strict order.
                return a.ifrompt <= b.ifrompt ? -1 : 1;
            }
            else if (a.ip.x == b.ip.x && a.ip.y == b.ip.y)
            {
                // Entries at the same x and y compare equal, whatever their frompt.
                return 0;
            }
            else
            {
                // Squared distance from frompt orders the points along the segment. For example,
                // with frompt (0,0), a point at (3,4) has distance 25 and one at (1,1) has 2, so
                // (1,1) sorts first.
                double dx = a.ip.x - a.frompt.x;
                double dy = a.ip.y - a.frompt.y;
                double dis1 = dx * dx + dy * dy;
                dx = b.ip.x - b.frompt.x;
                dy = b.ip.y - b.frompt.y;
                double dis2 = dx * dx + dy * dy;
                if (dis1 != dis2)
                {
                    return dis1 > dis2 ? 1 : -1;
                }
                else
                {
                    return 0;
                }
            }
        }
    }

    /// <summary>
    /// The state shared by an overlay run. The test objects read the pf and sf points from it and
    /// append their findings to it.
    /// </summary>
    class OVDATA
    {
        public OVDATA()
        {
            // Only the three feature specs are created here; the arrays and counters start as null
            // and 0.
            pf = new SE_FEATURESPEC();
            sf = new SE_FEATURESPEC();
            workspec = new SE_FEATURESPEC();
        }

        /// <summary>
        /// markbase1 is indexed by pf vertex and markbase2 by sf vertex. The 2D linetest ORs bit 1
        /// into them for a shared vertex, bit 2 for equal segments and bit 4 for reversed equal
        /// segments.
        /// </summary>
        public byte[] markbase1;
        public byte[] markbase2;
        /// <summary>
        /// iintersect_point is both the number of ipbase entries used and the slot the next entry
        /// is written to.
        /// </summary>
        public INTERSECTPOINT[] ipbase;
        public int iintersect_point;
        public OV_LDEX[] ldexbase;
        public int ildextop;
        /// <summary>
        /// The point array that OV_LDEX records with a == 2 index into.
        /// </summary>
        public SgSimpleIntPoint[] ipstringbase;
        public SE_SHELL[] shellbase;
        public int ishelltop;
        public SgSimpleIntPoint[] stringbase;
        public int operation;
        public int touching;
        public SE_FEATURESPEC pf;
        public SE_FEATURESPEC sf;
        public SE_FEATURESPEC workspec;
        public bool m_bPF;
    }

    /// <summary>
    /// Sorts line records by end point x then y, then start point x then y, then middle point x
    /// then y, all ascending. m must be set before sorting, since every key is read through it.
    /// </summary>
    class ovLbcomp : IComparer<OV_LDEX>
    {
        public OVDATA m;
        public virtual int Compare(OV_LDEX a, OV_LDEX b)
        {
            // A record whose a is outside 0 to 2 reads as the default point for every key.
            SgSimpleIntPoint pt1 = a.p2(m),
                pt2 = b.p2(m);

            if (pt1.x != pt2.x)
            {
                var tmp1 = a.p2(m);
                var tmp2 = b.p2(m);
                return tmp1.x <= tmp2.x ? -1 : 1;
            }
            else if (pt1.y != pt2.y)
            {
                var tmp1 = a.p2(m);
                var tmp2 = b.p2(m);
                return tmp1.y <= tmp2.y ? -1 : 1;
            }
            else
            {
                pt1 = a.p1(m);
                pt2 = b.p1(m);
                if (pt1.x != pt2.x)
                {
                    var tmp1 = a.p1(m);
                    var tmp2 = b.p1(m);
                    return tmp1.x <= tmp2.x ? -1 : 1;
                }
                else if (pt1.y != pt2.y)
                {
                    var tmp1 = a.p1(m);
                    var tmp2 = b.p1(m);
                    return tmp1.y <= tmp2.y ? -1 : 1;
                }
                else
                {
                    pt1 = a.mid(m);
                    pt2 = b.mid(m);
                    if (pt1.x != pt2.x)
                    {
                        var tmp1 = a.mid(m);
                        var tmp2 = b.mid(m);
                        return tmp1.x <= tmp2.x ? -1 : 1;
                    }
                    else if (pt1.y != pt2.y)
                    {
                        var tmp1 = a.mid(m);
                        var tmp2 = b.mid(m);
                        return tmp1.y <= tmp2.y ? -1 : 1;
                    }
                    else
                    {
                        return 0;
                    }
                }
            }
        }
    }


    /// <summary>
    /// Sorts by vector in descending order; equal vectors compare as 0.
    /// </summary>
    class ovVcomp : IComparer<OV_VECT>
    {
        public virtual int Compare(OV_VECT a, OV_VECT b)
        {
            if (a.vector != b.vector)
            {
                return a.vector > b.vector ? -1 : 1;
            }
            else
            {
                return 0;
            }
        }
    }

    /// <summary>
    /// Sorts shells by the size of area, smallest first. When two sizes are equal, the positive
    /// area comes before the negative one.
    /// </summary>
    class ovArabscomp : IComparer<SE_SHELL>
    {
        public virtual int Compare(SE_SHELL a, SE_SHELL b)
        {
            double dis1 = Math.Abs(a.area);
            double dis2 = Math.Abs(b.area);

            int m;
            if (dis1 > dis2)
            {
                m = 1;
            }
            else if (dis1 < dis2)
            {
                m = -1;
            }
            else
            {
                // For example, with areas -5 and 5 the sizes tie. a = -5 is less than b = 5, so m
                // is 1 and the shell with area 5 sorts first; a shell with area 3 would sort
                // before both.
                if (a.area < b.area)
                {
                    m = 1;
                }
                else if (a.area > b.area)
                {
                    m = -1;
                }
                else
                {
                    m = 0;
                }
            }
            return m;
        }
    }
}
