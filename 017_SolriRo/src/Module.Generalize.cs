internal partial class Module {
    /// <summary>
    /// Returns the squared distance from pt to the axis-aligned box spanned by the segment's
    /// endpoints, not to the segment itself, so a point inside the box gives 0. Example: seg
    /// (0,0)-(10,5) and pt (13,-2) give dy = 0 - (-2) = 2 and dx = 13 - 10 = 3, so the result is 9
    /// + 4 = 13.
    /// </summary>
    internal static double SegmentBoxDistanceSquared(ref SolriRo.ZLINE seg, ref SolriRo.SgSimpleIntPoint pt) {
        long diff;
        long dx = 0L;
        long dy = 0L;
        long minx, maxx, miny, maxy;
        // Endpoints are ordered per axis so the result does not depend on which end is stored as
        // x1/y1.
        if (seg.x1 > seg.x2) {
            minx = seg.x2;
            maxx = seg.x1;
        } else {
            minx = seg.x1;
            maxx = seg.x2;
        }
        if (seg.y1 > seg.y2) {
            miny = seg.y2;
            maxy = seg.y1;
        } else {
            miny = seg.y1;
            maxy = seg.y2;
        }
        // Each axis gap starts at 0 and is raised only by a positive overshoot on either side; at
        // most one side per axis can be positive because min <= max.
        diff = minx - pt.x;
        if (diff > dx) {
            dx = diff;
        }
        diff = miny - pt.y;
        if (diff > dy) {
            dy = diff;
        }
        diff = pt.x - maxx;
        if (diff > dx) {
            dx = diff;
        }
        diff = pt.y - maxy;
        if (diff > dy) {
            dy = diff;
        }
        // Casting to double before squaring keeps large coordinate gaps from overflowing long
        // arithmetic.
        double dist = (double)dx * (double)dx + (double)dy * (double)dy;
        return dist;
    }
    /// <summary>
    /// Simplifies a shape's points in place, part by part, and returns the new point count
    /// including separators, or a negative code: -2002 without points, -2006 for an unsupported
    /// entity type, -2030 when a polygon ring never returns to its start vertex, and -2008 when a
    /// run simplifies to nothing. Parts are split by the marker point (-1, 0). numofpts is not
    /// changed here.
    /// </summary>
    internal static int GeneralizeShape(SolriRo.SgShapeRecord feat, double filterdistance) {
        int outPos, start, count, last, end;
        long[] measures, zees;
        SolriRo.SgSimpleIntPoint[] points;
        int lastIndex;
        int polygon = 0;
        if (feat.pt == null) {
            return -2002;
        }
        // Only the low byte selects the type: 2 and 4 are simplified as open runs, 8 as closed
        // rings.
        switch (feat.entity & 255) {
        case 2:
        case 4:
            break;
        case 8:
            polygon = 1;
            break;
        default:
            return -2006;
        }
        // A negative distance is treated as 0, which still drops points lying exactly on a chord;
        // values above the written bound are capped to it.
        if (filterdistance < 0d) {
            filterdistance = 0d;
        } else if (filterdistance > 9.223372036854776e+18) {
            filterdistance = 9.223372036854776e+18;
        }
        // outPos is the write cursor and start the read cursor; outPos never passes start, because
        // each run writes no more points than it read and each separator written stands in for one
        // that was skipped.
        outPos = 0;
        start = outPos;
        lastIndex = feat.numofpts - 1;
        // A trailing single point after the last separator is not processed.
        while (start < lastIndex) {
            end = start + 1;
            // end stops at the next separator or one past the last point, so the part spans
            // start..end-1.
            while (end <= lastIndex && (feat.pt[end].x != -1L || feat.pt[end].y != 0L)) {
                end++;
            }
            // A separator is written only between output parts, never before the first.
            if (outPos > 0) {
                feat.pt[outPos].x = -1L;
                feat.pt[outPos].y = 0L;
                outPos++;
            }
            // Open types get one run per part; polygons get one run per ring, since a part may
            // hold several rings back to back.
            while (start < end) {
                last = end - 1;
                if ((feat.entity & 8) != 0) {
                    // The ring ends at the last copy of its start vertex at or before end-1.
                    // Example: a part A B C A D E D starting at 0 scans back over D, E, D to find
                    // A at 3, giving ring A B C A; the next pass starts at 4 and gives D E D.
                    while (last > start && (feat.pt[last].x != feat.pt[start].x || feat.pt[last].y != feat.pt[start].y)) {
                        last--;
                    }
                    // No closing copy of the start vertex was found, so the ring is open.
                    if (last == start) {
                        return -2030;
                    }
                }
                count = last - start + 1;
                // Results go to fresh buffers sized to the run and are then copied back, so
                // GeneralizeRun never reads points that have already been overwritten.
                points = new SolriRo.SgSimpleIntPoint[count];
                if (feat.zpt != null) {
                    zees = new long[count];
                } else {
                    zees = null;
                }
                if (feat.mval != null) {
                    measures = new long[count];
                } else {
                    measures = null;
                }
                // start is passed as the offset into the shared arrays; count becomes the number
                // of points kept.
                count = GeneralizeRun(start, feat.pt, feat.zpt, feat.mval, count, points, zees, measures, filterdistance, polygon);
                if (count <= 0) {
                    return -2008;
                }
                System.Array.Copy(points, 0, feat.pt, outPos, count);
                if (feat.zpt != null) {
                    System.Array.Copy(zees, 0, feat.zpt, outPos, count);
                }
                if (feat.mval != null) {
                    System.Array.Copy(measures, 0, feat.mval, outPos, count);
                }
                outPos += count;
                // The next ring begins right after this ring's closing vertex.
                start = last + 1;
            }
            // Skips the separator that ended this part.
            start = end + 1;
        }
        return outPos;
    }
    /// <summary>
    /// Simplifies one open run of size points from index 0 with no z or measure values, writing the
    /// kept points to outarray and returning how many there are.
    /// </summary>
    internal static int GeneralizePoints(SolriRo.SgSimpleIntPoint[] inarray, int size, SolriRo.SgSimpleIntPoint[] outarray, double filterdistance) {
        int count = GeneralizeRun(0, inarray, null, null, size, outarray, null, null, filterdistance, 0);
        return count;
    }
    /// <summary>
    /// Douglas-Peucker simplification of the size points starting at inarray[i0], done without
    /// recursion: the point farthest from each chord is kept if its squared distance exceeds
    /// filterdistance squared, and the chord is split there. Kept points, with z and measure values
    /// when both arrays of a pair are given, go to the output arrays in input order, and their
    /// count is returned; 0 means a polygon ring collapsed.
    /// </summary>
    internal static int GeneralizeRun(int i0, SolriRo.SgSimpleIntPoint[] inarray, long[] inzee, long[] inmeasure, int size, SolriRo.SgSimpleIntPoint[] outarray, long[] outzee, long[] outmeasure, double filterdistance, int polygon) {
        int farthest = 0;
        int index, kept;
        int[] stack;
        int top;
        double dist, dy, dx, maxDist;
        int end, last;
        double tolerance, endDist;
        SolriRo.SgSimpleIntPoint foot = default(SolriRo.SgSimpleIntPoint);
        SolriRo.SgSimpleIntLine line = default(SolriRo.SgSimpleIntLine);
        // One array serves two stacks: pending split points grow upward from stack[0] via top, and
        // finished points grow downward from the end via kept, so finished indices come out in
        // ascending order. Together they never exceed size entries.
        stack = new int[size];
        // From here size is the index of the last point, relative to i0.
        size--;
        top = 0;
        kept = size;
        bool hasZ = inzee != null && outzee != null;
        bool hasM = inmeasure != null && outmeasure != null;
        // Distances are compared squared throughout, so the tolerance is squared once here.
        tolerance = filterdistance * filterdistance;
        stack[top] = 0;
        stack[kept] = size;
        // A closed ring's first and last points coincide, so the chord between them is a single
        // point; the ring is first split at the point farthest from that vertex.
        if (polygon != 0) {
            end = size;
            maxDist = 0d;
            for (index = 1; index < end; index++) {
                dx = inarray[i0 + index].x - inarray[i0 + end].x;
                dy = inarray[i0 + index].y - inarray[i0 + end].y;
                dist = dx * dx + dy * dy;
                if (dist > tolerance && dist > maxDist) {
                    maxDist = dist;
                    farthest = index;
                }
            }
            // Every point lies within the tolerance of the start vertex, so the ring collapses and
            // 0 is returned.
            if (maxDist == 0d) {
                return 0;
            }
            top++;
            stack[top] = farthest;
        }
        // Each pass takes the chord from the newest pending point stack[top] to the most recently
        // finished point stack[kept].
        while (top >= 0) {
            line.p1 = inarray[i0 + stack[top]];
            line.p2 = inarray[i0 + stack[kept]];
            end = stack[kept];
            maxDist = 0d;
            for (index = stack[top] + 1; index < end; index++) {
                // When ProjectPointToLine returns 1, the distance is measured to the foot it fills in; otherwise
                // it is measured to the nearer endpoint.
                if (ProjectPointToLine(ref line.p1, ref line.p2, ref inarray[i0 + index], ref foot) == 1) {
                    dx = inarray[i0 + index].x - foot.x;
                    dy = inarray[i0 + index].y - foot.y;
                    dist = dx * dx + dy * dy;
                } else {
                    dx = inarray[i0 + index].x - line.p1.x;
                    dy = inarray[i0 + index].y - line.p1.y;
                    dist = dx * dx + dy * dy;
                    dx = inarray[i0 + index].x - line.p2.x;
                    dy = inarray[i0 + index].y - line.p2.y;
                    endDist = dx * dx + dy * dy;
                    if (endDist < dist) {
                        dist = endDist;
                    }
                }
                if (dist > tolerance && dist > maxDist) {
                    maxDist = dist;
                    farthest = index;
                }
            }
            // maxDist is nonzero only if some dist exceeded the tolerance; that point becomes a
            // new pending split point. Otherwise no interior point survives, so stack[top] is
            // final and moves to the finished stack.
            if (maxDist != 0d) {
                top++;
                stack[top] = farthest;
            } else {
                kept--;
                stack[kept] = stack[top];
                top--;
            }
        }
        // last is the slot of the final kept point, and the kept count is the span from kept to
        // last. Example: with 5 input points size is 4 here, and if kept ends at 2 the slots 2..4
        // give 4 - 2 + 1 = 3 points.
        last = size;
        size = size - kept + 1;
        // A kept ring needs at least 4 points, the closing repeat included.
        if (polygon != 0) {
            if (size < 4) {
                return 0;
            }
            // The shared start/end vertex stack[kept] is tested against the chord from the point
            // before the closing vertex to the point after the start.
            line.p1 = inarray[i0 + stack[last - 1]];
            line.p2 = inarray[i0 + stack[kept + 1]];
            index = stack[kept];
            if (ProjectPointToLine(ref line.p1, ref line.p2, ref inarray[i0 + index], ref foot) == 1) {
                dx = inarray[i0 + index].x - foot.x;
                dy = inarray[i0 + index].y - foot.y;
                dist = dx * dx + dy * dy;
                // If that vertex lies within the tolerance of the chord it is dropped: the second
                // kept point becomes both the new start and, written into stack[last], the new
                // closing vertex. At least 5 points are required so the ring still keeps 4.
                if (dist <= tolerance) {
                    if (size < 5) {
                        return 0;
                    }
                    kept++;
                    stack[last] = stack[kept];
                    size--;
                }
            }
        }
        // Copies from the finished stack in ascending order; z and measures follow the same
        // indices.
        for (index = 0; kept <= last; kept++, index++) {
            if (hasZ) {
                outzee[index] = inzee[i0 + stack[kept]];
            }
            if (hasM) {
                outmeasure[index] = inmeasure[i0 + stack[kept]];
            }
            outarray[index] = inarray[i0 + stack[kept]];
        }
        return size;
    }
    /// <summary>
    /// Checks the entity type, collects counts through FillFeatureSpecCounts, then fills fs with
    /// shells, monotone paths and path groups via BuildShells and BuildPaths, which in turn calls
    /// BuildGroups. win, when not null, must be an ENVELOPE and limits which paths are stored.
    /// Returns 0 on success, -2000 for an unsupported type, or the first nonzero status of a step;
    /// a failure after allocation resets the three arrays to null.
    /// </summary>
    internal static int BuildFeatureSpec(SolriRo.SE_FEATURESPEC fs, System.ValueType win) {
        int result, shellCount;
        SolriRo.SE_FSPEC spec = default(SolriRo.SE_FSPEC);
        switch (fs.feat.entity & 255) {
        case 2:
        case 4:
        case 8:
            break;
        default:
            return -2000;
        }
        result = FillFeatureSpecCounts(fs.feat, ref spec);
        if (result != 0) {
            return result;
        }
        // Bit 256 is kept in step with the piece count: cleared on a single piece, set when there
        // are several. The XOR runs only when the bit is known to be set, so it clears it.
        if ((fs.feat.entity & 256) != 0) {
            if (spec.pieces < 2) {
                fs.feat.entity = (short)(fs.feat.entity ^ 256);
            }
        } else if (spec.pieces > 1) {
            fs.feat.entity = (short)(fs.feat.entity | 256);
        }
        // Shells are allocated for the larger of the piece and shell counts.
        shellCount = spec.pieces <= spec.shells ? spec.shells : spec.pieces;
        fs._shells = new SolriRo.SE_SHELL[shellCount];
        fs._paths = new SolriRo.SE_PATH[spec.paths];
        // A group covers at most 31 paths of one shell, so each shell needs at most paths/31 + 1
        // groups, and paths/30 + shellCount + 1 covers the total. Example: one shell with 65 paths
        // forms groups of 31, 31 and 3, while 65/30 + 1 + 1 = 4 are allocated.
        fs._groups = new SolriRo.SE_GROUP[spec.paths / 30 + shellCount + 1];
        result = BuildShells(fs);
        if (result == 0) {
            // Paths are numbered from 0, and shells whose field a is 0, its value in the new
            // array, read the feature's own points.
            fs.ifirstpath = 0;
            result = BuildPaths(fs, win, fs.feat.pt, null, null);
        }
        if (result != 0) {
            fs._shells = null;
            fs._paths = null;
            fs._groups = null;
        }
        return result;
    }
    /// <summary>
    /// Splits each part into shells and records their point ranges and part numbers. A polygon's
    /// first ring in a part must have positive area from RingSignedArea, and every later ring negative area;
    /// otherwise -2008 is returned.
    /// </summary>
    internal static int BuildShells(SolriRo.SE_FEATURESPEC fs) {
        int start = 0;
        int shellEnd, partEnd, shellIndex;
        SolriRo.SgSimpleIntPoint[] pts;
        int position, lastIndex, status;
        uint partNo = 0u;
        bool useIndex;
        bool outer, polygon;
        int refCount;
        SolriRo.PointReference[] refs = null;
        SolriRo.PointReference found = default(SolriRo.PointReference);
        SolriRo.PointReference probe = default(SolriRo.PointReference);
        refCount = 0;
        position = 0;
        pts = fs.feat.pt;
        lastIndex = fs.feat.numofpts - 1;
        shellIndex = 0;
        polygon = (fs.feat.entity & 8) != 0;
        while (start < lastIndex) {
            useIndex = false;
            partEnd = start + 1;
            // partEnd stops at the next separator or at lastIndex and is then pulled back to the
            // last point of the part, so the part spans start..partEnd inclusive.
            while (partEnd < lastIndex && (pts[partEnd].x != -1L || pts[partEnd].y != 0L)) {
                partEnd++;
            }
            partEnd = partEnd >= lastIndex ? lastIndex : partEnd - 1;
            // Polygon parts over 1000 points call ml with refs and refCount; a nonzero status
            // resets refCount to 0 and the scans below are used instead, otherwise mn is consulted
            // for each ring.
            if (polygon && partEnd - start + 1 > 1000) {
                status = ml(fs.feat, start, partEnd, ref refs, ref refCount);
                if (status != 0) {
                    refCount = 0;
                } else {
                    useIndex = true;
                }
            }
            // The first ring of each part is the outer one; every later ring in the part is a
            // hole.
            outer = true;
            while (start < partEnd) {
                shellEnd = partEnd;
                if (polygon) {
                    if (useIndex) {
                        probe.Point = pts[start];
                        probe.PointPosition = position;
                        // On success the ring's closing index is taken from found.PointPosition;
                        // any failure turns the lookup off for the rest of the part.
                        status = mn(fs.feat, ref probe, refs, refCount, ref found);
                        if (status == 0) {
                            shellEnd = found.PointPosition;
                        } else {
                            useIndex = false;
                        }
                    }
                    if (!useIndex) {
                        // With bit 128 of status_mask the ring ends at the first later copy of its
                        // start vertex, otherwise at the last copy within the part. Example: for A
                        // B A C A the forward scan gives ring A B A, the backward scan A B A C A.
                        if ((fs.feat.status_mask & 128) != 0) {
                            shellEnd = start + 1;
                            while (shellEnd <= partEnd && (pts[start].x != pts[shellEnd].x || pts[start].y != pts[shellEnd].y)) {
                                shellEnd++;
                            }
                        } else {
                            shellEnd = partEnd;
                            // This backward scan needs no bound because it stops at start at the
                            // latest, which the next check rejects.
                            while (pts[start].x != pts[shellEnd].x || pts[start].y != pts[shellEnd].y) {
                                shellEnd--;
                            }
                        }
                    }
                    // A ring with no closing copy, or one found past the part, is rejected.
                    if (start == shellEnd || shellEnd > partEnd) {
                        return -2008;
                    }
                    fs._shells[shellIndex].area = RingSignedArea(pts, start, shellEnd);
                    // position counts the points of the rings walked so far plus one per
                    // separator, and is passed to mn as the next ring's probe.PointPosition.
                    position += shellEnd - start + 1;
                    if (outer) {
                        if (fs._shells[shellIndex].area <= 0d) {
                            return -2008;
                        }
                    } else if (fs._shells[shellIndex].area >= 0d) {
                        return -2008;
                    }
                } else {
                    // A non-polygon shell spans the whole part and carries zero area.
                    fs._shells[shellIndex].area = 0d;
                }
                fs._shells[shellIndex].ifirst = start;
                fs._shells[shellIndex].ilast = shellEnd;
                // ilast is inclusive; the next ring starts after the closing vertex.
                shellEnd++;
                fs._shells[shellIndex].partno = partNo;
                fs._shells[shellIndex].shellno = (uint)shellIndex;
                shellIndex++;
                start = shellEnd;
                outer = false;
            }
            position++;
            // Skips the separator following the part.
            start = partEnd + 2;
            partNo++;
        }
        // shells is counted from ifirstshell as already set in fs.
        fs.parts = (int)partNo;
        fs.ilastshell = shellIndex;
        fs.shells = fs.ilastshell - fs.ifirstshell;
        return 0;
    }
    /// <summary>
    /// Cuts every shell's vertex range into paths, maximal runs of edges that all head into the
    /// same quadrant, so each path is monotone in x and y and its bounding box is just the box of
    /// its two end vertices. Steps where x and y stay equal form quads 4 and 5 by falling or rising
    /// z. Paths whose box misses win are not stored. Shell points come from pts0, pts1 or pts2 as
    /// chosen by the shell's field a, while z values come from the feature. Returns the result of
    /// BuildGroups.
    /// </summary>
    internal static int BuildPaths(SolriRo.SE_FEATURESPEC fs, System.ValueType win, SolriRo.SgSimpleIntPoint[] pts0, SolriRo.SgSimpleIntPoint[] pts1, SolriRo.SgSimpleIntPoint[] pts2) {
        int index;
        SolriRo.SgSimpleIntPoint[] pts;
        int pathIndex = fs.ifirstpath;
        pts = fs.feat.pt;
        long[] zees = fs.feat.zpt;
        int shellLast;
        long dy;
        int quad;
        long dz, dx;
        int lastShell = fs.ilastshell;
        for (int shellIndex = fs.ifirstshell; shellIndex < lastShell; shellIndex++) {
            ref SolriRo.SE_SHELL shell = ref fs._shells[shellIndex];
            switch (shell.a) {
            case 0:
                pts = pts0;
                break;
            case 1:
                pts = pts1;
                break;
            case 2:
                pts = pts2;
                break;
            }
            shell.ifirstpath = pathIndex;
            index = shell.ifirst;
            shellLast = shell.ilast;
            while (index < shellLast) {
                ref SolriRo.SE_PATH path = ref fs._paths[pathIndex];
                path.ifirst = index;
                dx = pts[index + 1].x - pts[index].x;
                dy = pts[index + 1].y - pts[index].y;
                if (zees != null) {
                    dz = zees[index + 1] - zees[index];
                } else {
                    dz = 0L;
                }
                // The first edge fixes the quadrant. Example: dx 4, dy 0 gives 0; dx -3, dy 0
                // gives 2; dx 0, dy 5 gives 1; dx 0, dy -5 gives 3; dx 2, dy -1 gives 3.
                if (dx != 0L) {
                    if (dx < 0L) {
                        quad = dy <= 0L ? 2 : 1;
                    } else {
                        quad = dy >= 0L ? 0 : 3;
                    }
                } else if (dy != 0L) {
                    quad = dy <= 0L ? 3 : 1;
                } else {
                    quad = dz >= 0L ? 5 : 4;
                }
                path.quad = (ushort)quad;
                path.ishell = shell.shellno;
                index++;
                // Each case extends the path while the next edge meets its quad's rule: 0 x rising
                // and y not falling, 1 x not rising and y rising, 2 x falling and y not rising, 3
                // x not falling and y falling. Paths of quads 0 and 2 are thus strictly monotone
                // in x and 1 and 3 in y, which ComparePaths depends on.
                switch (path.quad) {
                case 0:
                    while (index < shellLast && pts[index + 1].x > pts[index].x && pts[index + 1].y >= pts[index].y) {
                        index++;
                    }
                    break;
                case 1:
                    while (index < shellLast && pts[index + 1].x <= pts[index].x && pts[index + 1].y > pts[index].y) {
                        index++;
                    }
                    break;
                case 2:
                    while (index < shellLast && pts[index + 1].x < pts[index].x && pts[index + 1].y <= pts[index].y) {
                        index++;
                    }
                    break;
                case 3:
                    while (index < shellLast && pts[index + 1].x >= pts[index].x && pts[index + 1].y < pts[index].y) {
                        index++;
                    }
                    break;
                case 4:
                    // Without z every step of zero length has dz 0, gets quad 5 and stays a path
                    // of its own.
                    if (zees != null) {
                        while (index < shellLast && pts[index + 1].x == pts[index].x && pts[index + 1].y == pts[index].y && zees[index + 1] < zees[index]) {
                            index++;
                        }
                    }
                    break;
                case 5:
                    if (zees != null) {
                        while (index < shellLast && pts[index + 1].x == pts[index].x && pts[index + 1].y == pts[index].y && zees[index + 1] >= zees[index]) {
                            index++;
                        }
                    }
                    break;
                }
                path.ilast = index;
                // A skipped path leaves pathIndex unchanged, so its slot is overwritten by the
                // next path; index has already moved on, so the loop still advances.
                if (win != null) {
                    SolriRo.ENVELOPE window = (SolriRo.ENVELOPE)win;
                    if (System.Math.Min(pts[path.ifirst].x, pts[index].x) > window.maxx || System.Math.Min(pts[path.ifirst].y, pts[index].y) > window.maxy || System.Math.Max(pts[path.ifirst].x, pts[index].x) < window.minx || System.Math.Max(pts[path.ifirst].y, pts[index].y) < window.miny) {
                        continue;
                    }
                }
                pathIndex++;
            }
            // A shell's stored paths are the range from ifirstpath up to, not including,
            // ilastpath.
            shell.ilastpath = pathIndex;
        }
        fs.paths = pathIndex;
        fs.ilastpath = pathIndex;
        fs.ifirstgroup = 0;
        return BuildGroups(fs, pts0, pts1, pts2);
    }
    /// <summary>
    /// Packs each shell's stored paths into groups of up to 31 consecutive paths and gives each
    /// group and each shell a bounding window, which the compare methods use to skip whole shells
    /// and groups. Windows are built only from path end vertices, which suffices because paths are
    /// monotone. Always returns 0.
    /// </summary>
    internal static int BuildGroups(SolriRo.SE_FEATURESPEC fs, SolriRo.SgSimpleIntPoint[] pts0, SolriRo.SgSimpleIntPoint[] pts1, SolriRo.SgSimpleIntPoint[] pts2) {
        SolriRo.SgSimpleIntPoint[] pts = fs.feat.pt;
        int pathIndex;
        int groupIndex = fs.ifirstgroup;
        int count, pathEnd;
        bool firstGroup;
        int lastShell = fs.ilastshell;
        for (int shellIndex = fs.ifirstshell; shellIndex < lastShell; shellIndex++) {
            ref SolriRo.SE_SHELL shell = ref fs._shells[shellIndex];
            switch (shell.a) {
            case 0:
                pts = pts0;
                break;
            case 1:
                pts = pts1;
                break;
            case 2:
                pts = pts2;
                break;
            }
            ah(ref shell.win);
            pathIndex = shell.ifirstpath;
            pathEnd = shell.ilastpath;
            shell.ifirstgroup = groupIndex;
            firstGroup = true;
            while (pathIndex < pathEnd) {
                ref SolriRo.SE_PATH first = ref fs._paths[pathIndex];
                // The group's window starts as the box of its first path's two ends.
                ref SolriRo.SE_GROUP group = ref fs._groups[groupIndex];
                group.win.minx = System.Math.Min(pts[first.ifirst].x, pts[first.ilast].x);
                group.win.maxx = System.Math.Max(pts[first.ifirst].x, pts[first.ilast].x);
                group.win.miny = System.Math.Min(pts[first.ifirst].y, pts[first.ilast].y);
                group.win.maxy = System.Math.Max(pts[first.ifirst].y, pts[first.ilast].y);
                group.ifirst = pathIndex;
                pathIndex++;
                // Up to 30 more paths join, each widening the window by both end vertices; a
                // coordinate cannot be both below min and above max, so one test per side is
                // enough.
                for (count = 0; pathIndex < pathEnd && count < 30; pathIndex++, count++) {
                    ref SolriRo.SE_PATH path = ref fs._paths[pathIndex];
                    if (pts[path.ifirst].x < group.win.minx) {
                        group.win.minx = pts[path.ifirst].x;
                    } else if (pts[path.ifirst].x > group.win.maxx) {
                        group.win.maxx = pts[path.ifirst].x;
                    }
                    if (pts[path.ifirst].y < group.win.miny) {
                        group.win.miny = pts[path.ifirst].y;
                    } else if (pts[path.ifirst].y > group.win.maxy) {
                        group.win.maxy = pts[path.ifirst].y;
                    }
                    if (pts[path.ilast].x < group.win.minx) {
                        group.win.minx = pts[path.ilast].x;
                    } else if (pts[path.ilast].x > group.win.maxx) {
                        group.win.maxx = pts[path.ilast].x;
                    }
                    if (pts[path.ilast].y < group.win.miny) {
                        group.win.miny = pts[path.ilast].y;
                    } else if (pts[path.ilast].y > group.win.maxy) {
                        group.win.maxy = pts[path.ilast].y;
                    }
                }
                group.ilast = pathIndex;
                // The shell window is the union of its group windows, starting from the first
                // group's.
                if (firstGroup) {
                    shell.win = group.win;
                } else {
                    if (group.win.minx < shell.win.minx) {
                        shell.win.minx = group.win.minx;
                    }
                    if (group.win.maxx > shell.win.maxx) {
                        shell.win.maxx = group.win.maxx;
                    }
                    if (group.win.miny < shell.win.miny) {
                        shell.win.miny = group.win.miny;
                    }
                    if (group.win.maxy > shell.win.maxy) {
                        shell.win.maxy = group.win.maxy;
                    }
                }
                groupIndex++;
                firstGroup = false;
            }
            shell.ilastgroup = groupIndex;
        }
        fs.ilastgroup = groupIndex;
        fs.groups = groupIndex - fs.ifirstgroup;
        return 0;
    }
    /// <summary>
    /// Finds pairs of segments, one from each feature, whose boxes touch, and hands each pair to
    /// usertest through cline: shell pairs whose windows overlap go to CompareShells, which filters
    /// groups and paths and calls ComparePaths to walk segments. cline carries the shell indexes
    /// set here and the segment indexes set later. The first nonzero value from usertest ends the
    /// whole search and is returned.
    /// </summary>
    internal static int CompareFeatures(SolriRo.SE_FEATURESPEC f1, SolriRo.SE_FEATURESPEC f2, SolriRo.usertestDelegate usertest, int test3d) {
        int result;
        SolriRo.SE_COMPLINE cline = default(SolriRo.SE_COMPLINE);
        int lastShell2 = f2.ilastshell;
        int lastShell1 = f1.ilastshell;
        for (int shell1 = f1.ifirstshell; shell1 < lastShell1; shell1++) {
            if (f1._shells[shell1].ifirstgroup < f1._shells[shell1].ilastgroup) {
                cline.ishell1 = shell1;
                for (int shell2 = f2.ifirstshell; shell2 < lastShell2; shell2++) {
                    // Shells without groups have no stored paths and are skipped; windows must
                    // overlap on both axes, touching edges included.
                    if (f2._shells[shell2].ifirstgroup < f2._shells[shell2].ilastgroup && f1._shells[shell1].win.minx <= f2._shells[shell2].win.maxx && f1._shells[shell1].win.miny <= f2._shells[shell2].win.maxy && f1._shells[shell1].win.maxx >= f2._shells[shell2].win.minx && f1._shells[shell1].win.maxy >= f2._shells[shell2].win.miny) {
                        cline.ishell2 = shell2;
                        result = CompareShells(f1, f2, ref cline, test3d, usertest);
                        if (result != 0) {
                            return result;
                        }
                    }
                }
            }
        }
        return 0;
    }
    /// <summary>
    /// Narrows one shell pair down to path pairs: f1's groups outside shell2's window are skipped,
    /// then group pairs whose windows miss each other, then paths of f1 whose end box misses
    /// group2, then paths of f2 whose box misses path1's. With test3d 0, paths of quads 4 and 5 on
    /// either side are ignored.
    /// </summary>
    internal static int CompareShells(SolriRo.SE_FEATURESPEC f1, SolriRo.SE_FEATURESPEC f2, ref SolriRo.SE_COMPLINE cline, int test3d, SolriRo.usertestDelegate usertest) {
        SolriRo.SgSimpleIntPoint[] pts2, pts1;
        int result, lastPath1, lastPath2, lastGroup1, lastGroup2;
        SolriRo.ENVELOPE box = default(SolriRo.ENVELOPE);
        pts1 = f1.feat.pt;
        pts2 = f2.feat.pt;
        ref SolriRo.SE_SHELL shell1 = ref f1._shells[cline.ishell1];
        ref SolriRo.SE_SHELL shell2 = ref f2._shells[cline.ishell2];
        lastGroup1 = shell1.ilastgroup;
        lastGroup2 = shell2.ilastgroup;
        for (int groupIndex1 = shell1.ifirstgroup; groupIndex1 < lastGroup1; groupIndex1++) {
            ref SolriRo.SE_GROUP group1 = ref f1._groups[groupIndex1];
            if (!(group1.win.minx <= shell2.win.maxx && group1.win.miny <= shell2.win.maxy && group1.win.maxx >= shell2.win.minx && group1.win.maxy >= shell2.win.miny)) {
                continue;
            }
            for (int groupIndex2 = shell2.ifirstgroup; groupIndex2 < lastGroup2; groupIndex2++) {
                ref SolriRo.SE_GROUP group2 = ref f2._groups[groupIndex2];
                if (!(group1.win.minx <= group2.win.maxx && group1.win.miny <= group2.win.maxy && group1.win.maxx >= group2.win.minx && group1.win.maxy >= group2.win.miny)) {
                    continue;
                }
                lastPath1 = group1.ilast;
                for (int pathIndex1 = group1.ifirst; pathIndex1 < lastPath1; pathIndex1++) {
                    ref SolriRo.SE_PATH path1 = ref f1._paths[pathIndex1];
                    if (test3d == 0 && path1.quad > 3) {
                        continue;
                    }
                    // Because paths are monotone, the box of the two end vertices bounds the whole
                    // path.
                    box.minx = System.Math.Min(pts1[path1.ifirst].x, pts1[path1.ilast].x);
                    box.maxx = System.Math.Max(pts1[path1.ifirst].x, pts1[path1.ilast].x);
                    box.miny = System.Math.Min(pts1[path1.ifirst].y, pts1[path1.ilast].y);
                    box.maxy = System.Math.Max(pts1[path1.ifirst].y, pts1[path1.ilast].y);
                    if (box.minx <= group2.win.maxx && box.miny <= group2.win.maxy && box.maxx >= group2.win.minx && box.maxy >= group2.win.miny) {
                        lastPath2 = group2.ilast;
                        for (int pathIndex2 = group2.ifirst; pathIndex2 < lastPath2; pathIndex2++) {
                            ref SolriRo.SE_PATH path2 = ref f2._paths[pathIndex2];
                            if (box.minx <= System.Math.Max(pts2[path2.ifirst].x, pts2[path2.ilast].x) && box.maxx >= System.Math.Min(pts2[path2.ifirst].x, pts2[path2.ilast].x) && box.miny <= System.Math.Max(pts2[path2.ifirst].y, pts2[path2.ilast].y) && box.maxy >= System.Math.Min(pts2[path2.ifirst].y, pts2[path2.ilast].y)) {
                                if (test3d == 0 && path2.quad > 3) {
                                    continue;
                                }
                                result = ComparePaths(f1, f2, pathIndex1, pathIndex2, ref cline, usertest);
                                if (result != 0) {
                                    return result;
                                }
                            }
                        }
                    }
                }
            }
        }
        return 0;
    }
    /// <summary>
    /// Walks two monotone paths together along one sweep axis, pairing segments whose ranges on
    /// that axis overlap, and calls usertest for each pair whose boxes intersect, with cline.iline1
    /// and iline2 set to the vertex index where each segment starts. A path is not compared with
    /// itself within the same feature, and two paths of quads 4 or 5 go to CompareVerticalPaths.
    /// </summary>
    internal static int ComparePaths(SolriRo.SE_FEATURESPEC f1, SolriRo.SE_FEATURESPEC f2, int ip1, int ip2, ref SolriRo.SE_COMPLINE cline, SolriRo.usertestDelegate usertest) {
        int pos2, pos1, end2, end1;
        int step1 = 2;
        int step2 = 2;
        int offset2, offset1, swap, test, axis;
        SolriRo.SgCoordinateArrayAdapter coords2, coords1;
        SolriRo.SgSimpleIntLine line2, line1;
        line1 = default(SolriRo.SgSimpleIntLine);
        line2 = default(SolriRo.SgSimpleIntLine);
        if (object.ReferenceEquals(f1.feat, f2.feat) && ip1 == ip2) {
            return 0;
        }
        if (f1._paths[ip1].quad > 3 && f2._paths[ip2].quad > 3) {
            return CompareVerticalPaths(f1, f2, ip1, ip2, ref cline, usertest);
        }
        // The adapter addresses points as a flat list with x at 2*i and y at 2*i+1, so vertex
        // indexes are doubled.
        pos1 = f1._paths[ip1].ifirst << 1;
        end1 = f1._paths[ip1].ilast << 1;
        pos2 = f2._paths[ip2].ifirst << 1;
        end2 = f2._paths[ip2].ilast << 1;
        coords1 = new SolriRo.SgCoordinateArrayAdapter(f1.feat.pt);
        coords2 = new SolriRo.SgCoordinateArrayAdapter(f2.feat.pt);
        // Quads 0 and 2 are strictly monotone in x and 1 and 3 in y, so the parity picks the sweep
        // axis; a path1 of quad 4 or 5 takes the axis of path2.
        axis = f1._paths[ip1].quad >= 4 ? f2._paths[ip2].quad % 2 : f1._paths[ip1].quad % 2;
        // For the y axis every position moves to the odd slot.
        if (axis != 0) {
            pos1++;
            end1++;
            pos2++;
            end2++;
        }
        // offset turns a sweep position back into the x slot of the segment's lower-numbered
        // vertex: axis for forward walks, axis + 2 for reversed ones. Example: reversed with axis
        // 1 at pos 9, the y of vertex 4, the segment runs from vertex 3, and 9 - 3 = 6 is its x
        // slot.
        offset2 = axis;
        offset1 = offset2;
        // A path running toward smaller sweep values is walked from its far end with step -2, so
        // both walks move upward in the sweep coordinate.
        if (coords1.op_Subscript(pos1) > coords1.op_Subscript(end1)) {
            swap = end1;
            end1 = pos1;
            pos1 = swap;
            step1 = -2;
            offset1 += 2;
        }
        if (coords2.op_Subscript(pos2) > coords2.op_Subscript(end2)) {
            swap = end2;
            end2 = pos2;
            pos2 = swap;
            step2 = -2;
            offset2 += 2;
        }
        // The path that starts lower is advanced to the segment holding the other path's start
        // value.
        if (coords1.op_Subscript(pos1) < coords2.op_Subscript(pos2)) {
            while (pos1 != end1 && coords1.op_Subscript(pos1 + step1) < coords2.op_Subscript(pos2)) {
                pos1 += step1;
            }
        } else if (coords2.op_Subscript(pos2) < coords1.op_Subscript(pos1)) {
            while (pos2 != end2 && coords2.op_Subscript(pos2 + step2) < coords1.op_Subscript(pos1)) {
                pos2 += step2;
            }
        }
        // Each pass handles the current segment of each path and stops once either path is used up
        // or their sweep ranges no longer overlap.
        while (pos1 != end1 && pos2 != end2 && coords1.op_Subscript(pos1) <= coords2.op_Subscript(end2) && coords2.op_Subscript(pos2) <= coords1.op_Subscript(end1)) {
            cline.iline1 = pos1 - offset1;
            cline.iline2 = pos2 - offset2;
            line1.p1.x = coords1.op_Subscript(cline.iline1);
            line1.p1.y = coords1.op_Subscript(cline.iline1 + 1);
            line1.p2.x = coords1.op_Subscript(cline.iline1 + 2);
            line1.p2.y = coords1.op_Subscript(cline.iline1 + 3);
            line2.p1.x = coords2.op_Subscript(cline.iline2);
            line2.p1.y = coords2.op_Subscript(cline.iline2 + 1);
            line2.p2.x = coords2.op_Subscript(cline.iline2 + 2);
            line2.p2.y = coords2.op_Subscript(cline.iline2 + 3);
            // Halving turns the x slot into the vertex index reported to usertest.
            cline.iline1 = cline.iline1 >> 1;
            cline.iline2 = cline.iline2 >> 1;
            if (System.Math.Max(line1.p1.x, line1.p2.x) >= System.Math.Min(line2.p1.x, line2.p2.x) && System.Math.Min(line1.p1.x, line1.p2.x) <= System.Math.Max(line2.p1.x, line2.p2.x) && System.Math.Max(line1.p1.y, line1.p2.y) >= System.Math.Min(line2.p1.y, line2.p2.y) && System.Math.Min(line1.p1.y, line1.p2.y) <= System.Math.Max(line2.p1.y, line2.p2.y)) {
                test = usertest.Invoke(ref cline);
                if (test != 0) {
                    return test;
                }
            }
            // The walk advances the path whose next vertex comes first; on a tie path2 moves
            // unless its next vertex is its last, in which case path1 moves.
            if (coords1.op_Subscript(pos1 + step1) == coords2.op_Subscript(pos2 + step2)) {
                if (pos2 + step2 == end2) {
                    pos1 += step1;
                } else {
                    pos2 += step2;
                }
            } else if (coords1.op_Subscript(pos1 + step1) < coords2.op_Subscript(pos2 + step2)) {
                pos1 += step1;
            } else {
                pos2 += step2;
            }
        }
        return 0;
    }
    internal static int CompareVerticalPaths(SolriRo.SE_FEATURESPEC f1, SolriRo.SE_FEATURESPEC f2, int ip1, int ip2, ref SolriRo.SE_COMPLINE cline, SolriRo.usertestDelegate usertest) {
        int result = 0;
        return result;
    }
    /// <summary>
    /// Returns 1 when pt lies inside an odd number of shells whose box contains it and for which PointInShellSpec
    /// is nonzero. A hole therefore cancels the ring that holds it.
    /// </summary>
    internal static int PointInFeature(ref SolriRo.SgSimpleIntPoint pt, SolriRo.SE_FEATURESPEC fs) {
        int inside = 0;
        int lastShell = fs.ilastshell;
        for (int shellIndex = fs.ifirstshell; shellIndex < lastShell; shellIndex++) {
            ref SolriRo.SE_SHELL shell = ref fs._shells[shellIndex];
            // The shell window test rejects the point cheaply before PointInShellSpec is called.
            if (pt.x <= shell.win.maxx && pt.x >= shell.win.minx && pt.y <= shell.win.maxy && pt.y >= shell.win.miny && PointInShellSpec(ref pt, ref shell, fs, fs.feat.pt) != 0) {
                inside = 1 - inside;
            }
        }
        return inside;
    }
}
