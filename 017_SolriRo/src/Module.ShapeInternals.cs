/*
 * Provides shape vertex-array helpers for a geometry module. They locate and measure subparts
 * inside a part, count a part's points up to a (-1,0) separator, grow the point, Z and measure
 * arrays, and read and write status bits. For parts with over 1000 vertices, searches go through a
 * sorted array of point references. sh_compute_part_minmax_YX builds that array once per part
 * range and caches it on the shape's stored_sorts list until sh_clear_stored_sorts drops it.
 * SG_SH_Compute_HybridRelation splits line shapes into a line part and a point part with
 * SG_SH_Separate_lines, then calls SH_Compute_HybridMaskCode for each pairing; that method fills
 * the envelope and length caches before computing a mask. Status bit 0x0080 makes a subpart end at
 * the next vertex equal to its start instead of the last such vertex.
 */
using System;
using System.Collections.Generic;

using SolriRo;

internal partial class Module
{
    #region Methods and some approximate translations of some of the orginal C++ driver code

    /// <summary>
    /// Returns the vertex offset where subpart number subPartNum (counting from 1) starts within
    /// [partOffset, partEnd]. It returns -1 if that offset is at or past partEnd or if a subpart
    /// has no closing vertex. A subpart runs from its first vertex to a later vertex with the same
    /// x and y, and the next one begins right after it. Example with vertices A B C A D E D at
    /// 0..6, bit 0x0080 clear and subPartNum 2: the backward scan finds A at 3, so the call returns
    /// 4.
    /// </summary>
    internal static int sh_compute_number_of_subparts(SgShapeRecord shape, int partOffset, int partEnd, int subPartNum)
    {
        int end_is_after;
        int n;
        int subpart_num = 1;

        PointReference ext1, ext2;
        PointReference[] sort_array = null;
        int range_size = 0;

        // Above this many vertices the sorted lookup is tried first, the same limit
        // sh_compute_length_of_subpart uses for its sorted path.
        const int RANGE_TOO_BIG = 1000;

        ext1 = new PointReference();
        ext2 = new PointReference();

        n = partOffset;

        // If building the sorted array returns nonzero, n stays at partOffset with subpart_num 1,
        // and the linear loop below does all the work.
        if (partEnd - partOffset > RANGE_TOO_BIG)
        {
            if (sh_compute_part_minmax_YX(shape, partOffset, partEnd, ref sort_array, ref range_size) == 0)
            {
                for (;;)
                {
                    if (n >= partEnd)
                    {
                        break;
                    }
                    if (subpart_num == subPartNum)
                    {
                        if (n >= partEnd)
                            return -1;
                        else
                            return n;
                    }
                    end_is_after = partEnd;
                    ext1.Point = shape.pt[n];
                    ext1.PointPosition = n;

                    // On a hit, ext2 holds the closing vertex of the subpart starting at n. On a
                    // miss, the state is reset and the linear loop restarts from partOffset with
                    // subpart_num 0.
                    if (0 == sh_lookup_minmax_YX(shape, ref ext1, sort_array, range_size, ref ext2))
                    {
                        end_is_after = ext2.PointPosition;
                        if (end_is_after <= n)
                            return -1;
                        n = end_is_after + 1;
                        subpart_num++;
                    }
                    else
                    {
                        n = partOffset;
                        end_is_after = partEnd;
                        subpart_num = 0;
                        break;
                    }
                }
            }
        }

        // If the sorted loop stopped because n reached partEnd, this loop exits at once and -1
        // follows.
        while(true)
        {
            if (n >= partEnd)
            {
                break;
            }
            if (subpart_num == subPartNum)
            {
                break;
            }
            end_is_after = partEnd;
            // With 0x0080 set, scan forward for the first later vertex equal to the start; passing
            // partEnd means the subpart never closes.
            if ((shape.status_mask & 0x0080) != 0)
            {
                end_is_after = n + 1;
                while (true)
                {
                    if (end_is_after > partEnd || shape.pt[n].x == shape.pt[end_is_after].x && shape.pt[n].y == shape.pt[end_is_after].y)
                    {
                        break;
                    }
                    end_is_after++;
                }

                if (end_is_after > partEnd)
                    return -1;
            }
            else
            {
                // Otherwise scan backward from partEnd for the last vertex equal to the start. The
                // scan stops at n itself at the latest, and that case counts as no closing vertex.
                end_is_after = partEnd;
                while (true)
                {
                    if (shape.pt[n].x == shape.pt[end_is_after].x && shape.pt[n].y == shape.pt[end_is_after].y)
                    {
                        break;
                    }
                    end_is_after--;
                }
                if (end_is_after <= n)
                    return -1;
            }
            n = end_is_after + 1;
            subpart_num++;
        }

        // An n equal to partEnd is also rejected, so a subpart never starts on the part's last
        // vertex.
        if (n >= partEnd)
            return -1;
        else
            return n;
    }

    /// <summary>
    /// Computes the range of vertices in a shape subpart.  
    /// </summary>
    internal static int sh_compute_length_of_subpart(SgShapeRecord shape, int subPartOffset, int partEnd, PointReference[] sort_array, int range_size)
    {
        int end_is_after;
        PointReference offset;

        offset = new PointReference();

        // Returns the vertex count from subPartOffset to its closing vertex inclusive, 0 when
        // there is none, or -2000 when the sorted search misses. Example: start 4 closing at 9
        // gives 9 - 4 + 1 = 6. The sorted path is taken only for spans over 1000 and when
        // sort_array was built for this part.
        if (sort_array != null && partEnd - subPartOffset > 1000)
        {
            int offset_pos;
            offset_pos = subPartOffset;

            offset.Point = shape.pt[offset_pos];
            offset.PointPosition = offset_pos;

            // Only the first range_size entries are searched, so the array may be longer than the
            // part.
            end_is_after = System.Array.BinarySearch<PointReference>(sort_array, 0, range_size, offset, new POINT_REF_Sorter());
            if (end_is_after >= 0)
            {
                // With 0x0080 set, the entry after the match is taken; if the match is the last
                // entry, the length is 0.
                if ((shape.status_mask & 0x0080) != 0)
                {
                    end_is_after++;
                    if (end_is_after >= range_size)
                        return 0;
                }
                else
                {
                    // Otherwise advance over every entry POINT_REF_Searcher reports as equal to
                    // the key, then step back to the last of them.
                    int range_top;
                    POINT_REF_Searcher comp;
                    range_top = range_size;
                    comp = new POINT_REF_Searcher();

                    while (true)
                    {
                        if (end_is_after >= range_top || comp.Compare(offset, sort_array[end_is_after]) != 0)
                        {
                            break;
                        }
                        end_is_after++;
                    }

                    end_is_after--;
                }
            }
            else
                return -2000;

            // PointPosition maps the sorted entry back to a vertex index; a closing index not
            // after the start means no subpart.
            end_is_after = sort_array[end_is_after].PointPosition;
            if (end_is_after <= offset_pos)
                return 0;
        }
        else if ((shape.status_mask & 0x0080) != 0)
        {
            // Forward scan for the first later equal vertex, bounded by partEnd inclusive.
            end_is_after = subPartOffset + 1;
            while (true)
            {
                if (end_is_after > partEnd || shape.pt[subPartOffset].x == shape.pt[end_is_after].x && shape.pt[subPartOffset].y == shape.pt[end_is_after].y)
                {
                    break;
                }
                end_is_after++;
            }

            if (end_is_after > partEnd)
                return 0;
        }
        else
        {
            // Backward scan from partEnd; it ends at subPartOffset itself at the latest, which
            // yields 0.
            end_is_after = partEnd;
            while (true)
            {
                if (shape.pt[subPartOffset].x == shape.pt[end_is_after].x && shape.pt[subPartOffset].y == shape.pt[end_is_after].y)
                {
                    break;
                }
                end_is_after--;
            }

            if (end_is_after <= subPartOffset)
                return 0;
        }

        return end_is_after - subPartOffset + 1;
    }

    /// <summary>
    /// Returns the vertex count of the part starting at partOffset. For a point entity this is 1 if
    /// the offset is in range, and entity 0 gives 0. Otherwise it counts up to the next (-1,0)
    /// separator or numofpts. Example: P0 P1 P2 (-1,0) P4 gives 3 for offset 0 and 1 for offset 4.
    /// </summary>
    internal static int sh_compute_closed_part_num_of_points(SgShapeRecord shape, int partOffset)
    {
        int length;

        length = 0;
        if ((shape.entity & (int)SgsEntityType.ENTITY_POINT) != 0)
        {
            if (partOffset < shape.numofpts && partOffset >= 0)
                length = 1;
        }
        else if (0 != shape.entity)
        {
            int length_index;
            length_index = partOffset;
            while (true)
            {
                if (length_index >= shape.numofpts || shape.pt[length_index].x == -1L && shape.pt[length_index].y == 0L)
                {
                    break;
                }
                length_index++;
            }

            length = length_index - partOffset;
        }

        return length;
    }

    /// <summary>
    /// Makes pt, and zpt and mval when present or requested by a 1 flag, hold at least numPoints
    /// entries. Growth goes to max(numPoints, alloc_size + 50): alloc_size 100 with 120 points
    /// gives 150, and with 300 points gives 300. The method always returns 0.
    /// </summary>
    internal static int sh_alloc_shape_internals(SgShapeRecord shape, int numPoints, int allocZeds, int allocMeasures)
    {
        int alloc_size;
        int forced_realloc = 0;

        // A record with alloc_size 0 always takes this branch, so it gets at least 50 slots even
        // for a small numPoints.
        if (numPoints > shape.alloc_size || 0 == shape.alloc_size)
        {
            if (numPoints > shape.alloc_size + 50)
                alloc_size = numPoints;
            else
                alloc_size = shape.alloc_size + 50;
        }
        else
            alloc_size = shape.alloc_size;

        if (null == shape.pt)
        {
            shape.pt = new SgSimpleIntPoint[alloc_size];
            forced_realloc = 1;
        }
        else if (numPoints > shape.alloc_size)
        {
            sh_array_resize(ref shape.pt, alloc_size);
            forced_realloc = 1;
        }

        // Z and M arrays go through the long[] overload of sh_array_resize, which keeps their
        // leading values.
        if (null != shape.zpt && numPoints > shape.alloc_size)
        {
            sh_array_resize(ref shape.zpt, alloc_size);
        }
        else if (null == shape.zpt && 1 == allocZeds)
        {
            shape.zpt = new long[alloc_size];
            forced_realloc = 1;
        }

        if (null != shape.mval && numPoints > shape.alloc_size)
        {
            sh_array_resize(ref shape.mval, alloc_size);
        }
        else if (null == shape.mval && 1 == allocMeasures)
        {
            shape.mval = new long[alloc_size];
        }

        // alloc_size changes only when pt was created or resized or zpt was newly created. The
        // comparisons above all use the old alloc_size, so this update comes last.
        if (1 == forced_realloc)
            shape.alloc_size = alloc_size;

        return 0;
    }

    internal static void SG_SH_Set_coord_copy_flag(SgShapeRecord shape, int setFlag)
    {
        // Bit 8; SH_Compute_HybridMaskCode sets it once the envelope has been computed.
        mask_action(8, setFlag, ref shape.status_mask);
    }

    internal static void SG_SH_Set_coord_anchor_flag(SgShapeRecord shape, int setFlag)
    {
        mask_action(16, setFlag, ref shape.status_mask);
    }

    internal static void SG_SH_Set_coord_cache_flag(SgShapeRecord shape, int setFlag)
    {
        // Bit 32; SH_Compute_HybridMaskCode sets it once len has been computed.
        mask_action(32, setFlag, ref shape.status_mask);
    }

    internal static void SG_SH_Set_computed_flags(SgShapeRecord shape, int setFlag)
    {
        // 56 is 8 | 16 | 32, so the copy, anchor and cache bits are set or cleared together.
        mask_action(56, setFlag, ref shape.status_mask);
    }

    internal static int SG_SH_Get_coord_copy_flag(SgShapeRecord shape)
    {
        return ((shape.status_mask & 8) == 0)?0:1;
    }

    internal static int SG_SH_Get_coord_anchor_flag(SgShapeRecord shape)
    {
        return ((shape.status_mask & 16) == 0)?0:1;
    }

    internal static int SG_SH_Get_coord_cache_flag(SgShapeRecord shape)
    {
        return ((shape.status_mask & 32) == 0)?0:1;
    }

    /// <summary>
    /// Bit 1 is reported only when pt is non-null and numofpts is nonzero; an empty shape reads as
    /// 0 whatever the bit holds.
    /// </summary>
    internal static int SG_SH_Get_coord_flag(SgShapeRecord shape)
    {
        int result_of_mask;
        if (shape.pt == null)
        {
            result_of_mask = 0;
        }
        else
        {
            if (shape.numofpts == 0)
            {
                result_of_mask = 0;
            }
            else
            {
                result_of_mask = ((shape.status_mask & 1) == 0)?0:1;
            }
        }

        return result_of_mask;
    }

    internal static void SG_SH_Set_coord_flag(SgShapeRecord shape, int setFlag)
    {
        mask_action(1, setFlag, ref shape.status_mask);
    }

    internal static void SG_SH_Set_envelope_flag(SgShapeRecord shape, int setFlag)
    {
        mask_action(256, setFlag, ref shape.status_mask);
    }

    /// <summary>
    /// Only the cached sorted arrays are dropped; no status bit is touched.
    /// </summary>
    internal static void SG_SH_Renew_computed_flags(SgShapeRecord shape)
    {
        sh_clear_stored_sorts(shape);
    }

    /// <summary>
    /// Splits a line shape into a line copy and a multipart point shape. Each part whose vertices
    /// all share the part's first x and y gives one point, and in the copy its vertices become
    /// (-1,0) separators. The points are then sorted and duplicates removed. A failing helper's
    /// code is returned before the outputs are set.
    /// </summary>
    internal static int SG_SH_Separate_lines(SgShapeRecord line3D, ref SgShapeRecord rHybridLine, ref SgShapeRecord rHybridPoints)
    {
        int nshapes = 0;
        int nHybridPointShapeLength, nHybridLineShapeLength;

        SgShapeRecord line;   // der Linienanteil vom shape
        SgShapeRecord points; // der Punktanteil dazu
        int isNurPunkt;
        int L, i, j;
        int nEnd;

        int tmp;
        if (0 != (tmp = SG_Compute_number_of_parts(line3D, out nHybridPointShapeLength, out nHybridLineShapeLength)))
            return tmp;

        // Speicher für line
        if (0 != (tmp = SG_SH_Initialize_shape(line3D.coord_ref, out line)))
            return tmp;

        // Speicher für points
        if (0 != (tmp = SG_SH_Initialize_shape(line3D.coord_ref, out points)))
            return tmp;

        if (0 != (tmp = SG_SH_Alloc_shape_coords(line, line3D.numofpts, 0, 0)))
            return tmp;
        if (0 != (tmp = SG_SH_Alloc_shape_coords(points, nHybridPointShapeLength, 0, 0)))
            return tmp;

        // Later steps overwrite vertices in line, so line3D itself is left unchanged.
        Array.Copy(line3D.pt, line.pt, line3D.numofpts);
        line.entity = line3D.entity;
        line.numofpts = line3D.numofpts;

        // am Anfang wird davon ausgegangen, dass es sich nur um einen Punkt handelt
        isNurPunkt = 1;

        L = 0;
        j = 0;
        nEnd = L + line.numofpts;
        // L is the first vertex of the current part. isNurPunkt stays 1 while every vertex seen so
        // far equals pt[L].
        for (i = L + 1; i < nEnd; i++)
        {
            if(line.pt[i].x == -1L && line.pt[i].y == 0L) // MULTIPOINT in NULLlichkeit
            {
                if(1 == isNurPunkt)
                {
                    points.pt[ nshapes++] = line.pt[L];
                    // Overwriting starts at max(L, 1), so for the first part vertex 0 stays and
                    // only the later vertices turn into separators.
                    for (j = (int)Math.Max(L, 1); j < i; j++)
                    {
                        line.pt[j].x = -1L;
                        line.pt[j].y = 0L;
                    }
                }
                isNurPunkt = 1;
                // The extra increment makes the vertex after the separator the new part start L,
                // so the loop does not compare it with itself.
                i++;
                L = i;
            }
            else if(1 == isNurPunkt)
            {
                if((line.pt[i].x != line.pt[L].x) || (line.pt[i].y != line.pt[L].y))
                {
                    isNurPunkt = 0;
                }
            }
        }

        // The last part has no trailing separator, so it is checked here with i equal to nEnd.
        if(1 == isNurPunkt)
        {
            points.pt[ nshapes++] = line.pt[L];
            for (j = (int)Math.Max(L, 1); j < i; j++)
            {
                line.pt[j].x = -1L;
                line.pt[j].y = 0L;
            }
        }

        points.entity = (int)SgsEntityType.ENTITY_MULTIPART | (int)SgsEntityType.ENTITY_POINT;
        points.numofpts = nshapes;

        SgShapeRecord sh_line;  // die Vertexe, die in der Linie verwendet wurden
        SgShapeRecord newShLine;

        SG_SH_Initialize_shape(line3D.coord_ref, out sh_line);
        SG_SH_Initialize_shape(line3D.coord_ref, out newShLine);
        SG_SH_Clone_shape(line, sh_line);

        // Sorting brings equal points next to each other. The compaction keeps i at the last
        // distinct point, so a sorted run P P Q leaves P Q and numofpts 2.
        if(nshapes>1)
        {
            // die Punkte werden sortiert und doppelte Punkte entfernt
            IComparer<SgSimpleIntPoint> comp2 = new SgSimpleIntPoint_Sorter();
            Array.Sort<SgSimpleIntPoint>(points.pt, 0, nshapes, comp2);

            i = 0;
            for (j = 1; j < points.numofpts; j++)
            {
                if(points.pt[j].x != points.pt[i].x || points.pt[j].y != points.pt[i].y)
                {
                    i++;
                    if(i < j)
                    {
                        points.pt[i] = points.pt[j];
                    }
                }
            }
            points.numofpts = i+1;
        }


        // rHybridLine receives sh_line, the copy of the line part.
        rHybridLine = sh_line;
        rHybridPoints = points;

        return 0;

    }

    // refinement function
    internal static int SG_SH_Compute_HybridRelation(SgShapeRecord shape1, SgShapeRecord shape2, SgsHybridRelation pHRel)
    {
        SgShapeRecord line1 = null, points1 = null;
        SgShapeRecord line2 = null, points2 = null;

        SgShapeCombinationType comptype = default(SgShapeCombinationType);

        int lLR, lPR, lLL, lPL;
        lLR = lPR = lLL = lPL = 0;

        // Pairs are classified by the low byte of each entity, with LINE and POLYLINE treated
        // alike.
        SG_Compute_combination_type(shape1.entity, shape2.entity, ref comptype);

        switch (comptype)
        {
            case SgShapeCombinationType.eSgPointPoint:
            case SgShapeCombinationType.eSgPointArea:
            case SgShapeCombinationType.eSgAreaPoint:
            case SgShapeCombinationType.eSgAreaArea:
                // A pair with no line side gets no hybrid relation.
                return (int)SmallgeomError.SG_SMALLGEOM_INVALID_INPUT_ENTITY;

            // shape1 ist Punkt, shape2 Linie
            case SgShapeCombinationType.eSgPointLine:

                pHRel.mask[5] = 0;
                pHRel.mask[1] = 0;

                SG_SH_Separate_lines(shape2, ref line2, ref points2);

                    if (line2.numofpts > 1)
                        lLL = SH_Compute_HybridMaskCode(shape1, line2, pHRel.sectdims[1], ref pHRel.mask[1]);

                    if (points2.numofpts > 0)
                        lPL = SH_Compute_HybridMaskCode(shape1, points2, pHRel.sectdims[5], ref pHRel.mask[5]);

                break;
            // shape1 ist Linie, shape2 ist Punkt
            case SgShapeCombinationType.eSgLinePoint:

                pHRel.mask[5] = 0;
                pHRel.mask[2] = 0;

                SG_SH_Separate_lines(shape1, ref line1, ref points1);

                    if (line1.numofpts > 1)
                        lLL = SH_Compute_HybridMaskCode(line1, shape2, pHRel.sectdims[2], ref pHRel.mask[2]);

                    if (points1.numofpts > 0)
                        lPL = SH_Compute_HybridMaskCode(points1, shape2, pHRel.sectdims[5], ref pHRel.mask[5]);

            break;

            // shape1 und shape2 sind Linien
            case SgShapeCombinationType.eSgLineLine:

                pHRel.mask[5] = 0;
                pHRel.mask[1] = 0;
                pHRel.mask[2] = 0;
                pHRel.mask[0] = 0;

                SG_SH_Separate_lines(shape1, ref line1, ref points1);
                SG_SH_Separate_lines(shape2, ref line2, ref points2);

                    if(line1.numofpts > 1 && line2.numofpts > 1)
                        lLL = SH_Compute_HybridMaskCode(line1, line2, pHRel.sectdims[0], ref pHRel.mask[0]);

                    if (points1.numofpts > 0 && line2.numofpts > 1)
                        lPL = SH_Compute_HybridMaskCode(points1, line2, pHRel.sectdims[1], ref pHRel.mask[1]);

                    if(line1.numofpts > 1 && points2.numofpts > 0)
                        lLR = SH_Compute_HybridMaskCode(line1, points2, pHRel.sectdims[2], ref pHRel.mask[2]);

                    if(points1.numofpts > 0 && points2.numofpts > 0)
                        lPR = SH_Compute_HybridMaskCode(points1, points2, pHRel.sectdims[5], ref pHRel.mask[5]);

                break;

            // shape1 ist Linie, shape2 ist Polygon
            case SgShapeCombinationType.eSgLineArea:

                pHRel.mask[3] = 0;
                pHRel.mask[6] = 0;

                SG_SH_Separate_lines(shape1, ref line1, ref points1);

                    if (line1.numofpts > 1)
                        lLL = SH_Compute_HybridMaskCode(line1, shape2, pHRel.sectdims[6], ref pHRel.mask[6]);

                    if (points1.numofpts > 0)
                        lPL = SH_Compute_HybridMaskCode(points1, shape2, pHRel.sectdims[3], ref pHRel.mask[3]);

                break;

            // shape1 ist Polygon, shape2 ist Linie
            case SgShapeCombinationType.eSgAreaLine:

                pHRel.mask[4] = 0;
                pHRel.mask[7] = 0;

                SG_SH_Separate_lines(shape2, ref line2, ref points2);

                    if (line2.numofpts > 1)
                        lLL = SH_Compute_HybridMaskCode(shape1, line2, pHRel.sectdims[7], ref pHRel.mask[7]);

                    if (points2.numofpts > 0)
                        lPL = SH_Compute_HybridMaskCode(shape1, points2, pHRel.sectdims[4], ref pHRel.mask[4]);

                break;
        }

        // The first nonzero code wins, in the order lLL, lPL, lLR, lPR; lLR and lPR are only set
        // in the line-line case.
        if (lLL != 0)
            return lLL;

        if (lPL != 0)
            return lPL;

        if (lLR != 0)
            return lLR;

        if (lPR != 0)
            return lPR;

        return 0;
    }

    /// <summary>
    /// Computes one relation mask into refMask. refMask is 0 unless SH_Compute_HybridMask returns 0
    /// or NOT_PROCESSABLE; in both cases maskEx is stored and 0 is returned. Input checks return
    /// their own error codes before any cache is filled.
    /// </summary>
    internal static int SH_Compute_HybridMaskCode(SgShapeRecord shape1, SgShapeRecord shape2, int [,] sectdims, ref int refMask)
    {
        uint maskEx = 0;
        SE_FEATURESPEC feat = new SE_FEATURESPEC();

        // A 0 result from SG_cmp_shs_CRefs is treated as differing coordinate references.
        if (0 == SG_cmp_shs_CRefs(shape1.coord_ref, shape2.coord_ref))
        {
        
	        return (int)SmallgeomError.SG_SMALLGEOM_INVALID_INPUT_COORDREFS;
        }

        // allowed are points, lines and polygons
        switch(shape1.entity & 255)
        {
            case (int)SgsEntityType.ENTITY_POINT:
            case (int)SgsEntityType.ENTITY_LINE:
            case (int)SgsEntityType.ENTITY_POLYLINE:
            case (int)SgsEntityType.ENTITY_POLYGON:
                break;
            default:
		        return (int)SmallgeomError.SG_SMALLGEOM_INVALID_PARAMETERS;
        }

        // allowed are points, lines and polygons
        switch (shape2.entity & 255)
        {
            case (int)SgsEntityType.ENTITY_POINT:
            case (int)SgsEntityType.ENTITY_LINE:
            case (int)SgsEntityType.ENTITY_POLYLINE:
            case (int)SgsEntityType.ENTITY_POLYGON:
                break;
            default:
		        return (int)SmallgeomError.SG_SMALLGEOM_INVALID_PARAMETERS;
        }

        if(shape1.pt == null || shape2.pt == null)
        {
	        return (int)SmallgeomError.SG_SMALLGEOM_EMPTY_SHAPE;
        }

        // compute envelope
        if(SG_SH_Get_coord_copy_flag(shape1) == 0)
        {
            int result;
	        if(0 == (result=SG_SH_Compute_envelope(shape1)))
	        {
		        SG_SH_Set_coord_copy_flag(shape1,1);
	        }
	        else
	        {
                return result;
	        }
        }

        if(SG_SH_Get_coord_copy_flag(shape2) == 0)
            {
                int result;
                result = SG_SH_Compute_envelope(shape2);
                if (0 == result)
                {
		            SG_SH_Set_coord_copy_flag(shape2, 1);
	            }
	            else
	            {
		            return result;
	            }
            }


        // compute length if length is undefind
        if(((shape1.entity & (int)SgsEntityType.ENTITY_POINT) == 0) && SG_SH_Get_coord_cache_flag(shape1) == 0)
        {
	        shape1.len = SH_Compute_Length2(shape1);

	        SG_SH_Set_coord_cache_flag(shape1,1);
        }

        // compute length if length is undefind
        if(((shape2.entity & (int)SgsEntityType.ENTITY_POINT) == 0) && SG_SH_Get_coord_cache_flag(shape2) == 0)
        {
	        shape2.len = SH_Compute_Length2(shape2);

	        SG_SH_Set_coord_cache_flag(shape2, 1);
        }

        feat.feat = shape1;

        refMask = 0;
        int hresult;
        hresult = SH_Compute_HybridMask(feat, shape2, 6, ref maskEx, sectdims, 1);
        // NOT_PROCESSABLE counts as success here, and the mask it produced is still returned.
        if (hresult == 0 || hresult == (int)SmallgeomError.SG_SMALLGEOM_NOT_PROCESSABLE)
        {
            refMask = (int)maskEx;
            hresult = 0;
        }

        return hresult;
    }

    /// <summary>
    /// Appends srcShape to tgtShape as a further part and marks the target as multipart. An entity
    /// 0 source is a no-op returning 0. A non-empty target must have the same entity low byte, and
    /// both shapes must pass the coordinate reference check.
    /// </summary>
    internal static int SG_SH_Encapsulate_to(SgShapeRecord srcShape, SgShapeRecord tgtShape)
    {
        int tgtpts, additional_zs, additional_ms;
        additional_zs = additional_ms = 0;

        if(0 == SG_cmp_shs_CRefs(srcShape.coord_ref, tgtShape.coord_ref))
        {
	        return (int)SmallgeomError.SG_SMALLGEOM_INVALID_INPUT_COORDREFS;
        }
        if(0==srcShape.entity)
        {
	        return 0;
        }
        else if(tgtShape.numofpts>0)
        {
	        if ((srcShape.entity & 255) != (tgtShape.entity & 255))
		        return (int)SmallgeomError.SG_SMALLGEOM_INVALID_INPUT_ENTITY;
        }

        if(null != srcShape.zpt)
        {
	        additional_zs=1;
        }

        if(null != srcShape.mval)
        {
	        additional_ms=1;
        }

        int errcode;
        // Twice (target + source + 1) points are requested, leaving room for the separator: 10 and
        // 5 points request 32.
        if(0 != (errcode = sh_alloc_shape_internals(tgtShape, (tgtShape.numofpts+srcShape.numofpts+1)*2 , additional_zs, additional_ms)))
        {
	        return errcode;
        }

        if(0 == tgtShape.numofpts)
        {
	        tgtpts = 0;
        }
        else
        {
	        // spatialrelation polyline needs an dividing point between parts
	        if((tgtShape.entity & (int)SgsEntityType.ENTITY_POINT) == 0)
	        {
		        tgtShape.pt[tgtShape.numofpts].x = -1L;
		        tgtShape.pt[tgtShape.numofpts].y = 0L;
		        tgtShape.numofpts++;
	        }
	        tgtpts=tgtShape.numofpts;
        }
        Array.Copy(srcShape.pt, 0, tgtShape.pt, tgtpts, srcShape.numofpts);

        if( 1 == additional_zs)
        {
	        Array.Copy(srcShape.zpt, 0, tgtShape.zpt, tgtpts, srcShape.numofpts);
        }
        else
        {
            // Without source Z values, an existing target Z array gets zeros over the appended
            // range; measures get -1 instead below.
            if (null != tgtShape.zpt)
            {
                Array.Clear(tgtShape.zpt, tgtpts, srcShape.numofpts);
            }
        }

        if(1 ==  additional_ms)
        {
	        Array.Copy(srcShape.mval, 0, tgtShape.mval, tgtpts, srcShape.numofpts);
        }
        else
        {
            if (null != tgtShape.mval)
	        for(errcode=0;errcode < srcShape.numofpts; errcode++)
	        {
		        tgtShape.mval[tgtpts+errcode] = -1L;
	        }
        }

        // An empty target takes the source entity before ENTITY_MULTIPART is added.
        if(0 == tgtShape.numofpts)
	        tgtShape.entity = srcShape.entity;

        tgtShape.numofpts = tgtShape.numofpts + srcShape.numofpts;
        tgtShape.entity = tgtShape.entity | (int)SgsEntityType.ENTITY_MULTIPART;

        // Clearing bits 8, 16 and 32 makes SH_Compute_HybridMaskCode recompute the envelope and
        // length on next use.
        SG_SH_Set_computed_flags(tgtShape, 0);

        return 0;
    }

    

    /// <summary>
    /// Maps the low bytes of two entities to a combination and returns 0. Any other entity type
    /// returns NOT_PROCESSABLE and leaves rCompType unchanged.
    /// </summary>
    internal static int SG_Compute_combination_type(int entity1, int entity2, ref SgShapeCombinationType rCompType)
    {
        switch(entity1 & 255)
        {
        case (int)SgsEntityType.ENTITY_POINT:
            switch(entity2 & 255)
            {
            case (int)SgsEntityType.ENTITY_POINT:
                {
                    rCompType = SgShapeCombinationType.eSgPointPoint;
                    return 0;
                }
            case (int)SgsEntityType.ENTITY_LINE:
            case (int)SgsEntityType.ENTITY_POLYLINE:
                {
                    rCompType = SgShapeCombinationType.eSgPointLine;
                    return 0;
                }
            case (int)SgsEntityType.ENTITY_POLYGON:
                {
                    rCompType = SgShapeCombinationType.eSgPointArea;
                    return 0;
                }
            default:
                return (int)SmallgeomError.SG_SMALLGEOM_NOT_PROCESSABLE;
            }

        case (int)SgsEntityType.ENTITY_LINE:
        case (int)SgsEntityType.ENTITY_POLYLINE:
            switch(entity2 & 255)
            {
            case (int)SgsEntityType.ENTITY_POINT:
                {
                    rCompType = SgShapeCombinationType.eSgLinePoint;
                    return 0;
                }
            case (int)SgsEntityType.ENTITY_LINE:
            case (int)SgsEntityType.ENTITY_POLYLINE:
                {
                    rCompType = SgShapeCombinationType.eSgLineLine;
                    return 0;
                }
            case (int)SgsEntityType.ENTITY_POLYGON:
                {
                    rCompType = SgShapeCombinationType.eSgLineArea;
                    return 0;
                }
            default:
                return (int)SmallgeomError.SG_SMALLGEOM_NOT_PROCESSABLE;
            }

        case (int)SgsEntityType.ENTITY_POLYGON:
            switch(entity2 & 255)
            {
            case (int)SgsEntityType.ENTITY_POINT:
                {
                    rCompType = SgShapeCombinationType.eSgAreaPoint;
                    return 0;
                }
            case (int)SgsEntityType.ENTITY_LINE:
            case (int)SgsEntityType.ENTITY_POLYLINE:
                {
                    rCompType = SgShapeCombinationType.eSgAreaLine;
                    return 0;
                }
            case (int)SgsEntityType.ENTITY_POLYGON:
                {
                    rCompType = SgShapeCombinationType.eSgAreaArea;
                    return 0;
                }
            default:
                return (int)SmallgeomError.SG_SMALLGEOM_NOT_PROCESSABLE;
            }

        default:
            return (int)SmallgeomError.SG_SMALLGEOM_NOT_PROCESSABLE;
        }
    }

    /// <summary>
    /// Sets the bitMask bits when setFlag is nonzero and clears them when it is 0. Example: 8 XOR
    /// 0xFFFF is 0xFFF7, so the AND clears only the bit of value 8.
    /// </summary>
    internal static void mask_action(short bitMask, int setFlag, ref short mask)
    {
        if (0 == setFlag)
        {
            mask = (short)(mask & (bitMask ^ 0xFFFF));
            return;
        }
        mask = (short)(mask | bitMask);
    }



    /// <summary>
    /// Builds the references for vertices partStart..partEnd inclusive, sorted by POINT_REF_Sorter,
    /// and caches them on shape.stored_sorts keyed by start and end. It always returns 0. Example:
    /// partStart 10 and partEnd 2010 give rangeSize 2001.
    /// </summary>
    internal static int sh_compute_part_minmax_YX(SgShapeRecord shape, int partStart, int partEnd, ref PointReference[] sortArray, ref int rangeSize)
    {
        SgSortStore store;

        int k, j;

        int currentRangeSize;

        currentRangeSize = rangeSize;
        if (currentRangeSize == 0 && (sortArray == null))
        {
            rangeSize = partEnd - partStart + 1;
            sortArray = new PointReference[rangeSize];
        }
        else
        {
            rangeSize = partEnd - partStart + 1;
            if (currentRangeSize != rangeSize)
            {
                sh_array_resize(ref sortArray, rangeSize);
            }
        }

        store = shape.stored_sorts;

        // A cached entry with the same bounds is handed back as sortArray. rangeSize already
        // matches because it comes from the same bounds.
        while (store != null)
        {
            if (store.partStart == partStart && store.partEnd == partEnd)
            {
                sortArray = store.sortArray;
                return 0;
            }
            store = store.next;
        }

        k = 0;
        // PointPosition keeps each vertex index so lookups can map a sorted entry back to the
        // vertex array.
        for (j = partStart; j <= partEnd; j++)
        {
	        sortArray[k].Point = shape.pt[j];
	        sortArray[k].PointPosition = j;
            k++;
        }

        if (rangeSize > 0)
        {
            IComparer<PointReference> comp = new POINT_REF_Sorter();
            Array.Sort<PointReference>(sortArray, comp);
        }

        // sortArray in der Struktur SgSortStore hinein sortieren
        store = new SgSortStore();

        store.sortArray = sortArray;
        store.partStart = partStart;
        store.partEnd = partEnd;
        store.rangeSize = rangeSize;
        store.next = shape.stored_sorts;
        shape.stored_sorts = store;

        return 0;
    }

    internal static void sh_clear_stored_sorts(SgShapeRecord shape)
    {
        // With the list empty, sh_compute_part_minmax_YX rebuilds each sorted array on its next
        // call.
        shape.stored_sorts = null;
    }

    // taking an arbitraty point, lookup for the part vertex range.
    // if (shape.status_mask & 0x0080) != 0 the part is not closed and the
    // element after the key is returned
    internal static int sh_lookup_minmax_YX(SgShapeRecord shape, ref PointReference key, PointReference[] sort_array, int range_size, ref PointReference match_pos)
    {
        // Returns 0 with the chosen entry in match_pos, or -2000 when the key is not found or,
        // with 0x0080, the match is the last entry. The whole array is searched, unlike
        // sh_compute_length_of_subpart, which limits itself to range_size.
        int result_pos;
        POINT_REF_Searcher comp;
        POINT_REF_Sorter comp2 = new POINT_REF_Sorter();

        result_pos = Array.BinarySearch<PointReference>(sort_array, key, comp2);
        if (result_pos >= 0)
        {
            // With 0x0080 set, the entry after the match is returned, as the comment above says.
            // If the match is the last entry, the lookup fails.
            if ((shape.status_mask & 0x0080) != 0)
            {
                result_pos++;
                if (result_pos >= sort_array.Length)
                    return -2000;
            }
            else
            {
                // Advance over the entries POINT_REF_Searcher treats as equal to the key, then
                // step back to the last of them.
                comp = new POINT_REF_Searcher();
                while (true)
                {
                    if (result_pos >= sort_array.Length || comp.Compare(key, sort_array[result_pos]) != 0)
                    {
                        break;
                    }
                    result_pos++;
                }
                result_pos--;
            }
        }
        else
            return -2000;

        match_pos = sort_array[result_pos];
        return 0;
    }

    internal static void sh_array_resize(ref long[] a, int newSize)
    {
        // On WinCE a new array is filled by hand; elsewhere Array.Resize is used. Both keep the
        // first min(old, new) entries and replace the reference held in a.
        if( Environment.OSVersion.Platform == PlatformID.WinCE)
        {
            long[] tmpa;
            tmpa = new long[newSize];
            Array.Copy(a, tmpa, Math.Min(newSize, a.Length));
            a = tmpa;
        }
        else
            av_array_resize(ref a, newSize);
    }

    internal static void sh_array_resize(ref PointReference[] a, int newSize)
    {
        // Same approach as the long[] overload, for the sorted point-reference arrays.
        if( Environment.OSVersion.Platform == PlatformID.WinCE)
        {
            PointReference[] tmpa;
            tmpa = new PointReference[newSize];
            Array.Copy(a, tmpa, Math.Min(newSize, a.Length));
            a = tmpa;
        }
        else
            av_array_resize(ref a, newSize);
    }

    internal static void av_array_resize(ref long[] a, int newSize)
    {
        // Array.Resize allocates a new array of the new size and copies the leading elements into
        // it.
        Array.Resize<long>(ref a, newSize);
    }

    internal static void av_array_resize(ref PointReference[] a, int newSize)
    {
        Array.Resize<PointReference>(ref a, newSize);
    }

    #endregion

}
