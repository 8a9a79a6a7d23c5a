using System;
using SolriRo;

internal partial class Module
{
    /* groups the paths of every shell and computes the group and shell windows */
    internal static int vf_groupshells(ref VDATA vc)
    /* vc			in, out	ptr to common struct                   */
    /* outer		C(A)	loop variable of shells                */
    /* grp1			C(A)	loop variable of groups                */
    /* prt1, prt2	C(A)	loop variables of paths inside groups  */
    {
        int outer, grp1 = 0, prt1, prt2;
        int[] n = new int[4];

        for (outer = 0; outer < vc.shells; outer++)  // { shells
        {
            ref SHELL s = ref vc.shellbase[outer];

            ah(ref s.win);

            prt1 = s.ifirstpath;
            prt2 = s.ilastpath;

            s.ifirstgroup = grp1;

            // first is 1 only for the first group of a shell, so that group's window replaces the
            // cleared shell window instead of being merged into it.
            for (int first = 1; prt1 < prt2; first = 0, grp1++)
            {
                ref GROUP g = ref vc.groupbase[grp1];
                ref DPATH inner_path = ref vc.pathbase[prt1];

                /* (define first path boundaries) */
                g.win.minx = Math.Min(vc.pbase[inner_path.ifirst].x, vc.pbase[inner_path.ilast].x);
                g.win.maxx = Math.Max(vc.pbase[inner_path.ifirst].x, vc.pbase[inner_path.ilast].x);
                g.win.miny = Math.Min(vc.pbase[inner_path.ifirst].y, vc.pbase[inner_path.ilast].y);
                g.win.maxy = Math.Max(vc.pbase[inner_path.ifirst].y, vc.pbase[inner_path.ilast].y);

                g.ifirst = prt1;

                if (inner_path.quad >= 4)
                {
                    /* arcs: consecutive paths of the same kind form one group */

                    for (prt1++; prt1 < prt2 && inner_path.quad == vc.pathbase[prt1].quad; prt1++)
                    {
                        ;
                    }
                }
                else
                {
                    /* polyline */

                    /* initialize margins */

                    for (int k = 0; k < 4; k++)
                    {
                        n[k] = 0;
                    }

                    /*define direction*/

                    n[inner_path.quad] = 1;

                    /* CYCLE among polyline paths */

                    for (prt1++; prt1 < prt2 && vc.pathbase[prt1].quad < 4; prt1++)
                    {
                        ref DPATH outer_path = ref vc.pathbase[prt1];

                        /* if needs to do a backward step */

                        if (n[(outer_path.quad + 2) % 4] != 0)
                        {
                            break;
                        }

                        n[outer_path.quad] = 1;

                        /* marginal min */

                        if (vc.pbase[outer_path.ilast].x < g.win.minx)
                        {
                            g.win.minx = vc.pbase[outer_path.ilast].x;
                        }
                        else if (vc.pbase[outer_path.ilast].x > g.win.maxx)
                        {
                            g.win.maxx = vc.pbase[outer_path.ilast].x;
                        }

                        if (vc.pbase[outer_path.ilast].y < g.win.miny)
                        {
                            g.win.miny = vc.pbase[outer_path.ilast].y;
                        }
                        else if (vc.pbase[outer_path.ilast].y > g.win.maxy)
                        {
                            g.win.maxy = vc.pbase[outer_path.ilast].y;
                        }
                    }
                }

                // ilast is exclusive: the group holds paths ifirst..ilast-1, and the next group
                // starts at this path.
                g.ilast = prt1;

                if (first != 0)
                {
                    s.win = g.win;   /* (1st window is equal to group window) */
                }
                else
                {
                    /* (shell window is a sum of group windows) */
                    if (g.win.minx < s.win.minx)
                    {
                        s.win.minx = g.win.minx;
                    }

                    if (g.win.maxx > s.win.maxx)
                    {
                        s.win.maxx = g.win.maxx;
                    }

                    if (g.win.miny < s.win.miny)
                    {
                        s.win.miny = g.win.miny;
                    }

                    if (g.win.maxy > s.win.maxy)
                    {
                        s.win.maxy = g.win.maxy;
                    }
                }
            }  // } paths

            // ilastgroup is exclusive and equals the ifirstgroup of the next shell, so groups of
            // all shells are stored back to back.
            s.ilastgroup = grp1;
        }  // } shells

        vc.groups = grp1;

        return 0;
    }


    internal static int vf_testshells(ref VDATA vc)
    /* vc				in	ptr to common struct          */
    /* inner, outer	C(A)	loop variables                */
    /* nsz			C(A)	number of shells to test      */
    /* [ok,] err           */
    {
        int inner, outer, nsz = vc.shells;
        int err;

        for (outer = 0; outer < nsz; outer++)  // { big circle shells
        {
            ref SHELL outer_s = ref vc.shellbase[outer];

            // inner starts at outer, so each pair of shells is tested once and each shell is also
            // tested against itself.
            for (inner = outer; inner < vc.shells; inner++)  // { small circle shells
            {
                ref SHELL inner_s = ref vc.shellbase[inner];

                /*  shells intersect by rectangles */

                if (outer_s.win.minx > inner_s.win.maxx
                 || outer_s.win.miny > inner_s.win.maxy
                 || outer_s.win.maxx < inner_s.win.minx
                 || outer_s.win.maxy < inner_s.win.miny)
                {
                    continue;  // --> for(inner = outer; inner < vc.shells; inner++)
                }

                /*  check paths intersections */

                /* last parameter is 1 when a shell is checked against itself */

                err = vf_testshellpair(ref outer_s, ref inner_s, ref vc, outer == inner ? 1 : 0);
                if (err != 0)
                {
                    return err;
                }

                // For areas, a vertex or overlap cross (state bits 2 or 8) is an error, while a
                // plain touch (bit 1) only asks for the shells to be rebuilt.
                if (vc.isarea != 0)
                {
                    if ((outer_s.state & 8) != 0 || (outer_s.state & 2) != 0)
                    {
                        return -2035;
                    }

                    if ((outer_s.state & 1) != 0)
                    {
                        vc.rebuild = 1;  // --> rebuild polyline 'shell'
                    }
                }
            }  // } small circle shells
        }  // } big circle shells

        return 0;
    }


    /* returns !=0 on error and gives exact SHELL arc | polyline info */
    internal static int vf_testshellpair(ref SHELL s1, ref SHELL s2, ref VDATA vc, int bEqualShells)
    /* ia, ib, gr1, gr2	C(A)	loop variables			*/
    {
        int ia;
        int ib;
        int gr2;   /* outer and inner loop variables */

        ENVELOPE inner_min_max = new ENVELOPE();

        int gr1 = s1.ifirstgroup;
        int gr1_end = s1.ilastgroup;  /* first shell */

        int gr2_beg = s2.ilastgroup;          /* second shell */

        // When a shell is tested against itself, the last group has no later group to pair with,
        // so it is dropped from the outer loop.
        if (bEqualShells != 0)
        {
            gr1_end--;
        }

        for (; gr1 < gr1_end; gr1++)
        {
            int gr2_end;
            if (bEqualShells != 0)
            {
                /* (reduce first shell; consider
                the first shell in NOT equal case) */
                gr2_end = gr1 + 1;
            }
            else
            {
                gr2_end = s2.ifirstgroup;
            }

            for (gr2 = gr2_end; gr2 < gr2_beg; gr2++)
            {
                ref GROUP outer_group = ref vc.groupbase[gr1];
                ref GROUP inner_group = ref vc.groupbase[gr2];

                /* shell group rectangles */
                if (outer_group.win.minx > inner_group.win.maxx
                || outer_group.win.miny > inner_group.win.maxy
                || outer_group.win.maxx < inner_group.win.minx
                || outer_group.win.maxy < inner_group.win.miny)
                {
                    continue;
                }

                for (ia = outer_group.ifirst; ia < outer_group.ilast; ia++)
                {
                    ref DPATH outer_path = ref vc.pathbase[ia];

                    /* (define first path boundaries) */
                    inner_min_max.minx = Math.Min(vc.pbase[outer_path.ifirst].x, vc.pbase[outer_path.ilast].x);
                    inner_min_max.maxx = Math.Max(vc.pbase[outer_path.ifirst].x, vc.pbase[outer_path.ilast].x);
                    inner_min_max.miny = Math.Min(vc.pbase[outer_path.ifirst].y, vc.pbase[outer_path.ilast].y);
                    inner_min_max.maxy = Math.Max(vc.pbase[outer_path.ifirst].y, vc.pbase[outer_path.ilast].y);

                    ib = inner_group.ifirst;

                    /* a polyline path that ends where the second group starts
                    skips the first path of the second group */
                    ref DPATH inner_path = ref vc.pathbase[ib];

                    // Two consecutive polyline paths share their joint point; skipping the first
                    // path of the second group keeps that shared vertex from being reported as a
                    // touch.
                    if ((outer_path.ilast == inner_path.ifirst)
                        && (outer_path.quad < 4))
                    {
                        ib++;
                    }

                    /* (mega-loop, over the all 2nd arcs) */
                    for (; ib < inner_group.ilast; ib++)
                    {
                        ref DPATH inner_path_ = ref vc.pathbase[ib];

                        if (inner_min_max.minx > Math.Max(vc.pbase[inner_path_.ifirst].x, vc.pbase[inner_path_.ilast].x)
                            || inner_min_max.maxx < Math.Min(vc.pbase[inner_path_.ifirst].x, vc.pbase[inner_path_.ilast].x)
                            || inner_min_max.miny > Math.Max(vc.pbase[inner_path_.ifirst].y, vc.pbase[inner_path_.ilast].y)
                            || inner_min_max.maxy < Math.Min(vc.pbase[inner_path_.ifirst].y, vc.pbase[inner_path_.ilast].y))
                        {
                            continue;
                        }

                        int err = vf_testpathpair(ref outer_path, ref inner_path_, ref vc);
                        if (err != 0)
                        {
                            return err;
                        }
                    }
                }  // ia
            }  // gr2
        }  // gr1

        return 0;
    }



    internal static int vf_testpathpair(ref DPATH p1, ref DPATH p2, ref VDATA vc)
    /* ip1, ip2		C(A)	current and last coordinate of the first path   */
    /* jp1, jp2		C(A)	current and last coordinate of the second path  */
    /* s3, s4		C(A)	steps over the coordinates                      */
    {
        int err;

        // quad 4 or more marks an arc path; only a pair of arcs goes to vf_testarcpaths, any mix with a
        // polyline takes the coordinate sweep below.
        if (p1.quad > 3 && p2.quad > 3)  // if (p1->arc && p2->arc)
        {
            err = vf_testarcpaths(ref p1, ref p2, ref vc);
        }
        else
        {
            int s3 = 2, s4 = s3, s1, n, ip1, ip2, jp1, jp2, constant_start, ps_chk, pt_chk;
            SgCoordinateArrayAdapter p1Points = new SgCoordinateArrayAdapter(vc.pbase);
            SgCoordinateArrayAdapter p2Points = new SgCoordinateArrayAdapter(vc.pbase);
            SgSimpleIntLine pss1 = new SgSimpleIntLine(), pss2 = new SgSimpleIntLine();

            // Points are read as a flat array of alternating x,y values, so point k starts at
            // index 2k and a step of one point is 2.
            ip1 = p1.ifirst * 2;
            ip2 = p1.ilast * 2;
            jp1 = p2.ifirst * 2;
            jp2 = p2.ilast * 2;


            // constant_start picks the sweep axis: for odd quads the indices move to y (offset 1),
            // for even quads they stay on x. Each path is monotone on that axis.
            if (p1.quad >= 4)
            {
                /* ARC */
                constant_start = p2.quad % 2;
            }
            else
            {
                /* LINE */
                constant_start = p1.quad % 2;
            }

            // After this shift ip/jp address the sweep coordinate; s1 and n hold the offsets
            // needed to get back to the x value of the segment start.
            if (constant_start != 0)
            {
                ip1++;
                ip2++;
                jp1++;
                jp2++;
            }

            n = constant_start;
            s1 = n;

            /* define direction  */
            if (p1Points.op_Subscript(ip1) > p1Points.op_Subscript(ip2))
            {
                int ielm = ip2;
                ip2 = ip1;
                ip1 = ielm;
                s3 = -2;
                s1 += 2;
            }
            if (p2Points.op_Subscript(jp1) > p2Points.op_Subscript(jp2))
            {
                int ielm = jp2;
                jp2 = jp1;
                jp1 = ielm;
                s4 = -2;
                n += 2;
            }

            /* define start for the search */
            if (p1Points.op_Subscript(ip1) < p2Points.op_Subscript(jp1))
            {
                for (; ip1 != ip2 && p1Points.op_Subscript(ip1 + s3) < p2Points.op_Subscript(jp1); ip1 += s3)
                {
                    ;
                }
            }
            else if (p2Points.op_Subscript(jp1) < p1Points.op_Subscript(ip1))
            {
                for (; jp1 != jp2 && p2Points.op_Subscript(jp1 + s4) < p1Points.op_Subscript(ip1); jp1 += s4)
                {
                    ;
                }
            }

            /* walk both paths along the coordinate */
            while (
                (ip1 != ip2)
                && (jp1 != jp2)
                && (p1Points.op_Subscript(ip1) <= p2Points.op_Subscript(jp2))
                && (p2Points.op_Subscript(jp1) <= p1Points.op_Subscript(ip2)))
            {
                // ps_chk and pt_chk are the x indices of the current segments; shifting them right
                // by one gives the point index passed to vf_ltest.
                ps_chk = ip1 - s1;
                pt_chk = jp1 - n;
                pss1.p1.x = p1Points.op_Subscript(ps_chk + 0);
                pss1.p1.y = p1Points.op_Subscript(ps_chk + 1);
                pss1.p2.x = p1Points.op_Subscript(ps_chk + 2);
                pss1.p2.y = p1Points.op_Subscript(ps_chk + 3);
                pss2.p1.x = p2Points.op_Subscript(pt_chk + 0);
                pss2.p1.y = p2Points.op_Subscript(pt_chk + 1);
                pss2.p2.x = p2Points.op_Subscript(pt_chk + 2);
                pss2.p2.y = p2Points.op_Subscript(pt_chk + 3);

                /* least max */
                if ((Math.Max(pss1.p1.x, pss1.p2.x) >= Math.Min(pss2.p1.x, pss2.p2.x))
                    && (Math.Min(pss1.p1.x, pss1.p2.x) <= Math.Max(pss2.p1.x, pss2.p2.x))
                    && (Math.Max(pss1.p1.y, pss1.p2.y) >= Math.Min(pss2.p1.y, pss2.p2.y))
                    && (Math.Min(pss1.p1.y, pss1.p2.y) <= Math.Max(pss2.p1.y, pss2.p2.y)))
                {
                    /* returns !=0 on error */
                    err = vc.vf_ltest(ps_chk >> 1, pt_chk >> 1, ref pss1, ref pss2, p1.shell, p2.shell, ref vc);
                    if (err != 0)
                    {
                        return err;
                    }
                }

                /* select step */
                if (p1Points.op_Subscript(ip1 + s3) == p2Points.op_Subscript(jp1 + s4))
                {
                    if (jp1 + s4 == jp2)
                    {
                        ip1 += s3;
                    }
                    else
                    {
                        jp1 += s4;
                    }
                }
                else if (p1Points.op_Subscript(ip1 + s3) < p2Points.op_Subscript(jp1 + s4))
                {
                    ip1 += s3;
                }
                else
                {
                    jp1 += s4;
                }
            }

            err = 0;
        }

        return err;
    }



    /* ARC | ARC intersection test, reports no error */
    internal static int vf_testarcpaths(ref DPATH p1, ref DPATH p2, ref VDATA vc)
    {
        return 0;
    }


    /* returns !=0 on error and properly change .state of SHELLs */
    /* simple intersection test for 2 lines */
    internal static int vf_testlines(int ia, int ib, ref SgSimpleIntLine a, ref SgSimpleIntLine b,
        uint isa, uint isb, ref VDATA vc)
    {
        ZLINE za1, zb1;
        za1 = new ZLINE();
        zb1 = new ZLINE();

        /* project both lines */
        dw(ref za1, ref a);
        dw(ref zb1, ref b);

        // gf classifies the pair: 0 means no contact, 2 is the degenerate case handled first
        // below.
        int line_type = gf(ref za1, ref zb1);

        if (line_type == 0)
        {
            return 0;
        }

        ref SHELL s1 = ref vc.shellbase[(int)isa];
        ref SHELL s2 = ref vc.shellbase[(int)isb];

        int chko, pom = 0, sl;
        int ip1 = ia;
        int ip2 = ib;  /* linear coords */

        /* MUL - most of degenerate cases are here */
        if (line_type == 2)
        {
            /* both ends coincide */
            if (vf_comparevertices(ia, ib, ref vc) == 0 && vf_comparevertices(ia + 1, ib + 1, ref vc) == 0)
            {
                /* we are looking for intersection of proper fragments */
                if (s1.partno != s2.partno  /* not the same part */
                    && (s1.area < 0 && s2.area > 0
                            && (vc.flag[ip1] & 4) != 0
                        || s1.area > 0 && s2.area < 0
                            && (vc.flag[ip2] & 4) != 0))
                {
                    chko = 1;
                }
                else
                {
                    chko = 0;
                }

                if (chko == 0)
                {
                    s1.state |= 2;
                    s2.state |= 2;

                    return -2035;  /* self cross : VERT */
                }
            }

            /* ends coincide crosswise */
            if (vf_comparevertices(ia, ib + 1, ref vc) == 0 && vf_comparevertices(ia + 1, ib, ref vc) == 0)
            {
                vc.flag[ip1] = 4;
                if (vc.flag[ip1 + 1] == 0)
                {
                    vc.flag[ip1 + 1] = 1;
                }

                vc.flag[ip2] = 4;
                if (vc.flag[ip2 + 1] == 0)
                {
                    vc.flag[ip2 + 1] = 1;
                }

                s1.state |= 5;
                s2.state |= 5;

                // A shared edge is an error for a polyline but accepted for an area.
                return vc.isarea == 0 ? -2035 : 0;
            }
        }  /* line_type == 2 */


        /* one of four shell vertices is "the strike" */

        bool shellIntersectionFound = false;
        if (vf_comparevertices(ia, ib, ref vc) == 0)
        {
            if (vc.flag[ip1] == 0)
            {
                vc.flag[ip1] = 1;
            }

            if (0 == vc.flag[ip2])
            {
                vc.flag[ip2] = 1;
            }

            shellIntersectionFound = true;
            pom = 10;
        }
        else if (vf_comparevertices(ia, ib + 1, ref vc) == 0)
        {
            // The closing point of the same shell equals its first point; that join is not counted
            // as a touch.
            if (isa != isb || s1.ifirst != ia || s2.ilast != ib + 1)
            {
                if (0 == vc.flag[ip1])
                {
                    vc.flag[ip1] = 1;
                }

                if (vc.flag[ip2 + 1] == 0)
                {
                    vc.flag[ip2 + 1] = 1;
                }

                shellIntersectionFound = true;
                pom = 9;
            }
        }
        else if (vf_comparevertices(ia + 1, ib, ref vc) == 0)
        {
            if (a.p2.op_Inequality(ref b.p1))
            {
                if (vc.flag[ip2] == 0)
                {
                    vc.flag[ip2] = 1;
                }

                if (vc.flag[ip1 + 1] == 0)
                {
                    vc.flag[ip1 + 1] = 1;
                }

                shellIntersectionFound = true;
                pom = 6;
            }
        }
        else if (vf_comparevertices(ia + 1, ib + 1, ref vc) == 0)
        {
            if (vc.flag[ip1 + 1] == 0)
            {
                vc.flag[ip1 + 1] = 1;
            }
            if (vc.flag[ip2 + 1] == 0)
            {
                vc.flag[ip2 + 1] = 1;
            }

            shellIntersectionFound = true;
            pom = 5;
        }
        else
        {
            s1.state |= 8;
            s2.state |= 8;

            return -2035;
        }

        if (shellIntersectionFound)
        {
            if (vc.isarea != 0)
            {
                // Two inner rings (negative area) of different parts may not touch.
                if (s1.partno != s2.partno
                        && s1.area < 0 && s2.area < 0)
                {
                    return -2034;
                }
            }
            else
            {
                sl = 0;
                if (ia == s1.ifirst)
                {
                    sl |= 8;
                }

                if (ia + 1 == s1.ilast)
                {
                    sl |= 4;
                }

                if (ib == s2.ifirst)
                {
                    sl |= 2;
                }

                if (ib + 1 == s2.ilast)
                {
                    sl |= 1;
                }

                if ((pom & sl) != pom)
                {
                    return -2035; /* self cross : VERT */
                }
            }
            s1.state |= 1;
            s2.state |= 1;
        }

        // Overlapping collinear segments where one contains the other are rejected after the
        // vertex handling above.
        if (line_type == 2)
        {   /*COMBINED */
            /* simple overlaying shell test */
            if (Math.Max(a.p1.x, a.p2.x) <= Math.Max(b.p1.x, b.p2.x)
                    && Math.Min(a.p1.x, a.p2.x) >= Math.Min(b.p1.x, b.p2.x)
                    && Math.Max(a.p1.y, a.p2.y) <= Math.Max(b.p1.y, b.p2.y)
                    && (Math.Min(a.p1.y, a.p2.y) >= Math.Min(b.p1.y, b.p2.y))
                || Math.Max(a.p1.x, a.p2.x) >= Math.Max(b.p1.x, b.p2.x)
                    && Math.Min(a.p1.x, a.p2.x) <= Math.Min(b.p1.x, b.p2.x)
                    && Math.Max(a.p1.y, a.p2.y) >= Math.Max(b.p1.y, b.p2.y)
                    && (Math.Min(a.p1.y, a.p2.y) <= Math.Min(b.p1.y, b.p2.y)))
            {
                s1.state |= 8;
                s2.state |= 8;

                return -2035;  /* self cross : VERT */
            }
        }

        return 0;
    }


    /* intersection test for 2 ARCS */
    internal static int vf_testarcs(int ia, int ib, ref SgSimpleIntLine a, ref SgSimpleIntLine b,
                uint sa, uint sb, ref VDATA vc)
    {
        return 0;
    }


    /* compares two vertices by x, then y, then z: */
    /* -1 if the first is smaller, 1 if it is greater, 0 if they are equal */
    internal static int vf_comparevertices(int ip1, int ip2, ref VDATA vc)
    {
        int res;

        // z is compared only when zbase exists; with equal x and y and no z data the points count
        // as equal.
        res = vc.pbase[ip1].x != vc.pbase[ip2].x
            ? vc.pbase[ip1].x <= vc.pbase[ip2].x ? -1 : 1
            : vc.pbase[ip1].y != vc.pbase[ip2].y
                ? vc.pbase[ip1].y <= vc.pbase[ip2].y ? -1 : 1
                : vc.zbase != null && (vc.zbase[ip1] - vc.zbase[ip2] != 0)
                    ? vc.zbase[ip1] - vc.zbase[ip2] <= 0 ? -1 : 1
                    : 0;
        return res;
    }


    /* sorts the shells by area and tests which shell lies inside which; */
    /* closed shells that lie in no hole of their own part become virtual. */
    /* returns the number of such shells or -2034 on a misplaced hole */
    internal static int vf_nestshells(ref VDATA vc)
    /* vc			in, out	data struct ptr		      */
    /* j0, j1		C(A)		shell indices			      */
    /* ip0, upper	C(A)		point index and result	      */
    /* areatype1		C(A)		shell lies in a hole of its part    */
    {
        int j0, upper = 0;
        int j1, areatype1;

        /* define shell - shell links */
        ShellAreaComp shellAreaComp = new ShellAreaComp();

        // Shells are sorted by area, then walked from the last one down; each is tested only
        // against shells after it in the sorted order.
        Array.Sort(vc.shellbase, 0, vc.shells, shellAreaComp);

        int shellForTestingCount = vc.shells - 1;
        for (j0 = shellForTestingCount; j0 >= 0; j0--)
        {
            ref SHELL outer_shell = ref vc.shellbase[j0];

            int ip0 = outer_shell.ifirst;
            int ipe = outer_shell.ilast;

            /* take the middle of the first segment that is not of zero length */
            SgSimpleIntPoint inside_point = new SgSimpleIntPoint();
            long LY, LX;
            // The test point is the middle of the first segment with a non-zero half step; e.g.
            // from (0,0) to (1,0) the halves are 0 and the next segment is tried. If all are too
            // short, the last midpoint is kept.
            do
            {
                LX = (vc.pbase[ip0 + 1].x - vc.pbase[ip0].x) / 2;
                LY = (vc.pbase[ip0 + 1].y - vc.pbase[ip0].y) / 2;

                inside_point.x = vc.pbase[ip0].x + LX;
                inside_point.y = vc.pbase[ip0].y + LY;  /* ctrl point */

                ip0++;
            } while ((ip0 < ipe) && (LX == 0) && (LY == 0));

            areatype1 = 0;

            for (j1 = j0 + 1; j1 <= shellForTestingCount; j1++)
            {
                ref SHELL inner_shell = ref vc.shellbase[j1];

                /* do not allow new children for virtual parents */
                if (inner_shell.type == 0)
                {
                    continue;
                }

                /* save time, don't look up the hierarchy */
                if (outer_shell.win.minx < inner_shell.win.minx
                    || outer_shell.win.miny < inner_shell.win.miny
                    || outer_shell.win.maxx > inner_shell.win.maxx
                    || outer_shell.win.maxy > inner_shell.win.maxy)
                {
                    continue;  // --> for(j1 = j0+1; j1 <= shellForTestingCount; j1++)
                }

                // The first containing shell found is taken as the direct parent and the search
                // stops there.
                if (0 != vf_pointinshell(ref inner_shell, ref inside_point, ref vc))
                {
                    /* a hole */
                    if (outer_shell.type == 2)
                    {
                        if (inner_shell.type == 1 && outer_shell.partno != inner_shell.partno)
                        {
                            break;
                        }

                        return -2034; /* misplaced hole */
                    }

                    /* inside a hole of the same part */
                    if (inner_shell.type == 2 && outer_shell.partno == inner_shell.partno)
                    {
                        areatype1 = 1;
                    }

                    break;
                }
            }

            /* clear empty closed shell */
            if (outer_shell.type == 1 && areatype1 == 0)
            {
                outer_shell.type = 0;
                upper++;
            }
        }

        /* restore the order of the shells */
        ShellNumberComp shellNumberComp = new ShellNumberComp();
        Array.Sort(vc.shellbase, 0, vc.shells, shellNumberComp);

        return upper;
    }



    /* returns != 0 if got inside_point inside the shell */
    internal static int vf_pointinshell(ref SHELL shell, ref SgSimpleIntPoint inside_point, ref VDATA vc)
    /* shell			in	tested shell				 */
    /* inside_point		in	tested point				 */
    /* vc					in	common struct ptr		 */
    {
        int i, j, ansr, t;
        SgSimpleIntLine pss, fs;

        ansr = 0;


        fs = new SgSimpleIntLine();
        pss = new SgSimpleIntLine();

        for (t = shell.ifirstgroup; t < shell.ilastgroup; t++)
        {
            GROUP cur_group = vc.groupbase[t];

            SgSimpleIntPoint ptTest = inside_point;

            // Ray casting to the left: a crossing toggles ansr. Using >= on max y and < on min y
            // counts a vertex on the ray for only one of its two segments.
            if (ptTest.y >= cur_group.win.maxy
                || ptTest.y <  cur_group.win.miny
                || ptTest.x <  cur_group.win.minx)
            {
                continue;
            }

            for (j = cur_group.ifirst; j < cur_group.ilast; j++)
            {
                DPATH cur_path = vc.pathbase[j];

                if (ptTest.y >= Math.Max(vc.pbase[cur_path.ifirst].y, vc.pbase[cur_path.ilast].y)
                        || ptTest.y < Math.Min(vc.pbase[cur_path.ifirst].y, vc.pbase[cur_path.ilast].y)
                        || ptTest.x < Math.Min(vc.pbase[cur_path.ifirst].x, vc.pbase[cur_path.ilast].x))
                {
                    continue;
                }

                // A path wholly to the left of the point at its y is crossed exactly once, since
                // paths are monotone, so its segments need not be checked.
                if (ptTest.x >= Math.Max(vc.pbase[cur_path.ifirst].x, vc.pbase[cur_path.ilast].x))
                {
                    ansr = 1 - ansr;
                }
                else
                {
                    for (i = cur_path.ifirst; i < cur_path.ilast; i++)
                    {
                        fs.p1 = vc.pbase[i];
                        fs.p2 = vc.pbase[i + 1];

                        if (Math.Min(fs.p1.x, fs.p2.x) > ptTest.x
                                || Math.Max(fs.p1.y, fs.p2.y) <= ptTest.y
                                || Math.Min(fs.p1.y, fs.p2.y) > ptTest.y)
                        {
                            continue;
                        }

                        if (Math.Max(fs.p1.x, fs.p2.x) <= ptTest.x)
                        {
                            ansr = 1 - ansr;
                        }
                        else if (fs.p1.y != fs.p2.y)
                        {
                            // Segments are oriented downward so the sign of the cross product
                            // alone tells whether the point is right of the segment.
                            if (fs.p1.y > fs.p2.y)
                            {
                                pss = fs;
                            }
                            else
                            {
                                pss.p1 = fs.p2;
                                pss.p2 = fs.p1;
                            }

                            // The cross product is taken in double to avoid overflowing long
                            // coordinates.
                            if ((double)(ptTest.x - pss.p2.x) * (double)(pss.p1.y - pss.p2.y)
                                    - (double)(ptTest.y - pss.p2.y) * (double)(pss.p1.x - pss.p2.x) >= 0)
                            {
                                ansr = 1 - ansr;
                            }
                        }
                    }
                }
            }
        }

        return ansr;
    }



    internal static int vf_rebuildfeature(ref VDATA vc)
    /* vc		in, out		data struct ptr			   */
    /* j		C(C)		point table size		   */
    /* [ 0, ]err	in, out   error codes			   */
    {
        int err;

        /* count the link records first, then fill them in */

        vc.rm.strings = vf_buildlinkrecords(null, 0, ref vc);

        if (vc.rm.strings == 0)
        {
            return -2008;
        }

        vc.rm.lbase = new VF_LDEX[vc.rm.strings]; /* area for the link structures */

        vc.rm.strings = vf_buildlinkrecords(vc.rm.lbase, 1, ref vc);

        err = ChainLinesByAngle(ref vc);

        if (err != 0)
        {
            return err;
        }

        /* fill in the total integer point tables */
        int j;
        // Each shell, part and turn may add one closing point, so the tables get that many extra
        // slots.
        j = vc.turns + vc.parts + vc.shells;  /* base table size */
        j += vc.points;

        vc.pbase = new SgSimpleIntPoint[j];

        // z and m tables are reallocated only if they existed, so their presence stays the same.
        if (vc.zbase != null)
        {
            vc.zbase = new long[j];
        }

        if (vc.mbase != null)
        {
            vc.mbase = new long[j];
        }

        vc.shellbase = new SHELL[(vc.turns + vc.parts + vc.shells) * 4 + vc.paths + vc.groups + vc.shells];
        vc.pathbase = new DPATH[(vc.turns + vc.parts + vc.shells) * 4 + vc.paths + vc.groups + vc.shells];
        vc.groupbase = new GROUP[(vc.turns + vc.parts + vc.shells) * 4 + vc.paths + vc.groups + vc.shells];

        /* zero the counters */

        vc.groups = 0;
        vc.paths = 0;
        vc.shells = 0;
        vc.points = 0;
        vc.parts = 0;


        /* fill 'em up */

        err = vf_collectshells(ref vc);
        if (err != 0) return err;

        err = ns(ref vc);
        if (err != 0) return err;

        err = vf_groupshells(ref vc);
        if (err != 0) return err;  /* compute the group and shell windows */

        err = NestShells(ref vc);
        if (err != 0) return err;

        err = JoinShells(ref vc);

        return err;
    }



    /* returns number of link records */
    internal static int vf_buildlinkrecords(VF_LDEX[] ld, int not_dryrun, ref VDATA vc)
    /* vc			in	ptr to common struct          */
    /* ld			out	base of indirected table      */
    /* klr			C(A)	next free link record         */
    /* strings		out	total number of strings	      */
    /* not_dryrun		in	do u wanna do it for real	      */
    {
        int strings, j_ia_ib;
        int klr = 0;
        int i, ip0;

        sbyte[] flag = vc.flag;

        strings = 0;

        for (i = 0; i < vc.shells; i++)
        {
            SHELL s = vc.shellbase[i];

            for (j_ia_ib = s.ifirst; j_ia_ib < s.ilast; )
            {
                // Points with flag above 1 are skipped as string starts; a string begins at a
                // point flagged 0 or 1.
                for (; j_ia_ib < s.ilast && flag[j_ia_ib] > 1; j_ia_ib++)
                {
                    ;
                }

                // no more points in this shell
                if (j_ia_ib >= s.ilast)
                {
                    break;  // --> for (i = 0; i < vc.shells; i++)
                }

                // start point of the string
                ip0 = j_ia_ib;

                // find the next flagged point
                for (j_ia_ib++; j_ia_ib < s.ilast && 0 == flag[j_ia_ib]; j_ia_ib++)
                {
                    ;
                }

                // if the points coincide
                if (0 == vf_comparevertices(ip0, j_ia_ib, ref vc))
                {
                    if (not_dryrun != 0)
                    {
                        /* add the single segment */
                        ld[klr].ip1 = ip0;
                        ld[klr].ip2 = ld[klr].ip1 + 1;
                        ld[klr].imid = ld[klr].ip1 + 1;
                        ld[klr + 1].ip1 = ld[klr].ip2;
                        ld[klr + 1].ip2 = ld[klr].ip1;
                        ld[klr + 1].imid = ld[klr].imid;

                        klr += 2;
                    }

                    ip0++;
                    strings += 2;
                }

                if (not_dryrun != 0)
                {
                    /* add back shell link */
                    ld[klr].ip1 = ip0;
                    ld[klr].ip2 = j_ia_ib;
                    ld[klr].imid = ld[klr].ip1 + 1;
                    ld[klr + 1].ip1 = ld[klr].ip2;
                    ld[klr + 1].ip2 = ld[klr].ip1;
                    ld[klr + 1].imid = ld[klr].imid;

                    klr += 2;
                }

                strings += 2;
            }
        }

        return strings;
    }



    /* collects the linked strings into closed shells, returns 0 or an error code */
    internal static int vf_collectshells(ref VDATA vc)
    /* i, i1, sh1, err	C(A)	loop and temporary vars		*/
    /* l					C(C)		string path length		*/
    /* vc					in,out	ptr to common struct		*/
    /* vc.shellbase                out	shells - base table		*/
    {
        int i = 0, i1 = 0, sh1 = 0;
        int l;
        int err;

        int end = i + vc.rm.strings;

        for (; ; i++)
        {
            /* skip used and backward strings */
            for (; i < end && !(vc.rm.lbase[i].index != -1 && vc.rm.lbase[i].ip1 <= vc.rm.lbase[i].ip2); i++)
            {
                ;
            }

            if (i >= end)
            {
                vc.points = i1;

                if (vc.shells == 0)
                {
                    err = -2008;
                }
                else
                {
                    err = 0;
                }

                return err;
            }

            /* start string over the vc.pbase */

            vc.shellbase[sh1].ifirst = i1;

            int start = i;
            do
            {
                ref VF_LDEX cur = ref vc.rm.lbase[i];

                l = cur.ip2 - cur.ip1;

                // Zero or negative length means the link records are inconsistent.
                if (l < 1)
                {
                    err = -2027;  /* computing control error */

                    return err;
                }

                // Only l points are copied; the end point of each string is the first point of the
                // next one in the chain.
                Array.Copy(vc.feat.pt, cur.ip1, vc.pbase, i1, l);

                if (vc.zbase != null)
                {
                    Array.Copy(vc.feat.zpt, cur.ip1, vc.zbase, i1, l);
                }

                if (vc.mbase != null)
                {
                    Array.Copy(vc.feat.mval, cur.ip1, vc.mbase, i1, l);
                }

                i1 += l;

                int j = cur.index;
                cur.index = -1;  /* string is used */

                // index links to the next string of the same ring; the chain must return to start,
                // or the walk never ends.
                i = j;
            } while (i != start);

            /* close the shell with its first point */
            vc.pbase[i1] = vc.feat.pt[vc.rm.lbase[i].ip1];

            ref SHELL outer_shell = ref vc.shellbase[sh1];

            if (vc.zbase != null)
            {
                vc.zbase[i1] = vc.zbase[outer_shell.ifirst];
            }
            if (vc.mbase != null)
            {
                vc.mbase[i1] = vc.mbase[outer_shell.ifirst];
            }

            outer_shell.ilast = i1;
            i1++;
            outer_shell.shellno = (uint)vc.shells;
            vc.shells++;

            /* fill shell area & type */
            outer_shell.area = RingSignedArea(vc.pbase, outer_shell.ifirst, outer_shell.ilast);

            if (outer_shell.area > 0)
            {
                outer_shell.type = 2;
            }
            else
            {
                outer_shell.type = 1;
            }

            sh1++;
        }
    }
}
