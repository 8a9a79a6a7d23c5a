/*
 * Computes the overlay of two integer-coordinate features, together with the geometric helpers it
 * relies on. DensifyArc turns an arc into template points, PointInShell runs an even-odd
 * containment test on one ring, and IntersectLines intersects two segments. OverlayFeatures checks
 * both shape records and takes a shortcut when their envelopes are disjoint. Otherwise
 * ComputeIntersections fills one shared LOVDATA with flag arrays and sorted intersection points.
 * ClearMarkedPoints then adjusts the primary point flags, and BuildOverlayResults reads that same
 * LOVDATA to produce the common area, the two remainders and a point feature, so the calls must
 * run in that order.
 */
using System;
using System.Collections.Generic;

namespace SolriRo
{
  internal partial class Module {
    /// <summary>
    /// Writes a1, the template points lying strictly between the rays of a1 and a2 around center,
    /// and a2 into pts from index i0. It returns the number of points written, 2 when the arc stays
    /// within one template sector, or -2012 when pointlimit (0 means no limit) would be reached.
    /// Every candidate is written to pts before it is accepted or rejected, so pts needs a spare
    /// slot past the last kept point.
    /// </summary>
    internal static int DensifyArc(ref SgSimpleIntPoint a1, ref SgSimpleIntPoint a2, ref SgSimpleIntPoint center, double radius, SE_CIRCLE_TEMPLATE ct, SgSimpleIntPoint[] pts, int i0, int pointlimit) {
      // Template points closer than minStep to the previous kept point are dropped. minStep is
      // half the radius clamped to 1..8: radius 10 gives 5, radius 1 gives 0 and then 1, and
      // radius 100 gives 8.
      long minStep = (long)(radius / 2);
      if (minStep <= 0L)
        minStep = 1L;
      if (8L < minStep)
        minStep = 8L;
      // Writing both endpoints first means the early return of 2 already leaves the chord a1, a2
      // in place.
      pts[i0] = a1;
      pts[i0 + 1] = a2;
      double centerX = center.x;
      double centerY = center.y;
      SE_TEMPLATE_VECTOR[] vect = ct.vect;
      int rays = ct.rays;
      double deltaX = a1.x - center.x;
      double deltaY = a1.y - center.y;
      // The angle is scaled to a long so it can be compared with the template's rayvalue. Atan2
      // returns -π..π, so a direction on the seam can come out with either sign; an exact negation
      // of the first ray value is mapped onto that ray.
      long startRay = (long)(System.Math.Atan2(deltaY, deltaX) * 600000000.0);
      if (vect[0].rayvalue == -startRay)
        startRay = vect[0].rayvalue;
      long endRay;
      // Equal endpoints give endRay == startRay, which the wrap rule below turns into a full
      // circle of rays.
      if (a1.x == a2.x && a1.y == a2.y)
      {
        endRay = startRay;
      }
      else
      {
        deltaX = a2.x - center.x;
        deltaY = a2.y - center.y;
        endRay = (long)(System.Math.Atan2(deltaY, deltaX) * 600000000.0);
        if (vect[0].rayvalue == -endRay)
          endRay = vect[0].rayvalue;
      }
      // Scanning down from the last ray finds the highest ray whose value is not above startRay,
      // or ray 0 when every ray is above it.
      int startIndex = rays - 1;
      while (startIndex > 0 && startRay < vect[startIndex].rayvalue)
        --startIndex;
      int endIndex = rays - 1;
      while (endIndex > 0 && endRay < vect[endIndex].rayvalue)
        --endIndex;
      // Both ends lie in the same sector with the end after the start, so no template ray falls
      // between them.
      if (startIndex == endIndex && endRay > startRay)
        return 2;
      // Adding rays makes the loop run past the last ray and wrap through ray 0 via index % rays.
      // Example with 8 rays: startIndex 6 and endIndex 1 become 6 and 9, which visits rays 7, 0
      // and 1.
      if (startIndex == endIndex && endRay <= startRay || endIndex < startIndex)
        endIndex += rays;
      // count is the next write slot after i0, and slot 0 already holds a1.
      int count = 1;
      for (int index = startIndex + 1; index <= endIndex; ++index)
      {
        // The limit is checked before each write, so a nonzero pointlimit caps the number of
        // points stored between a1 and a2.
        if (pointlimit != 0 && pointlimit <= count)
          return -2012;
        int ray = index % rays;
        double offsetX = vect[ray].cosine * radius;
        double offsetY = vect[ray].sine * radius;
        pts[i0 + count].x = (long)(centerX + offsetX + 0.5);
        pts[i0 + count].y = (long)(centerY + offsetY + 0.5);
        long stepX = pts[i0 + count].x - pts[i0 + count - 1].x;
        if (stepX < 0L)
          stepX = -stepX;
        long stepY = pts[i0 + count].y - pts[i0 + count - 1].y;
        if (stepY < 0L)
          stepY = -stepY;
        // A point counts as kept when it moved at least minStep on either axis; otherwise the next
        // candidate overwrites its slot.
        if (stepX >= minStep || stepY >= minStep)
          ++count;
      }
      if (count > 1)
      {
        long lastX = a2.x - pts[i0 + count - 1].x;
        long lastY = a2.y - pts[i0 + count - 1].y;
        int direction;
        // Direction codes: 0 for x rising with y not falling, 1 for y rising with x not rising, 2
        // for x falling with y not rising, 3 for y falling with x not falling, and 4 for no
        // movement. The same coding is used in PointInShell.
        if (lastX != 0L)
          direction = lastX < 0L ? (lastY <= 0L ? 2 : 1) : (lastY >= 0L ? 0 : 3);
        else
          direction = lastY != 0L ? (lastY <= 0L ? 3 : 1) : 4;
        byte lastDirection = (byte)direction;
        byte previousDirection;
        if (count > 2)
        {
          long previousX = a2.x - pts[i0 + count - 2].x;
          long previousY = a2.y - pts[i0 + count - 2].y;
          int previous;
          if (previousX != 0L)
            previous = previousX < 0L ? (previousY <= 0L ? 2 : 1) : (previousY >= 0L ? 0 : 3);
          else
            previous = previousY != 0L ? (previousY <= 0L ? 3 : 1) : 4;
          previousDirection = (byte)previous;
        }
        else
          previousDirection = lastDirection;
        if (lastX < 0L)
          lastX = -lastX;
        if (lastY < 0L)
          lastY = -lastY;
        // The last kept point is removed when it lies within minStep of a2 on both axes, or when
        // its direction to a2 differs from the direction of the point before it.
        if (lastX < minStep && lastY < minStep || lastDirection != previousDirection)
          --count;
      }
      if (pointlimit != 0 && pointlimit <= count)
        return -2012;
      // a2 overwrites the slot after the last kept point. Example: a1, three kept points and a2
      // give count 4, a2 in slot i0 + 4, and a return of 5.
      pts[i0 + count] = a2;
      return count + 1;
    }

    /// <summary>
    /// Returns 1 when cpt lies inside the ring pts[ishellstart..ishellend] and 0 otherwise. It
    /// counts how often the ring crosses the horizontal line through cpt to the left of it and
    /// takes the parity. Consecutive segments with the same direction code are merged into one
    /// monotone run, so the first and last points of a run bound the whole run.
    /// </summary>
    internal static int PointInShell(ref SgSimpleIntPoint cpt, SgSimpleIntPoint[] pts, int ishellstart, int ishellend) {
      ZLINE zLine = default(ZLINE);
      int crossings = 0;
      int next = ishellstart;
      while (next < ishellend)
      {
        long deltaX = pts[next + 1].x - pts[next].x;
        long deltaY = pts[next + 1].y - pts[next].y;
        int first = next;
        ++next;
        int direction;
        if (deltaX != 0L)
          direction = deltaX < 0L ? (deltaY <= 0L ? 2 : 1) : (deltaY >= 0L ? 0 : 3);
        else
          direction = deltaY != 0L ? (deltaY <= 0L ? 3 : 1) : 4;
        // Each case extends the run while the next segment keeps the same direction code as the
        // first one.
        switch (direction)
        {
          case 0:
            while (next < ishellend && pts[next + 1].x > pts[next].x && pts[next + 1].y >= pts[next].y)
              ++next;
            break;
          case 1:
            while (next < ishellend && pts[next + 1].x <= pts[next].x && pts[next + 1].y > pts[next].y)
              ++next;
            break;
          case 2:
            while (next < ishellend && pts[next + 1].x < pts[next].x && pts[next + 1].y <= pts[next].y)
              ++next;
            break;
          case 3:
            while (next < ishellend && pts[next + 1].x >= pts[next].x && pts[next + 1].y < pts[next].y)
              ++next;
            break;
          // A zero-length run adds no crossing, so the loop only skips the repeated points and
          // moves on.
          case 4:
            while (next < ishellend && pts[next + 1].x == pts[next].x && pts[next + 1].y == pts[next].y)
              ++next;
            continue;
        }
        int last = next;
        // The y test is half-open (min inclusive, max exclusive), so a vertex shared by two runs
        // is counted only once. A run that lies wholly to the right of cpt is ignored.
        if (cpt.y >= System.Math.Max(pts[first].y, pts[last].y) || cpt.y < System.Math.Min(pts[first].y, pts[last].y) || cpt.x < System.Math.Min(pts[first].x, pts[last].x))
          continue;
        // A monotone run that lies wholly at or left of cpt crosses the line exactly once.
        if (cpt.x >= System.Math.Max(pts[first].x, pts[last].x))
        {
          ++crossings;
        }
        else
        {
          // A run that straddles cpt in x is tested segment by segment with the same half-open y
          // rule; horizontal segments are skipped.
          for (int iPt = first; iPt < last; ++iPt)
          {
            Module.MakeZLine(ref zLine, pts, iPt);
            if (System.Math.Min(zLine.x1, zLine.x2) > cpt.x || System.Math.Max(zLine.y1, zLine.y2) <= cpt.y || System.Math.Min(zLine.y1, zLine.y2) > cpt.y)
              continue;
            if (System.Math.Max(zLine.x1, zLine.x2) <= cpt.x)
            {
              ++crossings;
            }
            else if (zLine.y1 != zLine.y2)
            {
              int lower = iPt;
              int upper = lower;
              if (zLine.y1 > zLine.y2)
                lower = iPt + 1;
              else
                upper = iPt + 1;
              // The cross product is taken with the segment oriented upward from its lower
              // endpoint. A non-negative value means cpt is on or to the right of the segment, so
              // the crossing lies to its left.
              if ((double) (cpt.x - pts[lower].x) * (double) (pts[upper].y - pts[lower].y) - (double) (cpt.y - pts[lower].y) * (double) (pts[upper].x - pts[lower].x) >= 0.0)
                ++crossings;
            }
          }
        }
      }
      // Odd parity means inside.
      return crossings % 2;
    }

    /// <summary>
    /// Copies the segment's two endpoints into the ZLINE form.
    /// </summary>
    internal static void MakeZLine(ref ZLINE ZL, ref SgSimpleIntLine L) {
      ZL.x1 = L.p1.x;
      ZL.y1 = L.p1.y;
      ZL.x2 = L.p2.x;
      ZL.y2 = L.p2.y;
    }

    /// <summary>
    /// Builds the ZLINE for the segment from pts[iPt] to pts[iPt + 1]; iPt + 1 must be a valid
    /// index.
    /// </summary>
    internal static void MakeZLine(ref ZLINE ZL, SgSimpleIntPoint[] pts, int iPt) {
      ZL.x1 = pts[iPt].x;
      ZL.y1 = pts[iPt].y;
      ZL.x2 = pts[iPt + 1].x;
      ZL.y2 = pts[iPt + 1].y;
    }

    /// <summary>
    /// Intersects two segments. It returns 1 with ip set when they meet at one point, 2 when they
    /// are collinear with overlapping extents, and 0 otherwise. Example: (0,0)-(10,10) against
    /// (0,10)-(10,0) gives denominator 200 and numerator1 100, so t = 0.5 and ip = (5,5), and the
    /// result is 1.
    /// </summary>
    internal static int IntersectLines(ref ZLINE line1, ref ZLINE line2, ref SgSimpleIntPoint ip) {
      double deltaX1 = line1.x2 - line1.x1;
      double deltaX2 = line2.x1 - line2.x2;
      double startDeltaX = line2.x1 - line1.x1;
      double deltaY1 = line1.y2 - line1.y1;
      double deltaY2 = line2.y1 - line2.y2;
      double startDeltaY = line2.y1 - line1.y1;
      // By Cramer's rule, numerator1/denominator is the parameter along line1 and
      // numerator2/denominator the parameter along line2. The second direction is stored negated,
      // which matches the equation being solved.
      double denominator = deltaX1 * deltaY2 - deltaY1 * deltaX2;
      double numerator1 = startDeltaX * deltaY2 - startDeltaY * deltaX2;
      double numerator2 = deltaX1 * startDeltaY - deltaY1 * startDeltaX;
      int returnValue;
      if (denominator == 0.0)
      {
        // A zero denominator means the segments are parallel. Both numerators zero means they are
        // collinear, and the box tests then require the two extents to overlap.
        if (numerator1 == 0.0 && numerator2 == 0.0 && System.Math.Min(line1.x1, line1.x2) <= System.Math.Max(line2.x1, line2.x2) && System.Math.Min(line1.y1, line1.y2) <= System.Math.Max(line2.y1, line2.y2) && System.Math.Min(line2.x1, line2.x2) <= System.Math.Max(line1.x1, line1.x2) && System.Math.Min(line2.y1, line2.y2) <= System.Math.Max(line1.y1, line1.y2))
          returnValue = 2;
        else
          returnValue = 0;
      }
      else
      {
        // n * (d - n) >= 0 holds exactly when n/d lies in 0..1, whatever the sign of d.
        int within = numerator1 * (denominator - numerator1) >= 0.0 && numerator2 * (denominator - numerator2) >= 0.0 ? 1 : 0;
        double ratio = numerator1 / denominator;
        double intersectX = ratio * deltaX1 + line1.x1;
        double intersectY = ratio * deltaY1 + line1.y1;
        // An intersection outside 0..long.MaxValue on either axis cannot be stored as a long
        // coordinate, so the result is 0 and ip is left unchanged.
        if (intersectX < 0.0 || intersectX > 9.2233720368547758E+18 || intersectY < 0.0 || intersectY > 9.2233720368547758E+18)
        {
          returnValue = 0;
        }
        else
        {
          ip.x = (long) (intersectX + 0.5);
          ip.y = (long) (intersectY + 0.5);
          // When the parameter test fails, the rounded point is still accepted if it lies within
          // both segments' bounding boxes, so rounding right at an endpoint does not lose a hit.
          // ip is written even when the result is 0.
          if (within == 0)
            within = ip.x >= System.Math.Min(line1.x1, line1.x2) && ip.x <= System.Math.Max(line1.x1, line1.x2) && ip.y >= System.Math.Min(line1.y1, line1.y2) && ip.y <= System.Math.Max(line1.y1, line1.y2) && ip.x >= System.Math.Min(line2.x1, line2.x2) && ip.x <= System.Math.Max(line2.x1, line2.x2) && ip.y >= System.Math.Min(line2.y1, line2.y2) && ip.y <= System.Math.Max(line2.y1, line2.y2) ? 1 : 0;
          returnValue = within;
        }
      }
      return returnValue;
    }

    /// <summary>
    /// Same computation and return codes as the ZLINE overload, reading the endpoints from p1 and
    /// p2.
    /// </summary>
    internal static int IntersectLines(ref SgSimpleIntLine line1, ref SgSimpleIntLine line2, ref SgSimpleIntPoint ip) {
      double deltaX1 = line1.p2.x - line1.p1.x;
      double deltaX2 = line2.p1.x - line2.p2.x;
      double startDeltaX = line2.p1.x - line1.p1.x;
      double deltaY1 = line1.p2.y - line1.p1.y;
      double deltaY2 = line2.p1.y - line2.p2.y;
      double startDeltaY = line2.p1.y - line1.p1.y;
      double denominator = deltaX1 * deltaY2 - deltaY1 * deltaX2;
      double numerator1 = startDeltaX * deltaY2 - startDeltaY * deltaX2;
      double numerator2 = deltaX1 * startDeltaY - deltaY1 * startDeltaX;
      int returnValue;
      if (denominator == 0.0)
      {
        if (numerator1 == 0.0 && numerator2 == 0.0 && System.Math.Min(line1.p1.x, line1.p2.x) <= System.Math.Max(line2.p1.x, line2.p2.x) && System.Math.Min(line1.p1.y, line1.p2.y) <= System.Math.Max(line2.p1.y, line2.p2.y) && System.Math.Min(line2.p1.x, line2.p2.x) <= System.Math.Max(line1.p1.x, line1.p2.x) && System.Math.Min(line2.p1.y, line2.p2.y) <= System.Math.Max(line1.p1.y, line1.p2.y))
          returnValue = 2;
        else
          returnValue = 0;
      }
      else
      {
        int within = numerator1 * (denominator - numerator1) >= 0.0 && numerator2 * (denominator - numerator2) >= 0.0 ? 1 : 0;
        double ratio = numerator1 / denominator;
        double intersectX = ratio * deltaX1 + line1.p1.x;
        double intersectY = ratio * deltaY1 + line1.p1.y;
        if (intersectX < 0.0 || intersectX > 9.2233720368547758E+18 || intersectY < 0.0 || intersectY > 9.2233720368547758E+18)
        {
          returnValue = 0;
        }
        else
        {
          ip.x = (long) (intersectX + 0.5);
          ip.y = (long) (intersectY + 0.5);
          if (within == 0)
            within = ip.x >= System.Math.Min(line1.p1.x, line1.p2.x) && ip.x <= System.Math.Max(line1.p1.x, line1.p2.x) && ip.y >= System.Math.Min(line1.p1.y, line1.p2.y) && ip.y <= System.Math.Max(line1.p1.y, line1.p2.y) && ip.x >= System.Math.Min(line2.p1.x, line2.p2.x) && ip.x <= System.Math.Max(line2.p1.x, line2.p2.x) && ip.y >= System.Math.Min(line2.p1.y, line2.p2.y) && ip.y <= System.Math.Max(line2.p1.y, line2.p2.y) ? 1 : 0;
          returnValue = within;
        }
      }
      return returnValue;
    }

    /// <summary>
    /// Overlays the primary feature with the secondary one. It fills ovdata's common area and
    /// remainders, and sets ptfeature when point results exist. It returns 0 or a negative status.
    /// </summary>
    internal static int OverlayFeatures(SgShapeRecord primary, SgShapeRecord secondary, OVERLAYINFO ovdata, ref SgShapeRecord ptfeature) {
      int returnValue;
      loverlay.LOVDATA mem1 = new loverlay.LOVDATA();
      // The shape records, ovdata and both point arrays must be present. These early errors return
      // before the outputs are reset.
      if (primary == null || secondary == null || ovdata == null)
      {
        returnValue = -2002;
      }
      else if (primary.pt == null || secondary.pt == null)
      {
        returnValue = -2002;
      }
      else if ((primary.entity & 4) == 0 && (primary.entity & 2) == 0)
      {
        // Each feature must have bit 4 or bit 2 set in entity.
        returnValue = -2006;
      }
      else if ((secondary.entity & 4) == 0 && (secondary.entity & 2) == 0)
      {
        returnValue = -2006;
      }
      else
      {
        // The outputs are cleared here, so any branch below that does not set them leaves them
        // null.
        mem1.operation = 0;
        ovdata.common_area = null;
        ovdata.primary_remainder = null;
        ovdata.secondary_remainder = null;
        ptfeature = null;
        // The comparisons are strict, so envelopes that only share an edge still go on to the
        // intersection step.
        if (primary.win.minx > secondary.win.maxx || primary.win.maxx < secondary.win.minx || primary.win.miny > secondary.win.maxy || primary.win.maxy < secondary.win.miny)
        {
          returnValue = CopyDisjointRemainders(primary, secondary, ovdata);
        }
        else
        {
          // A nonzero status is returned as it is. A zero status without touching is handled the
          // same way as disjoint envelopes.
          int status = ComputeIntersections(primary, secondary, mem1);
          if (status != 0)
          {
            returnValue = status;
          }
          else if (mem1.touching == 0)
          {
            returnValue = CopyDisjointRemainders(primary, secondary, ovdata);
          }
          else
          {
            // The marked primary points are cleared before the point feature is collected from
            // pcflag.
            ClearMarkedPoints(mem1);
            status = BuildOverlayResults(mem1, ovdata, ref ptfeature);
            returnValue = status;
          }
        }
      }
      return returnValue;
    }

    /// <summary>
    /// Prepares both features in mem, allocates the per-point flag arrays and the intersection
    /// buffer, and runs cx with a 2D or 3D line test. It then sets mem.touching and, when the
    /// features touch, interpolates and sorts the intersection points.
    /// </summary>
    internal static int ComputeIntersections(SgShapeRecord primary, SgShapeRecord secondary, loverlay.LOVDATA mem) {
      mem.touching = 0;
      mem.pf.feat = primary;
      int status = cr(mem.pf, null);
      int returnValue;
      if (status != 0)
      {
        returnValue = status;
      }
      else
      {
        mem.sf.feat = secondary;
        status = cr(mem.sf, null);
        if (status != 0)
        {
          returnValue = status;
        }
        else
        {
          // Example: 100 and 50 points give 10000. 300 and 200 give 120000, which is capped at
          // 50000. 1 and 3000 give 6000, which is raised to 4 * 3001 = 12004.
          int capacity = primary.numofpts * secondary.numofpts * 2;
          if (capacity > 4000)
          {
            capacity = System.Math.Max(capacity, (primary.numofpts + secondary.numofpts) * 4);
            capacity = System.Math.Min(50000, capacity);
          }
          mem.markbase1 = new byte[primary.numofpts];
          mem.common1 = new byte[primary.numofpts];
          mem.markbase2 = new byte[secondary.numofpts];
          mem.common2 = new byte[secondary.numofpts];
          mem.pcflag = new byte[primary.numofpts];
          mem.ipbase = new loverlay.INTERSECTPOINT[capacity];
          mem.iintersect_point = 0;
          IComparer<loverlay.INTERSECTPOINT> comparer;
          usertestDelegate pUserTestFunc;
          // The 3D line test and the 3D sort are used only when both features carry Z. The test
          // object holds mem in m_ov.
          mem.threeD = primary.zpt != null && secondary.zpt != null ? 1 : 0;
          if (mem.threeD != 0)
          {
            loverlay.ovlinetestdata3D linetestdata3D = new loverlay.ovlinetestdata3D();
            linetestdata3D.m_ov = mem;
            pUserTestFunc = new usertestDelegate(linetestdata3D.linetest);
            comparer = new loverlay.ovIpsort3D();
          }
          else
          {
            loverlay.ovlinetestdata2D linetestdata2D = new loverlay.ovlinetestdata2D();
            linetestdata2D.m_ov = mem;
            pUserTestFunc = new usertestDelegate(linetestdata2D.linetest);
            comparer = new loverlay.ovIpsort2D();
          }
          status = cx(mem.pf, mem.sf, pUserTestFunc, 1);
          if (status != 0)
          {
            returnValue = status;
          }
          else
          {
            // The features touch when any shell of either feature has sected set.
            int shell = mem.pf.ifirstshell;
            while (shell < mem.pf.ilastshell)
            {
              if (mem.pf._shells[shell].sected != 0)
              {
                mem.touching = 1;
                break;
              }
              ++shell;
            }
            if (mem.touching == 0)
            {
              shell = mem.sf.ifirstshell;
              while (shell < mem.sf.ilastshell)
              {
                if (mem.sf._shells[shell].sected != 0)
                {
                  mem.touching = 1;
                  break;
                }
                ++shell;
              }
            }
            if (mem.touching == 0)
            {
              // Failing that, any primary point with a nonzero pcflag also counts as touching.
              int point = 0;
              int pnumofpts = primary.numofpts;
              while (point < pnumofpts && mem.pcflag[point] == 0)
                ++point;
              if (point < pnumofpts)
                mem.touching = 1;
            }
            if (mem.touching != 0)
            {
              // Only the first iintersect_point entries of ipbase are valid, so only that range is
              // interpolated and sorted.
              int iintersectPoint = mem.iintersect_point;
              if (iintersectPoint != 0)
                InterpolateIntersectionValues(mem);
              if (iintersectPoint > 1)
                Array.Sort<loverlay.INTERSECTPOINT>(mem.ipbase, 0, iintersectPoint, comparer);
            }
            // Zero is returned even when the features do not touch; OverlayFeatures reads
            // mem.touching to tell the cases apart.
            returnValue = 0;
          }
        }
      }
      return returnValue;
    }

    /// <summary>
    /// Sets pcflag back to 0 for primary points flagged 1 whose markbase1 is 2, which keeps those
    /// points out of the point feature built by BuildOverlayResults.
    /// </summary>
    internal static void ClearMarkedPoints(loverlay.LOVDATA mem) {
      byte[] pcflag = mem.pcflag;
      byte[] markbase1 = mem.markbase1;
      int pnumofpts = mem.pf.feat.numofpts;
      for (int index = 0; index < pnumofpts; ++index)
      {
        if (pcflag[index] == (byte) 1 && markbase1[index] == (byte) 2)
          pcflag[index] = (byte) 0;
      }
    }

    /// <summary>
    /// Fills M, and Z when only one feature has Z, for each intersection point. It interpolates
    /// linearly along the segment from ifrompt to ifrompt + 1 of the primary or the secondary
    /// feature.
    /// </summary>
    internal static void InterpolateIntersectionValues(loverlay.LOVDATA mem) {
      SgSimpleIntPoint[] primaryPts = mem.pf.feat.pt;
      int primaryCount = mem.pf.feat.numofpts;
      long[] primaryZ = mem.pf.feat.zpt;
      long[] primaryM = mem.pf.feat.mval;
      SgSimpleIntPoint[] secondaryPts = mem.sf.feat.pt;
      long[] secondaryZ = mem.sf.feat.zpt;
      long[] secondaryM = mem.sf.feat.mval;
      int intersectPoint = mem.iintersect_point;
      for (int index = 0; index < intersectPoint; ++index)
      {
        ref loverlay.INTERSECTPOINT ipbase = ref mem.ipbase[index];
        // An entry is taken from the primary feature only when bPF is set and ifrompt is a primary
        // point index; every other entry goes to the secondary branch.
        if (ipbase.bPF != 0 && ipbase.ifrompt >= 0 && ipbase.ifrompt < primaryCount)
        {
          // Nothing needs filling when the primary has no M and Z either is absent or is also
          // present on the secondary.
          if (primaryM == null && (primaryZ == null || secondaryZ != null))
            continue;
          int ifrompt = ipbase.ifrompt;
          double partLength;
          double segmentLength;
          // Lengths are measured in 3D only when both features carry Z, using the Z already stored
          // in ip.
          if (primaryZ == null || secondaryZ == null)
          {
            double deltaX = ipbase.ip.x - primaryPts[ifrompt].x;
            double deltaY = ipbase.ip.y - primaryPts[ifrompt].y;
            partLength = System.Math.Sqrt(deltaX * deltaX + deltaY * deltaY);
            deltaX = primaryPts[ifrompt + 1].x - primaryPts[ifrompt].x;
            deltaY = primaryPts[ifrompt + 1].y - primaryPts[ifrompt].y;
            segmentLength = System.Math.Sqrt(deltaX * deltaX + deltaY * deltaY);
          }
          else
          {
            double deltaX = ipbase.ip.x - primaryPts[ifrompt].x;
            double deltaY = ipbase.ip.y - primaryPts[ifrompt].y;
            double deltaZ = ipbase.ip.z - primaryZ[ifrompt];
            partLength = System.Math.Sqrt(deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ);
            deltaX = primaryPts[ifrompt + 1].x - primaryPts[ifrompt].x;
            deltaY = primaryPts[ifrompt + 1].y - primaryPts[ifrompt].y;
            deltaZ = primaryZ[ifrompt + 1] - primaryZ[ifrompt];
            segmentLength = System.Math.Sqrt(deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ);
          }
          // ratio is the fraction of the segment length from its start point to ip.
          double ratio = partLength / segmentLength;
          // A negative M at either endpoint leaves ip.m unchanged. The offset is rounded half away
          // from zero: M 100 to 200 at ratio 0.25 gives 25.5, which truncates to 25, so M becomes
          // 125.
          if (primaryM != null && primaryM[ifrompt] > -1L && primaryM[ifrompt + 1] > -1L)
          {
            double startM = primaryM[ifrompt];
            double offsetM = (primaryM[ifrompt + 1] - startM) * ratio;
            offsetM = offsetM >= 0.0 ? offsetM + 0.5 : offsetM - 0.5;
            ipbase.ip.m = (long) (offsetM + startM);
          }
          // Z comes from the primary only when the secondary has none; otherwise ip.z is left as
          // it was.
          if (primaryZ != null && secondaryZ == null)
          {
            double startZ = primaryZ[ifrompt];
            double offsetZ = (primaryZ[ifrompt + 1] - startZ) * ratio;
            offsetZ = offsetZ >= 0.0 ? offsetZ + 0.5 : offsetZ - 0.5;
            ipbase.ip.z = (long) (offsetZ + startZ);
          }
        }
        else if (secondaryM != null || secondaryZ != null && primaryZ == null)
        {
          // Mirrors the primary branch using the secondary feature's points, Z and M.
          int ifrompt = ipbase.ifrompt;
          double partLength;
          double segmentLength;
          if (primaryZ == null || secondaryZ == null)
          {
            double deltaX = ipbase.ip.x - secondaryPts[ifrompt].x;
            double deltaY = ipbase.ip.y - secondaryPts[ifrompt].y;
            partLength = System.Math.Sqrt(deltaX * deltaX + deltaY * deltaY);
            deltaX = secondaryPts[ifrompt + 1].x - secondaryPts[ifrompt].x;
            deltaY = secondaryPts[ifrompt + 1].y - secondaryPts[ifrompt].y;
            segmentLength = System.Math.Sqrt(deltaX * deltaX + deltaY * deltaY);
          }
          else
          {
            double deltaX = ipbase.ip.x - secondaryPts[ifrompt].x;
            double deltaY = ipbase.ip.y - secondaryPts[ifrompt].y;
            double deltaZ = ipbase.ip.z - secondaryZ[ifrompt];
            partLength = System.Math.Sqrt(deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ);
            deltaX = secondaryPts[ifrompt + 1].x - secondaryPts[ifrompt].x;
            deltaY = secondaryPts[ifrompt + 1].y - secondaryPts[ifrompt].y;
            deltaZ = secondaryZ[ifrompt + 1] - secondaryZ[ifrompt];
            segmentLength = System.Math.Sqrt(deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ);
          }
          double ratio = partLength / segmentLength;
          if (secondaryM != null && secondaryM[ifrompt] > -1L && secondaryM[ifrompt + 1] > -1L)
          {
            double startM = secondaryM[ifrompt];
            double offsetM = (secondaryM[ifrompt + 1] - startM) * ratio;
            offsetM = offsetM >= 0.0 ? offsetM + 0.5 : offsetM - 0.5;
            ipbase.ip.m = (long) (offsetM + startM);
          }
          if (secondaryZ != null && primaryZ == null)
          {
            double startZ = secondaryZ[ifrompt];
            double offsetZ = (secondaryZ[ifrompt + 1] - startZ) * ratio;
            offsetZ = offsetZ >= 0.0 ? offsetZ + 0.5 : offsetZ - 0.5;
            ipbase.ip.z = (long) (offsetZ + startZ);
          }
        }
      }
    }

    /// <summary>
    /// Builds the common area and both remainders from mem, then a point feature from the valid
    /// intersection points and the primary points still flagged in pcflag. Result shapes with no
    /// points are returned as null.
    /// </summary>
    internal static int BuildOverlayResults(loverlay.LOVDATA mem, OVERLAYINFO ovdata, ref SgShapeRecord ptfeature) {
      SgShapeRecord sgShapeRecord;
      // One buffer size is used for all four output shapes: twice the primary point count, plus
      // the secondary count, plus three per intersection point.
      int capacity = mem.pf.feat.numofpts * 2 + mem.sf.feat.numofpts + mem.iintersect_point * 3;
      ShapeCreate(null, out ovdata.common_area);
      ShapeCreate(null, out ovdata.primary_remainder);
      ShapeCreate(null, out ovdata.secondary_remainder);
      ShapeCreate(null, out sgShapeRecord);
      ovdata.common_area.coord_ref = null;
      ovdata.primary_remainder.coord_ref = null;
      ovdata.secondary_remainder.coord_ref = null;
      sgShapeRecord.coord_ref = null;
      // The Z and M flags for every output shape come from the primary feature.
      gk(ovdata.common_area, capacity, mem.pf.feat.zpt != null ? 1 : 0, mem.pf.feat.mval != null ? 1 : 0);
      int status;
      int returnValue;
      // Modes 3, 1 and 2 of RebuildOverlayInput build the common area, the primary remainder and the secondary
      // remainder. An empty result is returned as null.
      if ((status = RebuildOverlayInput(mem, ovdata.common_area, 3)) != 0)
      {
        returnValue = status;
      }
      else
      {
        // A non-empty result gets entity 2.
        int numOfPts = ovdata.common_area.numofpts;
        if (numOfPts != 0)
          ovdata.common_area.entity = (short) 2;
        else
          ovdata.common_area = null;
        gk(ovdata.primary_remainder, capacity, mem.pf.feat.zpt != null ? 1 : 0, mem.pf.feat.mval != null ? 1 : 0);
        if ((status = RebuildOverlayInput(mem, ovdata.primary_remainder, 1)) != 0)
        {
          returnValue = status;
        }
        else
        {
          if (ovdata.primary_remainder.numofpts != 0)
            ovdata.primary_remainder.entity = (short) 2;
          else
            ovdata.primary_remainder = null;
          gk(ovdata.secondary_remainder, capacity, mem.pf.feat.zpt != null ? 1 : 0, mem.pf.feat.mval != null ? 1 : 0);
          if ((status = RebuildOverlayInput(mem, ovdata.secondary_remainder, 2)) != 0)
          {
            returnValue = status;
          }
          else
          {
            if (ovdata.secondary_remainder.numofpts != 0)
              ovdata.secondary_remainder.entity = (short) 2;
            else
              ovdata.secondary_remainder = null;
            gk(sgShapeRecord, capacity, mem.pf.feat.zpt != null ? 1 : 0, mem.pf.feat.mval != null ? 1 : 0);
            int pointCount = 0;
            if (mem.iintersect_point != 0)
            {
              // Skips leading entries whose ifrompt is not a primary point index.
              int lowest = 0;
              int highest = mem.pf.feat.numofpts - 1;
              int last = mem.iintersect_point - 1;
              int index = 0;
              while (index <= last && (mem.ipbase[index].ifrompt < lowest || mem.ipbase[index].ifrompt > highest))
                ++index;
              int first = index;
              // When the first entry is already a primary index, the scan ends at the last entry
              // of that leading run. Otherwise every entry from first to the end is scanned.
              if (first == 0)
              {
                while (index <= last && mem.ipbase[index].ifrompt >= lowest && mem.ipbase[index].ifrompt <= highest)
                  ++index;
                if (index > last || mem.ipbase[index].ifrompt < lowest || mem.ipbase[index].ifrompt > highest)
                  --index;
                last = index;
                index = first;
              }
              for (; index <= last; ++index)
              {
                // Only intersection entries of type 1 become points.
                int keep = mem.ipbase[index].type != (byte) 1 ? 0 : 1;
                if (mem.threeD != 0)
                {
                  // In 3D, consecutive entries at the same position are collapsed into one output
                  // point. That point is dropped when an entry merged into it has a type other
                  // than 1.
                  while (index < last && mem.ipbase[index].ip.x == mem.ipbase[index + 1].ip.x && mem.ipbase[index].ip.y == mem.ipbase[index + 1].ip.y && mem.ipbase[index].ip.z == mem.ipbase[index + 1].ip.z)
                  {
                    if (mem.ipbase[index + 1].type != (byte) 1)
                    {
                      keep = 0;
                    }
                    else
                    {
                      while (index < last && mem.ipbase[index].ip.x == mem.ipbase[index + 1].ip.x && mem.ipbase[index].ip.y == mem.ipbase[index + 1].ip.y)
                      {
                        if (mem.ipbase[index + 1].type != (byte) 1)
                          keep = 0;
                        ++index;
                      }
                    }
                    ++index;
                  }
                }
                if (keep != 0)
                {
                  sgShapeRecord.pt[pointCount].x = mem.ipbase[index].ip.x;
                  sgShapeRecord.pt[pointCount].y = mem.ipbase[index].ip.y;
                  if (sgShapeRecord.zpt != null)
                    sgShapeRecord.zpt[pointCount] = mem.ipbase[index].ip.z;
                  if (sgShapeRecord.mval != null)
                    sgShapeRecord.mval[pointCount] = mem.ipbase[index].ip.m;
                  ++pointCount;
                }
              }
            }
            SgShapeRecord feat = mem.pf.feat;
            byte[] pcflag = mem.pcflag;
            // Primary points still flagged 1 after ClearMarkedPoints follow the intersection
            // points, with their Z and M copied when the shape carries them.
            for (int index = 0; index < feat.numofpts; ++index)
            {
              if (pcflag[index] == (byte) 1)
              {
                sgShapeRecord.pt[pointCount] = feat.pt[index];
                if (sgShapeRecord.zpt != null)
                  sgShapeRecord.zpt[pointCount] = feat.zpt[index];
                if (sgShapeRecord.mval != null)
                  sgShapeRecord.mval[pointCount] = feat.mval[index];
                ++pointCount;
              }
            }
            if (pointCount != 0)
            {
              sgShapeRecord.numofpts = pointCount;
              // Several points give entity 257 and a single point gives 1. With no points,
              // ptfeature keeps the null set by OverlayFeatures.
              int entity = pointCount > 1 ? 257 : 1;
              sgShapeRecord.entity = (short) entity;
              ptfeature = sgShapeRecord;
            }
            returnValue = 0;
          }
        }
      }
      return returnValue;
    }
  }
}
