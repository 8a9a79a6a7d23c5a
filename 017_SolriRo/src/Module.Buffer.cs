/// <summary>
/// Builds a buffer outline around an input shape record at a given distance, writing it into a
/// caller-supplied record whose point array must already hold max_points entries. BufferFeature
/// checks the distance and the room around the envelope, builds a 96-ray circle template, and
/// splits the input into pieces: lone points, runs of paths, or whole small shells. Each piece goes
/// through BufferWithRetry, and every piece after the first is passed to eo with the previous
/// result, which sits in one of two accumulators used in turn. For area input, the result rings are
/// then filtered against the original shape by db and nested again by AssignContainingShells, and
/// for a negative distance they are turned inside out. ResetBufferZM runs before each successful
/// return that does not clear the output.
/// </summary>
class Module
{
  /// <summary>
  /// Returns 0 on success or a negative code. It returns -2015 when the distance is below 1, too
  /// large, or leaves too little room around the envelope. It returns -2000 if the circle template
  /// fails, -2006 for an unhandled entity or point count, and -2012 when a combined result would
  /// not fit in max_points. Any code from the callees is passed up. A return of 0 can still leave
  /// outfeat empty.
  /// </summary>
  internal static int BufferFeature(SolriRo.SgShapeRecord input_feature, double buffer_distance, SolriRo.SgShapeRecord outfeat, int max_points)
  {
    int rc;
    // work is a copy of the input with separators cleaned, piece is reused for each sub-shape
    // being buffered, and accumA and accumB hold the running combined result.
    SolriRo.SgShapeRecord work = new SolriRo.SgShapeRecord();
    SolriRo.SgShapeRecord piece = new SolriRo.SgShapeRecord();
    SolriRo.SgShapeRecord accumA = new SolriRo.SgShapeRecord();
    SolriRo.SgShapeRecord accumB = new SolriRo.SgShapeRecord();
    SolriRo.SE_FEATURESPEC workSpec = new SolriRo.SE_FEATURESPEC();
    SolriRo.SE_FEATURESPEC resultSpec = new SolriRo.SE_FEATURESPEC();
    // pieceCount counts the pieces buffered so far and decides which accumulator receives the next
    // combined result.
    int pieceCount = 0;
    SolriRo.FourUShorts quadMask = default(SolriRo.FourUShorts);
    double absDistance;
    if (buffer_distance > 0.0)
    {
      absDistance = buffer_distance;
    }
    else
    {
      absDistance = -buffer_distance;
    }
    double distance = absDistance;
    // distance is the absolute value of buffer_distance, and the upper test keeps the later (long)
    // conversion within the range of long.
    if (distance < 1.0 || distance + 0.5 > 9.2233720368547758E+18)
    {
      return -2015;
    }
    // Example: a distance of 10.4 gives (long)11.4, which is 11.
    long margin = (long)(distance + 1.0);
    // The envelope grown by margin on every side must stay strictly above 0 and strictly below
    // 9007199254740992 on both axes.
    if (input_feature.win.minx - margin <= 0L || input_feature.win.miny - margin <= 0L || 9007199254740992L - input_feature.win.maxx <= margin || 9007199254740992L - input_feature.win.maxy <= margin)
    {
      return -2015;
    }
    SolriRo.SE_CIRCLE_TEMPLATE circle = new SolriRo.SE_CIRCLE_TEMPLATE();
    circle.rays = 96;
    circle.vect = new SolriRo.SE_TEMPLATE_VECTOR[96];
    rc = Module.BuildCircleTemplate(circle);
    if (rc != 0)
    {
      return -2000;
    }
    // Bit 8 of entity marks area input; any other input has a negative distance turned positive,
    // so only area input can shrink.
    int isArea = ((input_feature.entity & 8) == 0) ? 0 : 1;
    if (buffer_distance < 0.0 && isArea == 0)
    {
      buffer_distance = -buffer_distance;
    }
    // Entity 1 must have exactly one point and is buffered directly; its distance is positive by
    // now because bit 8 is clear.
    if (input_feature.entity == 1)
    {
      if (input_feature.numofpts != 1)
      {
        return -2006;
      }
      rc = Module.BufferWithRetry(input_feature, buffer_distance, outfeat, max_points, circle);
      if (rc == 0)
      {
        Module.ResetBufferZM(outfeat);
      }
      return rc;
    }
    int isSmall = 0;
    int isSimpleShape = 0;
    // Low byte 1 reaches this switch only for an entity other than 1, such as 257. Low byte 4
    // without z values and low byte 8 count as simple, so their points are copied unchanged below.
    int baseType = input_feature.entity & 255;
    switch (baseType)
    {
      case 1:
        if (input_feature.numofpts <= 1)
        {
          return -2006;
        }
        break;
      case 2:
        break;
      case 4:
        if (input_feature.zpt == null)
        {
          isSimpleShape = 1;
        }
        break;
      case 8:
        isSimpleShape = 1;
        break;
      default:
        return -2006;
    }
    work.op_Assign(input_feature);
    work.stored_sorts = null;
    int isPositive = (buffer_distance > 0.0) ? 1 : 0;
    // margin is doubled, so a feature is small when its width or height is at most 2 * margin.
    // Example: a distance of 10.4 gives margin 22, so a feature 20 wide is small. A negative
    // buffer of a small feature gives empty output with 0.
    margin *= 2L;
    if (work.win.maxx - work.win.minx <= margin || work.win.maxy - work.win.miny <= margin)
    {
      if (isPositive == 0)
      {
        Module.ClearFeature(outfeat);
        return 0;
      }
      isSmall = 1;
    }
    // z and m arrays are dropped on every working record, so only x,y points are processed until
    // ResetBufferZM runs.
    accumA.pt = new SolriRo.SgSimpleIntPoint[max_points];
    accumB.pt = new SolriRo.SgSimpleIntPoint[max_points];
    piece.zpt = null;
    accumB.zpt = null;
    accumA.zpt = null;
    piece.mval = null;
    accumB.mval = null;
    accumA.mval = null;
    work.mval = null;
    work.zpt = null;
    work.pt = new SolriRo.SgSimpleIntPoint[work.numofpts];
    // For entity 257, each point is buffered alone with the absolute distance and the results are
    // combined. work is then emptied so that the shell pass below does not run.
    if (input_feature.entity == 257)
    {
      SolriRo.SgSimpleIntPoint[] singlePoint = new SolriRo.SgSimpleIntPoint[1];
      int count = input_feature.numofpts;
      for (int i = 0; i < count; i++)
      {
        piece.pt = singlePoint;
        piece.pt[0] = input_feature.pt[i];
        piece.numofpts = 1;
        piece.entity = 1;
        piece.win.maxx = input_feature.pt[i].x;
        piece.win.minx = piece.win.maxx;
        piece.win.maxy = input_feature.pt[i].y;
        piece.win.miny = piece.win.maxy;
        rc = Module.BufferWithRetry(piece, distance, outfeat, max_points, circle);
        if (rc != 0)
        {
          return rc;
        }
        // The first piece is copied into accumA. After that, each new outline in outfeat goes to
        // eo with the previous result as source, and eo writes into the other accumulator, so
        // results alternate A, B, A and so on. For example, when pieceCount is 1, eo reads accumA
        // and writes accumB. The two point counts together must stay below max_points, otherwise
        // the method returns -2012. mm then runs on the target.
        if (pieceCount != 0)
        {
          int parity = pieceCount % 2;
          SolriRo.SgShapeRecord target = (parity == 0) ? accumA : accumB;
          SolriRo.SgShapeRecord source = (parity == 0) ? accumB : accumA;
          if (outfeat.numofpts + source.numofpts < max_points)
          {
            rc = Module.eo(outfeat, source, target);
          }
          else
          {
            rc = -2012;
          }
          if (rc != 0)
          {
            return rc;
          }
          Module.mm(target);
        }
        else
        {
          accumA.numofpts = outfeat.numofpts;
          accumA.entity = outfeat.entity;
          accumA.win = outfeat.win;
          global::System.Array.Copy(outfeat.pt, 0, accumA.pt, 0, outfeat.numofpts);
        }
        pieceCount++;
      }
      work.numofpts = 0;
    }
    else if (isSimpleShape != 0)
    {
      // Simple shapes keep their points as given, with no scan for separators or duplicates.
      global::System.Array.Copy(input_feature.pt, 0, work.pt, 0, work.numofpts);
    }
    else
    {
      // Other shapes are split at separator points, where x is -1 and y is 0. Within each part, a
      // point equal to the one just kept is dropped.
      int count = input_feature.numofpts;
      int last = 0;
      SolriRo.SgSimpleIntPoint[] singlePoint = new SolriRo.SgSimpleIntPoint[1];
      for (int i = 0; i < count; i++)
      {
        int partStart = last;
        // This i++ takes the part's first point, and the for loop's own i++ later skips the
        // separator that stopped the while loop.
        work.pt[last] = input_feature.pt[i++];
        while (i < count && (input_feature.pt[i].x != -1L || input_feature.pt[i].y != 0L))
        {
          if (work.pt[last].x != input_feature.pt[i].x || work.pt[last].y != input_feature.pt[i].y)
          {
            work.pt[++last] = input_feature.pt[i];
          }
          i++;
        }
        // A part with two or more distinct points is kept, followed by a separator when more input
        // follows, and last ends one past it. A part that collapses to a single point does not
        // advance last, so the next part overwrites its slot; the point is buffered on its own
        // instead.
        if (last > partStart)
        {
          last++;
          if (i < count)
          {
            work.pt[last].x = -1L;
            work.pt[last].y = 0L;
            last++;
          }
        }
        else
        {
          piece.pt = singlePoint;
          piece.pt[0] = work.pt[partStart];
          piece.numofpts = 1;
          piece.entity = 1;
          piece.win.maxx = work.pt[partStart].x;
          piece.win.minx = piece.win.maxx;
          piece.win.maxy = work.pt[partStart].y;
          piece.win.miny = piece.win.maxy;
          rc = Module.BufferWithRetry(piece, distance, outfeat, max_points, circle);
          if (rc != 0)
          {
            return rc;
          }
          // Same accumulator alternation and size check as for the multipoint case.
          if (pieceCount != 0)
          {
            int parity = pieceCount % 2;
            SolriRo.SgShapeRecord target = (parity == 0) ? accumA : accumB;
            SolriRo.SgShapeRecord source = (parity == 0) ? accumB : accumA;
            if (outfeat.numofpts + source.numofpts < max_points)
            {
              rc = Module.eo(outfeat, source, target);
            }
            else
            {
              rc = -2012;
            }
            if (rc != 0)
            {
              return rc;
            }
            Module.mm(target);
          }
          else
          {
            accumA.numofpts = outfeat.numofpts;
            accumA.entity = outfeat.entity;
            accumA.win = outfeat.win;
            global::System.Array.Copy(outfeat.pt, 0, accumA.pt, 0, outfeat.numofpts);
          }
          pieceCount++;
        }
      }
      // Example: part A with 3 distinct points, then part B with one repeated point, leaves A0 A1
      // A2 and a separator with last at 4. The trailing separator at index 3 is then dropped,
      // leaving 3 points. last is 0 only when every part collapsed to a point.
      if (last == 0)
      {
        work.numofpts = 0;
      }
      else
      {
        if (work.pt[last - 1].x == -1L && work.pt[last - 1].y == 0L)
        {
          last--;
        }
        work.numofpts = last;
        // NormalizeFeature runs only when points were removed.
        if (work.numofpts < input_feature.numofpts)
        {
          rc = Module.NormalizeFeature(work);
          if (rc != 0)
          {
            return rc;
          }
        }
      }
    }
    if (work.numofpts != 0)
    {
      // A non-negative result from cn becomes the new point count. -2008 is tolerated and keeps
      // the current count, and any other negative code is returned.
      rc = Module.cn(work, 4.0);
      if (rc < 0)
      {
        if (rc != -2008)
        {
          return rc;
        }
        rc = work.numofpts;
      }
      work.numofpts = rc;
      workSpec.feat = work;
      // The shell and path ranges read from workSpec after cr drive the piece loop below. workSpec
      // is also used at the end by db.
      rc = Module.cr(workSpec, null);
      if (rc != 0)
      {
        return rc;
      }
      // A small simple shape with exactly one part or one shell is buffered whole with the signed
      // distance. This skips both the split into pieces and the ring filtering.
      if (isSmall != 0 && isSimpleShape != 0 && ((work.entity == 8 && workSpec.parts == 1) || (work.entity == 4 && workSpec.shells == 1)))
      {
        rc = Module.BufferWithRetry(work, buffer_distance, outfeat, max_points, circle);
        if (rc == 0)
        {
          Module.ResetBufferZM(outfeat);
        }
        return rc;
      }
      // A shell of a non-simple shape, or any shell at least margin wide and tall, is split into
      // runs of paths. A small shell of a simple shape is buffered whole.
      for (int shellIndex = workSpec.ifirstshell; shellIndex < workSpec.ilastshell; shellIndex++)
      {
        ref SolriRo.SE_SHELL shell = ref workSpec._shells[shellIndex];
        int isSmallShell;
        if (shell.win.maxx - shell.win.minx >= margin && shell.win.maxy - shell.win.miny >= margin)
        {
          isSmallShell = 0;
        }
        else
        {
          isSmallShell = 1;
        }
        if (isSimpleShape == 0 || isSmallShell == 0)
        {
          int pathIndex = shell.ifirstpath;
          while (pathIndex < shell.ilastpath)
          {
            int nextPath = pathIndex + 1;
            if (workSpec._paths[pathIndex].quad > 3)
            {
              pathIndex = nextPath;
              continue;
            }
            // quadMask marks the quadrant opposite ((quad+2)%4) each path in the run. The run
            // stops before a path whose quad is above 3 or already marked, so it never holds two
            // paths with opposite quads. Example: for quads 0, 1, 2, path 0 marks 2 and path 1
            // marks 3; the path with quad 2 is marked, so the run is the first two paths.
            quadMask[0] = 0;
            quadMask[1] = 0;
            quadMask[2] = 0;
            quadMask[3] = 0;
            quadMask[(ushort)((workSpec._paths[pathIndex].quad + 2) % 4)] = 1;
            while (nextPath < shell.ilastpath)
            {
              if (workSpec._paths[nextPath].quad > 3 || quadMask[workSpec._paths[nextPath].quad] != 0)
              {
                break;
              }
              quadMask[(ushort)((workSpec._paths[nextPath].quad + 2) % 4)] = 1;
              nextPath++;
            }
            // The piece spans the contiguous points from the first path's ifirst to the last
            // path's ilast and is buffered as entity 4 with the absolute distance.
            Module.PathEndsEnvelope(ref piece.win, pathIndex, nextPath, workSpec._paths, workSpec.feat.pt);
            piece.numofpts = workSpec._paths[nextPath - 1].ilast - workSpec._paths[pathIndex].ifirst + 1;
            piece.pt = new SolriRo.SgSimpleIntPoint[piece.numofpts];
            global::System.Array.Copy(workSpec.feat.pt, workSpec._paths[pathIndex].ifirst, piece.pt, 0, piece.numofpts);
            piece.entity = 4;
            rc = Module.BufferWithRetry(piece, distance, outfeat, max_points, circle);
            if (rc != 0)
            {
              return rc;
            }
            if (pieceCount != 0)
            {
              int parity = pieceCount % 2;
              SolriRo.SgShapeRecord target = (parity == 0) ? accumA : accumB;
              SolriRo.SgShapeRecord source = (parity == 0) ? accumB : accumA;
              if (outfeat.numofpts + source.numofpts < max_points)
              {
                rc = Module.eo(outfeat, source, target);
              }
              else
              {
                rc = -2012;
              }
              if (rc != 0)
              {
                return rc;
              }
              Module.mm(target);
            }
            else
            {
              accumA.numofpts = outfeat.numofpts;
              accumA.entity = outfeat.entity;
              accumA.win = outfeat.win;
              global::System.Array.Copy(outfeat.pt, 0, accumA.pt, 0, outfeat.numofpts);
            }
            pieceCount++;
            pathIndex = nextPath;
          }
        }
        else
        {
          piece.numofpts = shell.ilast - shell.ifirst + 1;
          piece.pt = new SolriRo.SgSimpleIntPoint[piece.numofpts];
          global::System.Array.Copy(workSpec.feat.pt, shell.ifirst, piece.pt, 0, piece.numofpts);
          piece.entity = 4;
          piece.win = shell.win;
          rc = Module.BufferWithRetry(piece, distance, outfeat, max_points, circle);
          if (rc != 0)
          {
            return rc;
          }
          if (pieceCount != 0)
          {
            int parity = pieceCount % 2;
            SolriRo.SgShapeRecord target = (parity == 0) ? accumA : accumB;
            SolriRo.SgShapeRecord source = (parity == 0) ? accumB : accumA;
            if (outfeat.numofpts + source.numofpts < max_points)
            {
              rc = Module.eo(outfeat, source, target);
            }
            else
            {
              rc = -2012;
            }
            if (rc != 0)
            {
              return rc;
            }
            Module.mm(target);
          }
          else
          {
            accumA.numofpts = outfeat.numofpts;
            accumA.entity = outfeat.entity;
            accumA.win = outfeat.win;
            global::System.Array.Copy(outfeat.pt, 0, accumA.pt, 0, outfeat.numofpts);
          }
          pieceCount++;
        }
      }
    }
    // With more than one piece, the latest result is in accumA when pieceCount is odd and in
    // accumB when it is even; three pieces go A, B, A. With exactly one piece, its outline is
    // still in outfeat.
    if (pieceCount > 1)
    {
      SolriRo.SgShapeRecord merged = (1 - pieceCount % 2 == 0) ? accumA : accumB;
      outfeat.numofpts = merged.numofpts;
      outfeat.entity = merged.entity;
      outfeat.win = merged.win;
      global::System.Array.Copy(merged.pt, 0, outfeat.pt, 0, merged.numofpts);
    }
    else if (pieceCount == 0)
    {
      Module.ClearFeature(outfeat);
      return 0;
    }
    // Non-area input needs no filtering. A positive buffer is also accepted as it is when its
    // entity is not 264 and ga on its first and last points returns 0.
    if (isArea == 0 || (isPositive != 0 && outfeat.entity != 264 && Module.ga(ref outfeat.pt[0], ref outfeat.pt[outfeat.numofpts - 1]) == 0))
    {
      Module.ResetBufferZM(outfeat);
      return 0;
    }
    resultSpec.feat = outfeat;
    rc = Module.cr(resultSpec, null);
    if (rc != 0)
    {
      return rc;
    }
    // kept packs the accepted shells at the front of _shells in their original order. db is called
    // on a ring's first point against workSpec: a positive buffer keeps rings where db returns 0,
    // and a negative buffer keeps rings where it returns nonzero.
    int kept = resultSpec.ifirstshell;
    for (int shellIndex = kept; shellIndex < resultSpec.ilastshell; shellIndex++)
    {
      int inside = Module.db(ref resultSpec.feat.pt[resultSpec._shells[shellIndex].ifirst], workSpec) == 0 ? 0 : 1;
      if ((isPositive != 0 && inside == 0) || (isPositive == 0 && inside != 0))
      {
        if (kept < shellIndex)
        {
          resultSpec._shells[kept] = resultSpec._shells[shellIndex];
        }
        resultSpec._shells[kept].shellno = 0U;
        kept++;
      }
    }
    if (kept == resultSpec.ifirstshell)
    {
      Module.ClearFeature(outfeat);
      return 0;
    }
    // When every ring was kept, the point array already matches the shells and is not rebuilt.
    // Otherwise the range is cut to the kept shells and their nesting is recomputed.
    int allKept = (kept != resultSpec.ilastshell) ? 0 : 1;
    if (allKept == 0)
    {
      resultSpec.ilastshell = kept;
      Module.AssignContainingShells(resultSpec);
    }
    if (isPositive == 0)
    {
      for (int shellIndex = resultSpec.ifirstshell; shellIndex < resultSpec.ilastshell; shellIndex++)
      {
        // For a negative buffer the kept rings are processed by ReverseRingInterior and their area signs flipped,
        // so holes become outer rings and the reverse.
        Module.ReverseRingInterior(resultSpec.feat.pt, ref resultSpec._shells[shellIndex]);
        resultSpec._shells[shellIndex].area = -resultSpec._shells[shellIndex].area;
      }
    }
    // Rings are walked from last to first, because AssignContainingShells records only containers
    // at higher indices, so holes always sit below their outer ring. Each ring with positive area
    // starts a new part, separated from the previous part by (-1, 0), and the entity switches to
    // 264 once a second part appears. Rings with negative area whose shellno equals this ring's
    // offset follow it directly, with no separator. Points are gathered in accumA.pt because
    // outfeat.pt is being read.
    if (allKept == 0)
    {
      outfeat.area = 0.0;
      // The envelope, after ah, is widened from each outer ring's envelope, and the area sums
      // outer areas and the negative hole areas.
      Module.ah(ref outfeat.win);
      int pointCount = 0;
      for (int shellIndex = resultSpec.ilastshell - 1; shellIndex >= resultSpec.ifirstshell; shellIndex--)
      {
        ref SolriRo.SE_SHELL outer = ref resultSpec._shells[shellIndex];
        if (outer.area > 0.0)
        {
          if (pointCount > 0)
          {
            outfeat.entity = 264;
            accumA.pt[pointCount].x = -1L;
            accumA.pt[pointCount].y = 0L;
            pointCount++;
          }
          else
          {
            outfeat.entity = 8;
          }
          int length = outer.ilast - outer.ifirst + 1;
          global::System.Array.Copy(outfeat.pt, outer.ifirst, accumA.pt, pointCount, length);
          pointCount += length;
          if (outfeat.win.minx > outer.win.minx)
          {
            outfeat.win.minx = outer.win.minx;
          }
          if (outfeat.win.miny > outer.win.miny)
          {
            outfeat.win.miny = outer.win.miny;
          }
          if (outfeat.win.maxx < outer.win.maxx)
          {
            outfeat.win.maxx = outer.win.maxx;
          }
          if (outfeat.win.maxy < outer.win.maxy)
          {
            outfeat.win.maxy = outer.win.maxy;
          }
          outfeat.area += outer.area;
          // shellno values are offsets from ifirstshell, as set by AssignContainingShells, so the outer ring's own
          // offset is used to find its holes.
          uint outerNumber = (uint)(shellIndex - resultSpec.ifirstshell);
          for (int holeIndex = shellIndex - 1; holeIndex >= resultSpec.ifirstshell; holeIndex--)
          {
            ref SolriRo.SE_SHELL hole = ref resultSpec._shells[holeIndex];
            if (hole.area < 0.0 && hole.shellno == outerNumber)
            {
              length = hole.ilast - hole.ifirst + 1;
              global::System.Array.Copy(outfeat.pt, hole.ifirst, accumA.pt, pointCount, length);
              pointCount += length;
              outfeat.area += hole.area;
            }
          }
        }
      }
      outfeat.numofpts = pointCount;
      global::System.Array.Copy(accumA.pt, 0, outfeat.pt, 0, pointCount);
    }
    // This point is also reached when every ring was kept, with outfeat unchanged.
    Module.ResetBufferZM(outfeat);
    return 0;
  }
  /// <summary>
  /// Builds the envelope from the ifirst and ilast points of paths ip1 up to ip2, not including
  /// ip2, and never reads interior points. The first path sets the starting box, and later paths
  /// can only widen it.
  /// </summary>
  internal static void PathEndsEnvelope(ref SolriRo.ENVELOPE win, int ip1, int ip2, SolriRo.SE_PATH[] paths, SolriRo.SgSimpleIntPoint[] pts)
  {
    SolriRo.SE_PATH first = paths[ip1];
    win.minx = global::System.Math.Min(pts[first.ifirst].x, pts[first.ilast].x);
    win.maxx = global::System.Math.Max(pts[first.ifirst].x, pts[first.ilast].x);
    win.miny = global::System.Math.Min(pts[first.ifirst].y, pts[first.ilast].y);
    win.maxy = global::System.Math.Max(pts[first.ifirst].y, pts[first.ilast].y);
    for (ip1++; ip1 < ip2; ip1++)
    {
      SolriRo.SE_PATH path = paths[ip1];
      long minX = global::System.Math.Min(pts[path.ifirst].x, pts[path.ilast].x);
      long maxX = global::System.Math.Max(pts[path.ifirst].x, pts[path.ilast].x);
      long minY = global::System.Math.Min(pts[path.ifirst].y, pts[path.ilast].y);
      long maxY = global::System.Math.Max(pts[path.ifirst].y, pts[path.ilast].y);
      if (minX < win.minx)
      {
        win.minx = minX;
      }
      else if (maxX > win.maxx)
      {
        win.maxx = maxX;
      }
      if (minY < win.miny)
      {
        win.miny = minY;
        continue;
      }
      if (maxY > win.maxy)
      {
        win.maxy = maxY;
      }
    }
  }
  /// <summary>
  /// Sets each z value to 0 and each m value to -1, and skips any array that is null.
  /// </summary>
  internal static void ResetBufferZM(SolriRo.SgShapeRecord feat)
  {
    if (feat.zpt != null)
    {
      global::System.Array.Clear(feat.zpt, 0, feat.zpt.Length);
    }
    if (feat.mval != null)
    {
      long unset = -1L;
      Module.FillLongArray(feat.mval, ref unset);
    }
  }
  /// <summary>
  /// After sorting, each shell's shellno is the offset of its container. A container always has j
  /// greater than i, so its offset is at least 1 and 0 means the shell has no container.
  /// </summary>
  internal static void AssignContainingShells(SolriRo.SE_FEATURESPEC fs)
  {
    int shellCount = fs.ilastshell - fs.ifirstshell;
    if (shellCount > 1)
    {
      SolriRo.bufArabscomp comparer = new SolriRo.bufArabscomp();
      // Sorting starts at ifirstshell over shellCount entries, covering exactly the shell range.
      global::System.Array.Sort<SolriRo.SE_SHELL>(fs._shells, fs.ifirstshell, shellCount, comparer);
    }
    for (int i = fs.ifirstshell; i < fs.ilastshell; i++)
    {
      ref SolriRo.SE_SHELL shell = ref fs._shells[i];
      shell.shellno = 0U;
      for (int j = i + 1; j < fs.ilastshell; j++)
      {
        ref SolriRo.SE_SHELL other = ref fs._shells[j];
        // A shell can only lie inside a later shell whose envelope strictly contains its own. PointInShellSpec
        // then confirms this from the shell's first point, and the first match wins.
        if (shell.win.minx > other.win.minx && shell.win.miny > other.win.miny && shell.win.maxx < other.win.maxx && shell.win.maxy < other.win.maxy)
        {
          if (Module.PointInShellSpec(ref fs.feat.pt[shell.ifirst], ref other, fs, fs.feat.pt) != 0)
          {
            shell.shellno = (uint)(j - fs.ifirstshell);
            break;
          }
        }
      }
    }
  }
  /// <summary>
  /// ah is applied to the envelope, and the point count and entity are set to 0.
  /// </summary>
  internal static void ClearFeature(SolriRo.SgShapeRecord f)
  {
    f.numofpts = 0;
    Module.ah(ref f.win);
    f.entity = 0;
  }
  /// <summary>
  /// Buffering is retried up to 10 times, each time 50 units wider, until no reports success. Each
  /// try builds the ring once with the last BuildBufferOutline argument as 1, then again as 0 if that fails. A BuildBufferOutline
  /// result of zero or less is returned at once.
  /// </summary>
  internal static int BufferWithRetry(SolriRo.SgShapeRecord infeat, double bdist, SolriRo.SgShapeRecord outfeat, int max_points, SolriRo.SE_CIRCLE_TEMPLATE ct)
  {
    // rc starts nonzero so the loop runs at least once. A positive BuildBufferOutline result is
    // the number of points written to outfeat.pt. The distance grows by 50 whatever its sign, so a
    // bdist of 100 tries 100, 150, and so on up to 550. If no still fails after that, its nonzero
    // code is returned.
    int rc = -2000;
    double distance = bdist;
    for (int attempt = 0; attempt < 10 && rc != 0; attempt++, distance += 50.0)
    {
      rc = Module.BuildBufferOutline(infeat, distance, outfeat.pt, max_points, ct, 1);
      if (rc <= 0)
      {
        return rc;
      }
      outfeat.numofpts = rc;
      outfeat.entity = 8;
      rc = Module.no(outfeat);
      if (0 == rc)
      {
        break;
      }
      rc = Module.BuildBufferOutline(infeat, distance, outfeat.pt, max_points, ct, 0);
      if (rc <= 0)
      {
        return rc;
      }
      outfeat.numofpts = rc;
      outfeat.entity = 8;
      rc = Module.no(outfeat);
    }
    return rc;
  }
  internal static void FillLongArray(long[] a, ref long v)
  {
    int i = 0;
    while (i < a.Length)
    {
      a[i] = v;
      i++;
    }
  }
  /// <summary>
  /// Returns the magnitude of x with the sign of y, and a zero y gives a positive result. For
  /// example, ap(-3, -0.5) is -3 and ap(-3, 0) is 3. Math.Sign throws an ArithmeticException when y
  /// is NaN.
  /// </summary>
  internal static double ap(double x, double y)
  {
    double magnitude = global::System.Math.Abs(x);
    int sign = global::System.Math.Sign(y);
    if (sign < 0)
    {
      magnitude = -magnitude;
    }
    return magnitude;
  }
}
