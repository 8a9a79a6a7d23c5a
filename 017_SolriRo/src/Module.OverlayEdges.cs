using System;
using SolriRo;
using SolriRo.overlay;

internal partial class Module
{
  // ov_orderedges() sorts the edge list and, at every node, reorders the links of the
  // edges that meet there by the angle of their segment leaving the node
  internal static int ov_orderedges(OVDATA mem)
  {
    OV_LDEX[] edges = new OV_LDEX[100];
    OV_VECT[] vects = new OV_VECT[100];

    int i, j, k, iv, nev, size;
    int l, m;
    ovLfcomp db;
    ovLbcomp sb;

    SgSimpleIntPoint p1, p2, p3;
    double dx, dy;
    ovVcomp vb;


    size = mem.ildextop;
    // Fewer than four edges cannot give a usable edge list, and -2000 is the same code callers
    // treat as "rebuild or stop".
    if (size < 4)
      return -2000;

    sb = new ovLbcomp();
    sb.m = mem;
    // Sorting with ovLbcomp makes edges that end at the same point adjacent, so the scan below can
    // collect each node as one run.
    Array.Sort(mem.ldexbase, 0, size, sb);      // sort the edges

    vb = new ovVcomp();

    nev = 0;
    // Each edge's index starts as its own position, and the canned and used marks are cleared
    // before the node pass rewrites the links.
    for (i = 0; i < mem.ildextop; i++)
    {
      mem.ldexbase[i].index = nev++;
      mem.ldexbase[i].canned = 0;
      mem.ldexbase[i].used = 0;
    }

    mem.ildextop = i;
    // The scan relies on the list holding at least one edge; each pass consumes one run of edges
    // with equal end points.
    i = 0;
    do
    {
      // Find all edges that terminate at the same point, i.e. duplicate 
      // forward connection edges.
      j = i++;
      while (i < mem.ildextop)
      {
        if (mem.ldexbase[j].p2(mem).x != mem.ldexbase[i].p2(mem).x)
          break;
        if (mem.ldexbase[j].p2(mem).y != mem.ldexbase[i].p2(mem).y)
          break;
        i++;
      }
      size = i - j;
      // Every node must be shared by at least two edges, otherwise a ring cannot be closed through
      // it.
      if (size < 2)
        return -666;      // a node with a single connection

      // With exactly two edges at a node no angle sort is needed: exchanging their index values
      // makes each one continue into the other.
      if (size == 2)                  // Swap quick if 2
      {
        k = mem.ldexbase[j].index;
        mem.ldexbase[j].index = mem.ldexbase[j + 1].index;
        mem.ldexbase[j + 1].index = k;
      }
      else
      {                          // 3 or more connections to sort
        for (l = 0, k = j; k < i; k++, l++)
        {
          vects[l].iline = k;
          // The neighbour point one step back from ip2 along the edge's point run, towards ip1,
          // gives the direction in which the edge leaves the shared node.
          if (mem.ldexbase[k].ip2 > mem.ldexbase[k].ip1)
            m = mem.ldexbase[k].ip2 - 1;
          else
            m = mem.ldexbase[k].ip2 + 1;
          p3 = mem.ldexbase[k].pi(m,mem);
          p1 = mem.ldexbase[k].p2(mem);
          dx = p3.x - p1.x;
          p2 = mem.ldexbase[k].p2(mem);
          dy = p3.y - p2.y;
          // Atan2 returns an angle in the range -pi to pi, so sorting by it orders the edges
          // counter-clockwise starting from the negative x axis.
          vects[l].vector = Math.Atan2(dy, dx);
        }
        Array.Sort(vects, 0, size, vb);

        // can't have two vectors the same
        for (l = 0, m = size - 1; l < m; l++)
        {
          // Two edges that leave the node at the same angle have no defined order, so the walk
          // would be ambiguous and the whole pass is abandoned.
          if (vects[l].vector == vects[l + 1].vector)
            return -777;        // should not occur
        }

        // pick up the new order for the edges at this node
        for (l = 0, iv = 0, m = size; l < m; l++)
          edges[iv++] = mem.ldexbase[vects[l].iline];
        // The first edge is appended after the last so each edge at the node takes the index of
        // the next edge in angular order, closing the cycle.
        edges[iv] = edges[0];
        for (l = 0; l < iv; l++)
          edges[l].index = edges[l + 1].index;
        for (l = 0; j < i; j++, l++)
        {
          mem.ldexbase[j] = edges[l];
        }
      }
    } while (i < mem.ildextop);

    // The list is sorted again with ovLfcomp because ov_findedge() binary-searches with that same comparer,
    // and the index links must refer to this order.
    size = mem.ildextop;
    db = new ovLfcomp();
    db.m = mem;
    Array.Sort(mem.ldexbase, 0, size, db);      // sort the edges

    return 0;
  }


  // ov_annihilatesmallpolys() is the small polygon annihilator.  Every shell that can be built
  // from the unused edges is checked against the minimum polygon size and
  // the sliver factor.  A shell that fails either test has the matching
  // edge pairs canned and the remaining edges switched on or off, and
  // -2000 is returned so that the edge list gets rebuilt.
  //
  /// <param name="minpolysize">minpolysize is the minimum surviving area in any SR</param> 
  /// <param name="sliverfactor">sliverfactor determines how big an area has to be before it is not a sliver ratio</param> 
  /// <param name="mem">workspace used by the overlay process</param> 
  internal static int ov_annihilatesmallpolys(double minpolysize, double sliverfactor, OVDATA mem)
  {
    int originline, deleted, nshells, ret, i, j, ip;
    ovLfcomp comp;
    int major;
    double old_area;
    int deleteall;
    OV_LDEX lfcomp = default;

    deleted = 0;
    ret = eu(mem);
    if (ret != 0)
      return ret;
    comp = new ovLfcomp();
    comp.m = mem;

    nshells = mem.ishelltop;
    for (i = 0; ; i++)
    {
      // Edges already walked into a shell, and edges of type 0, never start a shell.
      while (i < mem.ildextop && (mem.ldexbase[i].used != 0 || mem.ldexbase[i].type == 0))
        i++;

      if (i >= mem.ildextop)
        break;

      // Shells found here are appended after the existing mem.ishelltop entries; the count is only
      // committed when no shell was deleted.
      ref SE_SHELL ThisShell = ref mem.shellbase[nshells];
      ThisShell.a = 2;
      ThisShell.ifirst = deleted;
      major = i;
      ThisShell.type = 0;

      // Loop around the polygon that starts at this edge and pick up the points
      do
      {
        ThisShell.type |= mem.ldexbase[i].type;
        mem.ldexbase[i].used = 1;
        ip = mem.ldexbase[i].ip1;
        if (ip < mem.ldexbase[i].ip2)
        {
          while (ip < mem.ldexbase[i].ip2)
            mem.stringbase[deleted++] = mem.ldexbase[i].pi(ip++,mem); 
        }
        else
        {
          while (ip > mem.ldexbase[i].ip2)
            mem.stringbase[deleted++] = mem.ldexbase[i].pi(ip--,mem); 
        }
        i = mem.ldexbase[i].index;
      } while (i != major);
      // The ring is closed by repeating the start point of the first edge, so the point count is
      // ilast - ifirst + 1 including the duplicate.
      mem.stringbase[deleted] = mem.ldexbase[i].p1(mem);
      ThisShell.ilast = deleted;
      deleted++;

      ThisShell.sected = (byte)mem.ldexbase[major].sected;
      ThisShell.flag2 = (byte)mem.ldexbase[major].selfonly;
      ThisShell.area = RingSignedArea(mem.stringbase,ThisShell.ifirst,ThisShell.ilast);
      old_area = Math.Abs(ThisShell.area);

      // Check to see if it is allowable to delete the small polygon:
      //       1. Min poly-size criteria (assume area big enough if so)
      //       2. Sliver criteria (assume area adequate if so)
      if ((old_area >= minpolysize) && ((ov_boundingsquarearea(mem.stringbase, ref ThisShell) / old_area) <= sliverfactor))
      {
        nshells++;
        continue;               // area assumed big enough
      }

      // go through the string and kill the reverse edge for any edge that
      // was stringbased, mark them canned and remember if we canned any
      deleteall = 0;
      j = major;
      do
      {
        lfcomp.ip1 = mem.ldexbase[j].ip2;
        lfcomp.ip2 = mem.ldexbase[j].ip1;
        lfcomp.imid = mem.ldexbase[j].imid;
        // ov_findedge() returns -2000 when no reverse edge is found, and that value is then used as an
        // index.
        originline = ov_findedge(ref lfcomp, comp, mem);
        if (((mem.ldexbase[j].@is & 2) == 0) && ((mem.ldexbase[originline].@is & 2) == 0))
        {
          mem.ldexbase[originline].canned = 1;
          mem.ldexbase[j].canned = 1;
          deleteall = 1;
        }
        j = mem.ldexbase[j].index;
      } while (j != major);

      // When every pair is protected by bit 1, the shell stays even though it is small or a
      // sliver.
      if (deleteall == 0)
      {    // nothing could be canned, so keep the shell
        nshells++;
        continue;
      }

      // turn the remaining edges and their reverse edges on or off
      ret = -2000;
      j = major;
      do
      {
        if (mem.ldexbase[j].canned == 0)
        {
          lfcomp.ip1 = mem.ldexbase[j].ip2;
          lfcomp.ip2 = mem.ldexbase[j].ip1;
          lfcomp.imid = mem.ldexbase[j].imid;
          originline = ov_findedge(ref lfcomp, comp, mem);
          // A type 2 shell is removed by setting the "is" bit on its own edges; any other type is
          // removed by setting the "not" bit, and the reverse edge gets the opposite bit.
          if (ThisShell.type == 2)
          {       // pull the hole
            mem.ldexbase[j].@is = (byte)((uint)mem.ldexbase[j].@is | 1u);
            mem.ldexbase[originline].@not = (byte)((uint)mem.ldexbase[originline].@not | 1u);
          }
          else
          {
            mem.ldexbase[j].@not = (byte)((uint)mem.ldexbase[j].@not | 1u);  // else poke a hole
            mem.ldexbase[originline].@is = (byte)((uint)mem.ldexbase[originline].@is | 1u);
          }
        }
        j = mem.ldexbase[j].index;
      } while (j != major);
    }

    // The new shell count is only kept when no small polygon forced a rebuild.
    if (ret == 0)
      mem.ishelltop = nshells;

    return ret;
  }

  // ov_resolveshells() - go thru the shells of the unused edges and can the edge pairs
  // that have to go.  If any were canned, the edge list is compressed and
  // reordered.  Then the final shells are built.
  internal static int ov_resolveshells(OVDATA mem)
  {
    int originline, iline, deleted, nshells, i;
    int itcan;
    byte uniontype;
    ovLfcomp comp;
    OV_LDEX tempedge = default;

    // eu() is reused here only as the status check; its nonzero result is returned unchanged.
    nshells = eu(mem);
    if (nshells != 0)
      return nshells;
    comp = new ovLfcomp();
    comp.m = mem;
    deleted = 0;

    for (i = 0; ; i++)
    {
      // Find a shell with one or more unused forward values, and start there.
      // Jump over previously used edges.
      while (i < mem.ildextop && (mem.ldexbase[i].used != 0 || mem.ldexbase[i].type == 0))
        i++;

      if (i >= mem.ildextop)
        break;

      iline = i;
      uniontype = 0;
      // Loop around the polygon that starts at this edge, Remember the
      // type of edge (union or intersect), and mark it as used
      do
      {
        // type holds bits 1 and 2, so uniontype becomes 3 when the shell mixes both kinds of edge.
        uniontype |= mem.ldexbase[i].type;
        mem.ldexbase[i].used = 1;
        i = mem.ldexbase[i].index;
      } while (i != iline);

      // Go around the shell again and can each edge and its reverse edge:
      // in a shell of both types when its "is" value is not 3, otherwise
      // when it has any "not" value.
      do
      {
        // In a shell with both types, an edge survives only when both "is" bits are set; in any
        // other shell, a single "not" bit cans it.
        if (uniontype == 3)
            itcan = (mem.ldexbase[i].@is != 3) ? 1 : 0;
        else
            itcan = (mem.ldexbase[i].@not != 0) ? 1 : 0;
        if (itcan != 0)
        {
          tempedge.a = mem.ldexbase[i].a;
          tempedge.ip1 = mem.ldexbase[i].ip2;
          tempedge.ip2 = mem.ldexbase[i].ip1;
          tempedge.imid = mem.ldexbase[i].imid;
          originline = ov_findedge(ref tempedge, comp, mem);
          mem.ldexbase[originline].canned = 1;
          mem.ldexbase[i].canned = 1;
          deleted = 1;
        }
        i = mem.ldexbase[i].index;
      } while (i != iline);
    }

    // if we canned any edges, then drop them from the list and reorder
    // what is left.
    if (deleted != 0)
    {
      // If ov_dropcannededges() finds nothing canned it returns nonzero, and this pass reports 0 or -2000
      // depending on whether any shells already exist.
      iline = ov_dropcannededges(mem);
      if (iline != 0)
        return mem.ishelltop <= 0 ? -2000 : 0;
      deleted = ov_orderedges(mem);
      if (deleted != 0)
        return deleted != -2000 ? deleted : (mem.ishelltop <= 0 ? -2000 : 0);
    }
    else
    {
      // When nothing was canned, the used marks are cleared so ov_buildshells() can walk the same shells
      // again.
      for (i = 0; i < mem.ildextop; i++)
        mem.ldexbase[i].used = 0;
    }

    return ov_buildshells(mem);
  }

  // ov_buildshells() - the final shells are built by this routine from the unused edges
  // in the edge list.  The points of each shell are collected in the string
  // array.
  internal static int ov_buildshells(OVDATA mem)
  {
    int deleted, nshells, i, ip;

    nshells = mem.ishelltop;
    deleted = 0;

    // nshells is advanced only after a shell is completed, so on exit mem.ishelltop equals the
    // number of shells built.
    for (i = 0; ; i++, nshells++)
    {
      while (i < mem.ildextop && (mem.ldexbase[i].used != 0 || mem.ldexbase[i].type == 0))   // skip over previously used up edges
        i++;

      if (i >= mem.ildextop)
      {
        mem.ishelltop = nshells;
        break;
      }

      int iline = i;              // Found another unused edge
      ref SE_SHELL nextshell = ref mem.shellbase[nshells];
      nextshell.a = 2;
      nextshell.ifirst = deleted;
      nextshell.type = 0;
      SgSimpleIntPoint p1;

      // Loop around the edge that starts at this edge.  Remember the
      // type of edge (union or intersect), and mark it as used
      do
      {
        nextshell.type |= mem.ldexbase[i].type;
        mem.ldexbase[i].used = 1;
        // Point runs are copied without their end point; that point arrives as the start of the
        // next edge, so the joints are not duplicated.
        if ((ip = mem.ldexbase[i].ip1) < mem.ldexbase[i].ip2)
        {
          while (ip < mem.ldexbase[i].ip2)
          {
            mem.stringbase[deleted++] = mem.ldexbase[i].pi(ip++,mem);  // pick up the point and next index
          }
        }
        else
        {
          while (ip > mem.ldexbase[i].ip2)
          {
            mem.stringbase[deleted++] = mem.ldexbase[i].pi(ip--,mem);  // pick up the point and next index
          }
        }
        i = mem.ldexbase[i].index;                       // Set next index to follow
      } while (i != iline);

      p1 = mem.ldexbase[i].p1(mem);
      mem.stringbase[deleted] = p1;
      nextshell.ilast = deleted;
      deleted++;

      nextshell.sected = (byte)mem.ldexbase[iline].sected;
      nextshell.flag2 = (byte)mem.ldexbase[iline].selfonly;
      nextshell.flag1 = 0;
      // The area comes from RingSignedArea() over the closed ring; its sign is used later to tell outer rings
      // from holes.
      nextshell.area = RingSignedArea(mem.stringbase, nextshell.ifirst, nextshell.ilast);  // set shell appearance
    }

    return 0;
  }

  // ov_boundingsquarearea() - find the bounding square around the input mini polygon, and
  // return its area
  internal static double ov_boundingsquarearea(SgSimpleIntPoint[] pts, ref SE_SHELL S)
  {
    int i = S.ifirst;
    // Coordinates are widened to long so that differences of int coordinates cannot overflow.
    long maxy = pts[i].y, maxx = pts[i].x;
    long miny = maxy, minx = maxx;
    for (i++; i <= S.ilast; i++)
    {
      // The else-if is sufficient because min and max start at the same first point, and one
      // coordinate can only extend one side at a time.
      if (pts[i].x < minx)
      {
        minx = pts[i].x;
      }
      else if (pts[i].x > maxx)
      {
        maxx = pts[i].x;
      }
      if (pts[i].y < miny)
      {
        miny = pts[i].y;
      }
      else if (pts[i].y > maxy)
      {
        maxy = pts[i].y;
      }
    }
    maxx -= minx;
    maxy -= miny;
    double area;
    // The area of a square on the larger extent is returned. For example, extents 10 and 3 give
    // 100.
    double temp = maxx > maxy ? maxx : maxy;
    area = temp * temp;
    return area;
  }


  // ov_dropcannededges() - drop the canned edges from the edge list.
  // Return value: 0 when edges were dropped, -2000 when none was canned.
  internal static int ov_dropcannededges(OVDATA mem)
  {
    int i, j;

    j = 0;
    for (i = 0; i < mem.ildextop; i++)
    {
      if (mem.ldexbase[i].canned == 0)
      {
        // This is a stable compaction: the surviving edges keep their relative order, so the sort
        // order ov_findedge() relies on is kept.
        if (j < i)
          mem.ldexbase[j] = mem.ldexbase[i];
        j++;
      }
    }
    if (j == mem.ildextop)
    {      // If none canned, we are done
      return -2000;
    }
    mem.ildextop = j;                 // Otherwise, set new edge list size

    return 0;
  }


  // ov_findedge -- find a particular line in the edge list (on a binary search basis)
  internal static int ov_findedge(ref OV_LDEX sld,ovLfcomp cmp, OVDATA mem)
  {
    int j, i, k;

    i = 0;                     /* find the reverse edge */
    j = mem.ildextop - 1;
    for (;;)
    {
      if (i > j)
      {
        k = -2000;
        break;
      }
      // (i + j) / 2 is safe here because both bounds are array indices well below int.MaxValue.
      k = (i + j) / 2;
      int comp = cmp.Compare(sld, mem.ldexbase[k]);
      if (comp < 0)
      {
        j = k - 1;              /* look in left part of list */
      }
      else if (comp > 0)
      {
        i = k + 1;              /* look in right part of list */
      }
      else
      {
        break;
      }
    }
    return k;
  }

  // ov_buildworkspec() - point the work feature spec at the shell list and the string
  // points, then build its paths and groups.
  internal static int ov_buildworkspec(OVDATA mem)
  {
    SgSimpleIntPoint[] sp = default;
    int length, remainder, i;
    SgShapeRecord current = new SgShapeRecord();

    remainder = 0;
    int count = remainder;

    for (i = 0; i < mem.ishelltop; i++)
    {
      ref SE_SHELL thisshell = ref mem.shellbase[i];
      length = thisshell.ilast - thisshell.ifirst + 1;
      switch (thisshell.a)
      {
        case 0:
          sp = mem.pf.feat.pt;
          break;
        case 1:
          sp = mem.sf.feat.pt;
          break;
        case 2:
          sp = mem.stringbase;
          break;
      }
      length = CountMonotonePaths(sp,null,thisshell.ifirst,length);
      count += length;
      // One group is reserved for every 30 paths, plus one per shell. For example, 65 paths give 3
      // groups.
      remainder += length / 30 + 1;
    }

    // Fill in the points and shell arrays.
    current.pt = mem.stringbase;
    current.zpt = null;
    current.mval = null;

    mem.workspec.feat = current;
    mem.workspec.ifirstshell = 0;
    // The shell range is half-open, so ilastshell is one past the last shell.
    mem.workspec.ilastshell = mem.ishelltop;
    mem.workspec.shells = mem.ishelltop;
    mem.workspec._paths = new SE_PATH[count];
    mem.workspec._groups = new SE_GROUP[remainder];
    mem.workspec._shells = mem.shellbase;
    mem.workspec.ifirstpath = 0;
    length = cv(mem.workspec,null,mem.pf.feat.pt,mem.sf.feat.pt,mem.stringbase);
    return length;
  }

  // ov_loadshells() - allocate a new shell list and copy the shells of feature PF and
  // feature SF into it.  Unless the operation is 0, shells with flag1 set
  // are skipped.  a tells whether the points of a shell are in pf or sf.
  internal static int ov_loadshells(OVDATA mem)
  {
    int i;
    // The shell array is sized for every input shell; shells that are filtered out just leave
    // unused slots at the end.
    int max = mem.pf.ilastshell - mem.pf.ifirstshell;
    max += mem.sf.ilastshell - mem.sf.ifirstshell;

    mem.shellbase = new SE_SHELL[max];
    mem.ishelltop = 0;

    for (i = mem.pf.ifirstshell; i < mem.pf.ilastshell; i++)
    {
      if (mem.operation == 0 || mem.pf._shells[i].flag1 == 0)
      {
        mem.shellbase[mem.ishelltop] = mem.pf._shells[i];
        // a records the point array the shell's ifirst and ilast refer to: 0 for pf, 1 for sf, 2
        // for stringbase.
        mem.shellbase[mem.ishelltop].a = 0;
        mem.ishelltop++;
      }
    }
    for (i = mem.sf.ifirstshell; i < mem.sf.ilastshell; i++)
    {
      if (mem.operation == 0 || mem.sf._shells[i].flag1 == 0)
      {
        mem.shellbase[mem.ishelltop] = mem.sf._shells[i];
        mem.shellbase[mem.ishelltop].a = 1;
        mem.ishelltop++;
      }
    }

    return 0;
  }

  // ov_flaginsideshells() - flag the shells whose first point lies inside the other feature
  internal static void ov_flaginsideshells(OVDATA mem)
  {
    int iSec, i;
    for (i = mem.pf.ifirstshell; i < mem.pf.ilastshell; i++)
    {      // for each pf shell
      iSec = mem.pf._shells[i].sected;
      if (iSec != 0)
      {
        // A shell that touches an intersection is tested only when flag2 (self only) is set;
        // otherwise its containment is left unchanged.
        if (mem.pf._shells[i].flag2 == 0) continue;    // flag2 On = self only
      }
      if (db(ref mem.pf.feat.pt[mem.pf._shells[i].ifirst], mem.sf) != 0)
        mem.pf._shells[i].flag1 = 1;    // shell inside the other feature, flag it
    }
    for (i = mem.sf.ifirstshell; i < mem.sf.ilastshell; i++)
    {    // same for sf shells
      iSec = mem.sf._shells[i].sected;
      if (iSec != 0)
      {
        if (mem.sf._shells[i].flag2 == 0) continue;
      }
      if (db(ref mem.sf.feat.pt[mem.sf._shells[i].ifirst], mem.pf) != 0)
        mem.sf._shells[i].flag1 = 1;
    }
  }

  // ov_findholes() - try to determine the holes.  For each shell, the first larger
  // shell that contains it is remembered in shellno.
  internal static void ov_findholes(OVDATA mem, bool bRebuiltFeaturespec)
  {
    SgSimpleIntPoint[] sp = default;
    int i, j, k;
    SE_FEATURESPEC feat;
    SgSimpleIntPoint[] zp;
    int count;
    ovArabscomp comp;
    SgSimpleIntPoint cxy = default;
    count = mem.ishelltop;
    // The sort is ascending by absolute area, so any shell that can contain shell j sits after it,
    // and the first match is the smallest container.
    if (count > 1)
    {      // sort the shells by size so small ones processed first
      comp = new ovArabscomp();
      Array.Sort(mem.shellbase, 0, count, comp);
    }

    for (j = 0; j < mem.ishelltop; j++)
    {
      ref SE_SHELL current = ref mem.shellbase[j];
      switch (current.a)
      {
        case 0:
          sp = mem.pf.feat.pt;
          break;
        case 1:
          sp = mem.sf.feat.pt;
          break;
        case 2:
          sp = mem.stringbase;
          break;
      }

      // shellno 0 means "no container", so shell 0, the smallest shell, can never be recorded as a
      // parent.
      current.shellno = 0;
      for (k = j + 1; k < mem.ishelltop; k++)
      {
        ref SE_SHELL bigger = ref mem.shellbase[k];
        // The bounding-window test is a cheap rejection before the point-in-polygon test.
        if (current.win.minx < bigger.win.minx) continue;
        if (current.win.miny < bigger.win.miny) continue;
        if (current.win.maxx > bigger.win.maxx) continue;
        if (current.win.maxy > bigger.win.maxy) continue;
        i = current.ifirst;
        // The test point is the midpoint of the first segment; writing it as half the difference
        // plus the start keeps the sum from overflowing int.
        cxy.x = (sp[i + 1].x - sp[i].x) / 2 + sp[i].x;
        cxy.y = (sp[i + 1].y - sp[i].y) / 2 + sp[i].y;

        // We have a shell candidate, see if it is "real"
        switch (bigger.a)
        {
          case 0:
            zp = mem.pf.feat.pt;
            break;
          case 1:
            zp = mem.sf.feat.pt;
            break;
          default:    // a = 2
            zp = mem.stringbase;
            break;
        }
        if (bRebuiltFeaturespec)
        {
          feat = mem.workspec;
        }
        else
        {
          feat = bigger.a != 0 ? mem.sf : mem.pf;
        }
        if (PointInShellSpec(ref cxy, ref bigger, feat, zp) != 0)
        {
          current.shellno = (uint)k;
          break;
        }
      }
    }
  }

  // ov_collectresults() - Collapse the combinations of union/intersect shells identified,
  // and copy them out as the common area and the primary and secondary
  // remainders of the OVERLAYINFO, each outer ring followed by its holes.
  internal static int ov_collectresults(OVERLAYINFO ovdata, OVDATA mem)
  {
    SgShapeRecord feature;
    int i, j, k, size, px, type;

    SHELLREF[] na;
    double area;
    int np;

    // Count enough points for every shell
    int allocated = 0;

    for (i = 0; i < mem.ishelltop; i++)
    {
      ref SE_SHELL current = ref mem.shellbase[i];
      allocated += (current.ilast - current.ifirst + 1) * 2;
    }

    // Two entries per shell are reserved in na; only k entries are filled, and size is also used
    // as spare room for part separators.
    size = mem.ishelltop * 2;
    na = new SHELLREF[size];
    // The walk goes from the largest to the smallest shell so that a parent's type is final before
    // its children read it.
    for (i = mem.ishelltop - 1, k = 0; i >= 0; i--)
    {      // largest to smallest
      ref SE_SHELL current = ref mem.shellbase[i];
      px = (int)current.shellno;          // reference any parents
      ref SE_SHELL parent = ref mem.shellbase[px];

      if (current.area > 0)
      {
        if (current.shellno != 0)
        {
          if (parent.area > 0)
          {
            if (current.sected != 0 && current.flag2 == 0)
            {
              current.shellno = 0;
            }
            else
            {
              current.type |= parent.type;
            }
          }
          else if (current.type == parent.type)
          {
            ref SE_SHELL up = ref mem.shellbase[(int)parent.shellno];
            if (up.area > 0)
            {
              if (current.sected != 0 && current.flag2 == 0)
              {
                current.shellno = 0;
              }
              else
              {
                current.type |= up.type;
              }
            }
          }
        }
        na[k].type = current.type;    // tag the outer ring

      }
      else if (current.shellno != 0 && parent.area > 0)
      {  // that is, we have a hole, see contents of that container
        if (parent.type == 3)
        {
          // A hole in a common-area shell belongs to the other feature's remainder, so type 1
          // becomes 2 and 2 becomes 1.
          na[k].type = (ushort)(3 - current.type);  // 1->2, 2->1
        }
      }

      // Shells left with type 0 are dropped from the output.
      if (na[k].type != 0)
      {
        na[k].shellno = (uint)i;
        k++;
      }
    }

    // sort the list by type, then copy the shells of each type out

    np = k;            // remember the size of the list copy
    // Sorting with ovRfcomp groups entries of the same type, which the copy loop below requires.
    if (np > 1)
    {
      ovRfcomp comp = new ovRfcomp();
      Array.Sort(na, 0, np, comp);
    }
    for (k = 0; k < np; )
    {
      ref SHELLREF thisone = ref na[k];
      ShapeCreate(null, out feature);
      feature.coord_ref = null;

      switch (thisone.type)
      {
        case 3:
          ovdata.common_area = feature;
          break;
        case 1:
          ovdata.primary_remainder = feature;
          break;
        case 2:
          ovdata.secondary_remainder = feature;
          break;
      }

      feature.layer = 0;
      feature.fid = 0;
      ref SE_SHELL head = ref mem.shellbase[(int)thisone.shellno];
      feature.win = head.win;

      feature.pt = new SgSimpleIntPoint[allocated + size];
      feature.alloc_size = allocated + size;
      j = 0;
      feature.area = 0;
      feature.entity = 8;

      type = thisone.type;
      for (; k < np && na[k].type == type; k++)
      {  // copy shells that are the same type
        uint thisval = na[k].shellno;
        px = (int)thisval;

        ref SE_SHELL current = ref mem.shellbase[px];
        if (j > 0)
        {        // separator before the next part
          // A point with x of -1 and y of 0 separates the parts, and entity 264 marks a record
          // with several parts.
          feature.pt[j].x = -1;
          feature.pt[j].y = 0;
          j++;
          feature.entity = 264;      // more than one part

          if (current.win.minx < feature.win.minx)
            feature.win.minx = current.win.minx;
          if (current.win.miny < feature.win.miny)
            feature.win.miny = current.win.miny;
          if (current.win.maxx > feature.win.maxx)
            feature.win.maxx = current.win.maxx;
          if (current.win.maxy > feature.win.maxy)
            feature.win.maxy = current.win.maxy;
        }

        i = current.ilast - current.ifirst + 1;
        switch (current.a)
        {
          case 0:
            Array.Copy(mem.pf.feat.pt, current.ifirst, feature.pt, j, i);
            break;
          case 1:
            Array.Copy(mem.sf.feat.pt, current.ifirst, feature.pt, j, i);
            break;
          case 2:
            Array.Copy(mem.stringbase, current.ifirst, feature.pt, j, i);
            break;
        }

        area = current.area;
        // Outer rings are stored with positive area and holes with negative area, reversing the
        // points with fj() where the sign differs.
        if (area < 0)
        {
          area = -area;
          fj(feature.pt, j, i); // reverse order
        }
        feature.area += area;
        j += i;

        // Only shells at lower indices are scanned, since the area sort puts any hole before its
        // container.
        px = (int)thisval - 1;                  // copy the holes with their shells
        while (px >= 0)
        {
          ref SE_SHELL thepairpiece = ref mem.shellbase[px];
          if (thepairpiece.shellno == thisval)
          {
            i = thepairpiece.ilast - thepairpiece.ifirst + 1;
            switch (thepairpiece.a)
            {
              case 0:
                Array.Copy(mem.pf.feat.pt, thepairpiece.ifirst, feature.pt, j, i);
                break;
              case 1:
                Array.Copy(mem.sf.feat.pt, thepairpiece.ifirst, feature.pt, j, i);
                break;
              case 2:
                Array.Copy(mem.stringbase, thepairpiece.ifirst, feature.pt, j, i);
                break;
            }

            area = thepairpiece.area;
            if (area > 0)
            {
              area = -area;
              fj(feature.pt, j, i);   // reverse order
            }
            feature.area += area;
            j += i;
          }
          px--;
        }
      }

      feature.numofpts = j;
      // When less than half the buffer is used, fk() shrinks it to the number of points actually
      // written.
      if (feature.numofpts < feature.pt.Length * 0.5)
      {
        fk(ref feature.pt, feature.numofpts);
        feature.alloc_size = feature.numofpts;
      }
    }
    return 0;
  }

  // ov_rebuildoutlines() - allocate the primary and secondary remainders and rebuild the
  // outline points of the primary and secondary features into them.
  internal static int ov_rebuildoutlines(SgShapeRecord primary, SgShapeRecord secondary, OVERLAYINFO ovdata)
  {
    int size;

    ShapeCreate(null, out ovdata.primary_remainder);
    ovdata.primary_remainder.coord_ref = null;

    ShapeCreate(null, out ovdata.secondary_remainder);
    ovdata.secondary_remainder.coord_ref = null;

    // The secondary remainder is built only when the primary one succeeds; the first nonzero code
    // is returned.
    if ((size = sg_CopyShape(primary, ovdata.primary_remainder)) != 0)
    {
      return size;
    }

    size = sg_CopyShape(secondary, ovdata.secondary_remainder);

    return size;
  }
}
