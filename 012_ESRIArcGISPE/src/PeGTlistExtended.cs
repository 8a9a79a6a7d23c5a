namespace ESRI.ArcGIS.PE
{

using System;
using System.Collections.Generic;
using ESRI.ArcGIS.PE.DB;


/// <summary>
/// Lists, ranks and applies chains of one or two geographic transformations between two coordinate
/// systems, optionally restricted to a data extent.
/// </summary>
public class PeGTlistExtended
{

    /// <summary>
    /// Option bits for getGTlist. They are tested with bitwise AND, so they may be combined.
    /// </summary>
    public const int PE_GTLIST_OPTS_NONE = 0;
    public const int PE_GTLIST_OPTS_USABLE = 1;
    public const int PE_GTLIST_OPTS_PARTIAL = 2;
    public const int PE_GTLIST_OPTS_FULLGRID = 4;
    public const int PE_GTLIST_OPTS_UNKONTOP = 8;
    /// <summary>
    /// Equals USABLE | PARTIAL | FULLGRID | UNKONTOP (1+2+4+8). addToGTVector masks a record's
    /// header status with it and skips records that have none of these bits set.
    /// </summary>
    public const int PE_GTLIST_OPTS_COMMON = 15;



    /* ******************************************
    * Construct PeGT structure from geogtran
    * ***************************************** */
    static void addGTtoList(List<PeGT> vector, PeFactoryObjGeogtran obj, PeGCSExtent user_ext, int code, int options)
    {
        PeGeogtran objGeogtran = null;
        PeMetadata metadata = null;
        PeGCSExtent extent = null;
        PeGCSExtent[] extents = new PeGCSExtent[2] { new PeGCSExtent(), new PeGCSExtent() };
        double accuracy = 0.0;
        int intersect = 0;

        // Codes of zero or less get no metadata. The transformation then has no extent and an
        // accuracy of 0.
        if (code > 0) metadata = PeFactory.metadata(PeDefs.PE_TYPE_GEOGTRAN, code);
        if (metadata != null)
        {
            extent = metadata.getGCSExtent();
            accuracy = metadata.getAccuracy();
        }
        if (user_ext != null)
        {
            // The intersect result is read as a mode. 0 means no overlap and drops the candidate,
            // 2 and 3 mean partial overlap, and 4 is the top mode. When the data extent is null,
            // mode 1 is used instead.
            intersect = PeGCSExtent.gcs_extent_intersect(user_ext, extent, extents);
            // With PARTIAL set, transformations that only partly cover the data extent are
            // rejected.
            if ((options & PE_GTLIST_OPTS_PARTIAL) != 0 && (intersect == 2 || intersect == 3)) intersect = 0;
            // With FULLGRID set, partial coverage is rejected only for the macro methods listed
            // here. Other methods may still cover the data only in part.
            if ((options & PE_GTLIST_OPTS_FULLGRID) != 0 && (intersect == 2 || intersect == 3) &&
                (obj.mMacroMethod == 9613 || obj.mMacroMethod == 9615 || obj.mMacroMethod == 109613)) intersect = 0;
            if (intersect == 0)
            {
                // The metadata is released here because no PeGT will take ownership of it.
                if (metadata != null) metadata.Delete();
                return;
            }
        }
        else
        {
            // Mode 1 marks "no data extent". Both stored extents are cleared, so their areas add
            // nothing to the coverage sum in addMatch.
            intersect = 1;
            extents[0].clear();
            extents[1].clear();
        }

        // If creation fails, the candidate is skipped silently and the metadata is never attached.
        objGeogtran = (PeGeogtran)PeFactoryCreateObj.create(obj);
        if (objGeogtran != null)
        {
            PeGT gt = new PeGT();

            objGeogtran.setMetadata(metadata);
            gt.m_gt = objGeogtran;
            gt.m_extents = extents;
            gt.m_gt_extent = extent;
            gt.m_has_metadata = (metadata != null);
            gt.m_intersect_mode = intersect;
            gt.m_code = code;
            gt.m_accuracy = accuracy;
            // Both end codes are cached so that getMatches can chain candidates without looking up
            // the geogcs objects again.
            gt.m_cs1code = objGeogtran.getGeogcs1().getCode();
            gt.m_cs2code = objGeogtran.getGeogcs2().getCode();

            vector.Add(gt);
        }
    }

    /* ******************************************
    * add all non-specialized geogtrans to list (vector)
    * ***************************************** */

    static void addToGTVector(List<PeGT> v, int dbID, PeGCSExtent user_ext, int steps, int options, int cs1code, int cs2code)
    {
        // Only the entries counted and indexed with flag 1 are visited. The loop index depends on
        // that same flag.
        int count = PeDatabase.Count(dbID, null, PeDefs.PE_TYPE_GEOGTRAN, 1);
        for (int i = 0; i < count; i++)
        {
            PeFactoryObj obj = PeDatabase.Index(dbID, PeDefs.PE_TYPE_GEOGTRAN, 1, i);
            if (obj != null)
            {
                PeFactoryObjGeogtran o = (PeFactoryObjGeogtran)obj;
                if ((o.mHdr.getStatus() & PE_GTLIST_OPTS_COMMON) == 0) continue;

                // A single step must touch both requested systems. A code of 0 means "any system".
                if (steps == 1)
                {
                    if (cs1code != 0 && cs1code != o.mMacroGeogcs1 && cs1code != o.mMacroGeogcs2)
                        continue;
                    if (cs2code != 0 && cs2code != o.mMacroGeogcs1 && cs2code != o.mMacroGeogcs2)
                        continue;
                }
                else
                {
                    // For two steps, a transformation needs to touch only one of the requested
                    // systems, because the other end is reached by a second transformation.
                    if (cs1code != 0 && cs1code != o.mMacroGeogcs1 && cs1code != o.mMacroGeogcs2 &&
                        cs2code != 0 && cs2code != o.mMacroGeogcs1 && cs2code != o.mMacroGeogcs2)
                        continue;
                }
                addGTtoList(v, o, user_ext, o.mHdr.getCode(), options);
            }
        }
    }

    /// <summary>
    /// Collects candidates from every loaded database in load order. Duplicate codes across
    /// databases are not merged.
    /// </summary>
    static List<PeGT> getGTVector(PeGCSExtent ext, int steps, int options, int cs1code, int cs2code)
    {
        List<PeGT> v = new List<PeGT>();
        int max = PeDatabase.numLoaded();

        for (int i = 0; i < max; i++)
        {
            int dbID = PeDatabase.nthID(i);
            addToGTVector(v, dbID, ext, steps, options, cs1code, cs2code);
        }
        return v;
    }

    /// <summary>
    /// Builds one ranked entry for l1 alone (steps 1, l2 null) or for the chain l1 then l2. The
    /// geogtrans are cloned, so the entry owns its copies.
    /// </summary>
    static void addMatch(List<PeGTlistExtendedEntry> v, int steps, int dir1, int dir2, PeGT l1, PeGT l2)
    {
        PeGCSExtent[] q = new PeGCSExtent[2] { new PeGCSExtent(), new PeGCSExtent() };
        int intersect;
        double accuracy;
        double percent;

        // A chain is dropped only when both parts have metadata and their own extents do not
        // overlap. If either extent is unknown, the chain is kept.
        if (l2 != null && l1.m_has_metadata && l2.m_has_metadata)
        {
            intersect = PeGCSExtent.gcs_extent_intersect(l1.m_gt_extent, l2.m_gt_extent, q);
            if (intersect == 0) return ;
        }

        if (l2 != null)
        {
            // For two steps the accuracies simply add. For example, 1.5 plus 2.0 gives 3.0.
            accuracy = l1.m_accuracy + l2.m_accuracy;
            percent = 0;
            // If either step had no data extent, the chain is treated as having no data extent,
            // and percent stays 0.
            if (l1.m_intersect_mode == 1 || l2.m_intersect_mode == 1)
                intersect = 1;

            else
            {
                // A chain is only as good as its weaker step, so the lower mode wins.
                intersect = PeMacros.PE_MIN(l1.m_intersect_mode, l2.m_intersect_mode);

                // The coverage is the sum of the areas of the pairwise overlaps of both parts of
                // each step's clipped extent. The intersect can split a result into two pieces, so
                // up to four pairs times two pieces are added.
                PeGCSExtent.gcs_extent_intersect(l1.m_extents[0], l2.m_extents[0], q);
                percent += q[0].extentAreaWGS84();
                percent += q[1].extentAreaWGS84();

                PeGCSExtent.gcs_extent_intersect(l1.m_extents[0], l2.m_extents[1], q);
                percent += q[0].extentAreaWGS84();
                percent += q[1].extentAreaWGS84();

                PeGCSExtent.gcs_extent_intersect(l1.m_extents[1], l2.m_extents[0], q);
                percent += q[0].extentAreaWGS84();
                percent += q[1].extentAreaWGS84();

                PeGCSExtent.gcs_extent_intersect(l1.m_extents[1], l2.m_extents[1], q);
                percent += q[0].extentAreaWGS84();
                percent += q[1].extentAreaWGS84();
            }
        }
        else
        {
            intersect = l1.m_intersect_mode;
            accuracy = l1.m_accuracy;
            // The raw area is summed here. getGTlist later divides it by 1% of the reference area
            // to get a percentage.
            percent = l1.m_extents[0].extentAreaWGS84() + l1.m_extents[1].extentAreaWGS84();
        }

       PeGTlistExtendedEntry ans = new PeGTlistExtendedEntry();
        if (ans != null)
        {
            PeGTlistExtendedGTs[] g = new PeGTlistExtendedGTs[steps];
            if (g != null)
            {
                ans.m_entries = g;
                ans.m_steps = steps;
                ans.m_intersect_mode = intersect;
                ans.m_accuracy = accuracy;
                ans.m_percent = percent;
                g[0] = new PeGTlistExtendedGTs();
                g[0].m_direction = dir1;
                g[0].m_geogtran = (PeGeogtran)l1.m_gt.clone();
                if (steps == 2)
                {
                    g[1] = new PeGTlistExtendedGTs();
                    g[1].m_direction = dir2;
                    g[1].m_geogtran = (PeGeogtran)l2.m_gt.clone();
                }
                v.Add(ans);
            }
        }
    }

    /// <summary>
    /// Pairs candidates into entries running from cs1code to cs2code. A code of 0 leaves that end
    /// free. Each candidate is tried forward (A_B) when its first end matches cs1code, and
    /// otherwise in reverse (B_A).
    /// </summary>
    static List<PeGTlistExtendedEntry> getMatches(PeGT[] gts_array, int steps, int cs1code, int cs2code)
    {
        List<PeGTlistExtendedEntry> v = new List<PeGTlistExtendedEntry>();

        for (int i = 0; i< gts_array.Length; i++)
        {
            PeGT gt1 = gts_array[i];
            PeGT gt2 = null;
            int dir1 = -1;
            int dir2 = -1;
            if (cs1code == 0 || cs1code == gt1.m_cs1code)
            {
                dir1 = PeDefs.PE_TRANSFORM_1_TO_2;
                // The same candidate is accepted alone when its far end already equals cs2code.
                gt2 = gt1;
                if (cs2code == 0 || cs2code == gt1.m_cs2code)
                {
                    addMatch(v, 1, dir1, dir1, gt2, null);
                }
                else if (steps == 2)
                {
                    // The second step must start where the first one ends and finish at cs2code.
                    // It may be applied forward or in reverse. i != j keeps a transformation from
                    // being paired with itself.
                    for (int j = 0; j < gts_array.Length; j++)
                    {
                        if ((i!=j))
                        {
                            gt2 = gts_array[j];
                            // The chain is built only when cs2code is nonzero, because a zero
                            // cs2code is already handled by the single-step branch.
                            if (gt2.m_cs1code == gt1.m_cs2code && gt2.m_cs2code == cs2code)
                            {
                                dir2 = PeDefs.PE_TRANSFORM_1_TO_2;
                                addMatch(v, 2, dir1, dir2, gt1, gt2);
                            }
                            else if (gt2.m_cs2code == gt1.m_cs2code && gt2.m_cs1code == cs2code)
                            {
                                dir2 = PeDefs.PE_TRANSFORM_2_TO_1;
                                addMatch(v, 2, dir1, dir2, gt1, gt2);
                            }
                        }
                    }
                }
            }
            else if (cs1code == gt1.m_cs2code)
            {
                dir1 = PeDefs.PE_TRANSFORM_2_TO_1;
                gt2 = gt1;
                if (cs2code == 0 || cs2code == gt1.m_cs1code)
                {
                    addMatch(v, 1, dir1, dir1, gt2, null);
                }
                else if (steps == 2)
                {
                    for (int j = 0; j < gts_array.Length; j++)
                    {
                        if ((i!=j))
                        {
                            gt2 = gts_array[j];
                            if (gt2.m_cs1code == gt1.m_cs1code && gt2.m_cs2code == cs2code)
                            {
                                dir2 = PeDefs.PE_TRANSFORM_1_TO_2;
                                addMatch(v, 2, dir1, dir2, gt1, gt2);
                            }
                            else if (gt2.m_cs2code == gt1.m_cs1code && gt2.m_cs1code == cs2code)
                            {
                                dir2 = PeDefs.PE_TRANSFORM_2_TO_1;
                                addMatch(v, 2, dir1, dir2, gt1, gt2);
                            }
                        }
                    }
                }
            }
        }
        return v;
    }


    /*
     * returns the intersection of two extents. if one of them is null,
     * the other one is returned.
     */
    static PeGCSExtent pseudoIntersect(PeGCSExtent e1, PeGCSExtent e2)
    {
        if (e1 == null && e2 == null) return null;
        if (e1 != null && e2 == null) return e1;
        if (e1 == null && e2 != null) return e2;

        PeGCSExtent[] q = new PeGCSExtent[2] { new PeGCSExtent(), new PeGCSExtent() };
        switch (PeGCSExtent.gcs_extent_intersect(e1, e2, q))
        {
            case 3:
            case 4:
                return q[0];
            case 2:
                return new PeGCSExtent(-Math.PI / q[0].getFactor(), PeMacros.PE_MIN(q[0].getSLat(), q[1].getSLat()),
                                                   Math.PI / q[0].getFactor(), PeMacros.PE_MAX(q[0].getNLat(), q[1].getNLat()), 0, q[0].getFactor());
        }
        // Mode 0, meaning no overlap, returns null, so callers then work without an extent.
        return null;
    }

    /*
     * returns the extent from the metadata of a coordinate system.
     * if no metadata is attached yet, it is looked up by the code.
     */
    static PeGCSExtent getCSextent(PeCoordsys cs)
    {
        if (cs == null) return null;
        if (cs is PeProjcs)
        {
            PeProjcs prjcs = (PeProjcs)cs;
            PeMetadata metadata = prjcs.getMetadata();
            if (metadata == null)
            {
                int code = PeFactory.getCode(prjcs);
                if (code > 0)
                {
                    metadata = PeFactory.metadata(PeDefs.PE_TYPE_PROJCS, code);
                    prjcs.setMetadata(metadata);
                }
            }
            if (metadata != null)
                return metadata.getGCSExtent();
        }
        else
        {
            // Any non-projected coordinate system is cast as geographic. A coordinate system of
            // another type would throw here.
            PeGeogcs geogcs = (PeGeogcs)cs;
            PeMetadata metadata = geogcs.getMetadata();
            if (metadata == null)
            {
                int code = PeFactory.getCode(geogcs);
                if (code > 0)
                {
                    metadata = PeFactory.metadata(PeDefs.PE_TYPE_GEOGCS, code);
                    geogcs.setMetadata(metadata);
                }
            }
            if (metadata != null)
                return metadata.getGCSExtent();
        }
        return null;
    }


    /*
     * get an extent for two coordinate systems by intersecting their extents
     * towards a subset usable for both coordinate systems. the routine returns
     * null if no extent can be determined. no extent is an option for the
     * getGTlist call.
     */
    static PeGCSExtent getTmpExtent(PeCoordsys cs1, PeCoordsys cs2)
    {
        PeGCSExtent ext1 = getCSextent(cs1);
        PeGCSExtent ext2 = getCSextent(cs2);

        return pseudoIntersect(ext1, ext2);
    }

    /**
     * Returns an array of geographic transformations that are possible between the two coordinate systems.
     *
     * The list is sorted by the intersection mode, the accuracy, the coverage percentage,
     * the number of steps and the geographic transformation codes.
     *
     * If an extent is not provided, all possible transformations are tested.
     * If the extent exists, transformations are tested also within the extent only.
     *
     * it may happen, that no transformations exist. in this case, null is returned.
     *
     *
     * @param cs1 defines the first coordinate system (both, projected, geographic, or none).  If location transformations are considered, this coordinate system must be used to contain the origin.
     *
     * @param cs2 defines the second coordinate system (both, projected, geographic, or none).  If location transformations are considered, this coordinate system must be used to describe the target location of the origin.
     *
     * @param steps defines how many steps are to be used. 1 one geogtran, 2 two geogtrans.
     *
     * @param options defines testing for specific geogtran types, including NONE, USABLE, PARTIAL, FULLGRID.
     *
     * @param data_extent   the data extent, where the transformations are verfied.
     *
     * @param numEntries    on input the maximum number of entries (0 for all), on output the number of entries returned. may be null.
     *
     * @return PeGTlistExtendedEntry[] the PeGTlistExtendedEntry array or null.
     */
    public static PeGTlistExtendedEntry[] getGTlist(PeCoordsys cs1, PeCoordsys cs2, int steps, int options, PeGCSExtent data_extent, PeInteger numEntries)
    {
        // Holds 1% of the reference area. Dividing raw coverage areas by it turns them into
        // percentages, so an overlap equal to the whole area gives 100.
        double area4 = 0.0;
        int max = 0;

        if (numEntries != null)
        {
            max = numEntries.val;
            // numEntries is set to 0 up front, so every early return reports zero entries.
            numEntries.val = 0;
        }

        // Any steps value is clamped into the range 1 to 2.
        if (steps <= 1) steps = 1;
        if (steps >= 2) steps = 2;

        PeGCSExtent ext = data_extent;
        if (ext != null)
        {
            // An extent with no height or width is treated as absent. This switches ranking to
            // compareUnk.
            if (PeMacros.PE_EQ(ext.getSLat(), ext.getNLat()) || PeMacros.PE_EQ(ext.getLLon(), ext.getRLon()))
                ext = null;
        }
        if (ext == null) options |= PE_GTLIST_OPTS_UNKONTOP;

        PeGCSExtent tmpExtent = getTmpExtent(cs1, cs2);
        // The data extent is narrowed to the area valid for both systems. When no data extent is
        // given, the systems' common extent is used instead.
        ext = pseudoIntersect(ext, tmpExtent);
        if (ext != null)
            area4 = ext.extentAreaWGS84() * 0.01;

        int code1 = 0;
        int code2 = 0;
        if (cs1 != null)
        {
            PeGeogcs geographic;
            if (cs1 is PeGeogcs) geographic = (PeGeogcs)cs1;
            else if (cs1 is PeProjcs) geographic = ((PeProjcs)cs1).getGeogcs();
            else return null;
            code1 = geographic.getCode();
        }
        if (cs2 != null)
        {
            PeGeogcs geographic;
            if (cs2 is PeGeogcs) geographic = (PeGeogcs)cs2;
            else if (cs2 is PeProjcs) geographic = ((PeProjcs)cs2).getGeogcs();
            else return null;
            code2 = geographic.getCode();
        }
        // When both systems share the same geogcs, no transformation is needed, so null is
        // returned.
        if (code1 != 0 && code2 != 0 && code1 == code2)
            return null;

        // A two-step chain needs both end codes to pick its middle system.
        if (code1 == 0 || code2 == 0) steps = 1; // unknown never dualing 
        // get all geogtrans objects
        List<PeGT> gts_vector = getGTVector(ext, steps, options, code1, code2);

        // test what matches
        List <PeGTlistExtendedEntry> matches;
        PeGT[] gts_array = gts_vector.ToArray();
        matches = getMatches(gts_array, steps, code1, code2);

        // generate a list
        int n = matches.Count;
        if (n == 0)
        {
            if (numEntries != null) numEntries.val = 0;
            return null;
        }

        List <PeGTlistExtendedEntry> v2 = new List<PeGTlistExtendedEntry>();
        for (int i = 0; i < n; i++)
        {
            PeGTlistExtendedEntry gts = matches[i];
            // If area4 is zero, the raw area is kept rather than dividing by zero.
            if (area4 != 0.0) gts.m_percent /= area4;
            v2.Add(gts);

        }
        matches = null; // free memory

        PeGTlistExtendedEntry[] ans = v2.ToArray();
        if (ans.Length > 1)
        {
            // Without UNKONTOP, the data extent rules the ranking. With it, entries without a data
            // extent (mode 1) rank first and coverage comes before accuracy.
            if ((options & PE_GTLIST_OPTS_UNKONTOP) == 0)
                Array.Sort(ans, compareReg);
            else
                Array.Sort(ans, compareUnk);
        }

        // Entries past max are dropped without being deleted.
        if (max > 0 && max < n)
        {
            PeGTlistExtendedEntry[] b = new PeGTlistExtendedEntry[max];
            for (int i=0; i<max; i++)
            {
                b[i] = ans[i];
            }
            ans = b;
        }

        if (numEntries != null)
            numEntries.val = (ans == null ? 0 : ans.Length);

        return ans;
    }

    /**
     * Finds the first available list entry.
     * <p>
     * This finds the first entry in a list of one or two steps.  The data_extent can be null.
     * <p>
     * @param cs1   defines the first coordinate system (both, projected, geographic, or none).  If location transformations are considered, this coordinate system must be used to contain the origin.
     * @param cs2   defines the second coordinate system (both, projected, geographic, or none).  If location transformations are considered, this coordinate system must be used to describe the target location of the origin.
     * @param steps defines how many steps are to be used.
     *              1 one geogtran, 2 two geogtrans.
     * @param options   defines testing for specific geogtran types, including NONE, USABLE, PARTIAL, FULLGRID.
     * @param data_extent   the data extent, where the transformations are verfied.
     *
     * @return PeGTlistExtendedEntry the PeGTlistExtendedEntry object or null.
     */
    public static PeGTlistExtendedEntry find(PeCoordsys cs1, PeCoordsys cs2, int steps, int options, PeGCSExtent data_extent)
    {
        // Only the top-ranked entry is asked for. It is cloned before the whole array is deleted.
        PeInteger number = new PeInteger(1);
        PeGTlistExtendedEntry[] ans = getGTlist(cs1, cs2, steps, options, data_extent, number);
        if (ans == null) return null;
        PeGTlistExtendedEntry result = ans[0].clone();
        PeGTlistExtendedEntry.Delete(ans);
        return result;
    }




    /**
     * Constructs a list entry from an array of geographic transformations.
     * <p>
     * This method is a load-by-value of a geographic transformations list entry.
     * <p>
     *
     * @param cs1   the first coordinate system (projected or geographic).
     * @param cs2   the second coordinate system (projected or geographic).
     * @param gts   the array of geographic transformations
     * @param n     the size of the array
     *
     * @return PeGTlistExtendedEntry  the constructed entry, or null if the transformations do not chain from cs1 to cs2.
     */
    public static PeGTlistExtendedEntry construct(PeCoordsys cs1, PeCoordsys cs2, PeGeogtran[] gts, int n)
    {
        // The gts array must hold at least n transformations. Each one is matched by geogcs
        // equality and flipped to B_A when needed, so the chain must run from cs1's geogcs to
        // cs2's.
        if (cs1 == null || cs2 == null || gts == null) return null;

        PeGTlistExtendedEntry ans;
        PeGeogcs geographic_cs =
            cs1.getType() == PeDefs.PE_TYPE_GEOGCS ? (PeGeogcs)cs1 :
            ((PeProjcs)cs1).getGeogcs();
        PeGeogcs geographic_cs2 =
            cs2.getType() == PeDefs.PE_TYPE_GEOGCS ? (PeGeogcs)cs2 :
            ((PeProjcs)cs2).getGeogcs();

        ans = new PeGTlistExtendedEntry();
        ans.m_steps = n;
        // Ranking fields are set to fixed top values (mode 4, 100% coverage, zero accuracy),
        // because a hand-built chain has no extent data.
        ans.m_intersect_mode = 4;
        ans.m_percent = 100;
        ans.m_accuracy = 0;
        ans.m_entries = new PeGTlistExtendedGTs[n];

        int i;
        for (i = 0; i < n; i++)
        {
            ans.m_entries[i] = new PeGTlistExtendedGTs();
            ans.m_entries[i].m_geogtran = (PeGeogtran)gts[i].clone();
            ans.m_entries[i].m_direction = PeDefs.PE_TRANSFORM_1_TO_2;
        }

        PeGeogcs geogfrom = geographic_cs;
        for (i = 0; i < n; i++)
        {
            PeGeogcs geogc1 = ans.m_entries[i].m_geogtran.getGeogcs1();
            PeGeogcs geogc2 = ans.m_entries[i].m_geogtran.getGeogcs2();
            if (geogfrom.isEqual(geogc1))
            {
                geogfrom = geogc2;
                ans.m_entries[i].m_direction = PeDefs.PE_TRANSFORM_1_TO_2;
            }
            else if (geogfrom.isEqual(geogc2))
            {
                geogfrom = geogc1;
                ans.m_entries[i].m_direction = PeDefs.PE_TRANSFORM_2_TO_1;
            }
            else break;
        }

        // A broken or wrongly ending chain deletes its clones and returns null.
        if (i < n || !geogfrom.isEqual(geographic_cs2))
        {
            for (i=0; i < n; i++)
            {
                ans.m_entries[i].m_geogtran.Delete();
            }
            ans.m_entries = null;
            ans = null;
        }

        return ans;
    }


    /**
     * Runs a geographic to geographic transformation over an array.
     * <p>
     * This method transforms a list of geographic coordinates
     * into geographic coordinates.  The unit of measure in the arrays must
     * match the unit of measure of the geogcs (usually radians).
     * <p>
     *
     * @param gtEntry   a geographic transformation list entry
     * @param n     the number of points in the arrays
     * @param coord   a two dimensional array of the coordinates, of size n*2
     * @param h         a single dimensional array of the height values, of size n, or null for 2D transformations
     * @param transform_direction   indicates the direction of the transformation. 0 means by the direction of the geogtran and 1 means reverse.
     *
     * @return int status indicating success or error status.
     */

    public static int geogToGeog(PeGTlistExtendedEntry gtEntry, int n, double[,] coord, double [] h, int transform_direction)
    {
        int ans = 0;
        if (gtEntry != null && coord != null && n > 0)
        {
            PeGTlistExtendedGTs[] entries = gtEntry.m_entries;
            for (int s = 0; s < gtEntry.m_steps; s++)
            {
                // In reverse, the steps run last to first and each step's direction is flipped.
                int i = transform_direction == PeDefs.PE_TRANSFORM_2_TO_1 ? gtEntry.m_steps - 1 - s : s;
                int next = transform_direction == PeDefs.PE_TRANSFORM_2_TO_1 ? i - 1 : i + 1;
                int dir = entries[i].m_direction;
                if (transform_direction == PeDefs.PE_TRANSFORM_2_TO_1)
                    dir = PeMacros.PE_TRANSFORM_REVERSE(dir);
                ans = PeGTTransformations.geogToGeog(entries[i].m_geogtran, n, coord, h, dir);
                // Between steps, the coordinates are rescaled from the angular unit of the geogcs
                // where this step ends to that of the next step's start. For example, a factor
                // ratio of 2 doubles both longitude and latitude.
                if ((s + 1) < gtEntry.m_steps)
                {
                    PeGeogcs g1, g2;
                    PeAngunit unit1, unit2;
                    double f1, f2, factor;
                    int d1 = entries[i].m_direction;
                    int d2 = entries[next].m_direction;

                    // In reverse, both steps run flipped, as dir does above.
                    if (transform_direction == PeDefs.PE_TRANSFORM_2_TO_1)
                    {
                        d1 = PeMacros.PE_TRANSFORM_REVERSE(d1);
                        d2 = PeMacros.PE_TRANSFORM_REVERSE(d2);
                    }

                    if (d1 == PeDefs.PE_TRANSFORM_1_TO_2)
                        g1 = entries[i].m_geogtran.getGeogcs2();
                    else
                        g1 = entries[i].m_geogtran.getGeogcs1();
                    if (d2 == PeDefs.PE_TRANSFORM_1_TO_2)
                        g2 = entries[next].m_geogtran.getGeogcs1();
                    else
                        g2 = entries[next].m_geogtran.getGeogcs2();

                    unit1 = g1.getUnit();
                    unit2 = g2.getUnit();

                    f1 = unit1.getUnitFactor();
                    f2 = unit2.getUnitFactor();
                    factor = f1 / f2;

                    // Within PE_EQ tolerance, a factor of 1 skips the rescale loop.
                    if (!PeMacros.PE_EQ(factor, 1))
                    {
                        for (int j = 0; j < n; j++)
                        {
                            coord[j, 1] *= factor; // lat
                            coord[j, 0] *= factor; // long
                        }
                    }
                }
            }
        }
        return ans;
    }

    /**
     * Runs a geographic to geographic transformation over an array.
     *
     * This method transforms a list of geographic coordinates into geographic coordinates.
     * The unit of measure in the arrays must match the unit of measure of the geogcs (usually radians).
     *
     * This method is an unbound conversion of
     * the two dimensional array into a one dimensional array.  The
     * resulting conversion contains all the points listed in a tuple arragement, therefore the
     * size of the array is 2 * n.  This makes this method easier to use with arrays
     * obtained from non-SDK sources.
     *
     * @param gtEntry   a geographic transformation list entry
     * @param n         the number of points in the arrays
     * @param coord     a one dimensional array of the coordinates, of size 2*n
     * @param h         a single dimensional array of the height values, of size n, or null for 2D transformations
     * @param transform_direction   indicates the direction of the transformation. 0 means by the direction of the geogtran and 1 means reverse.
     *
     * @return int status indicating success or error status.
     */
    public static int geogToGeog(PeGTlistExtendedEntry gtEntry, int n, double[] coord, double[] h, int transform_direction)
    {

        // The flat array holds pairs (lon, lat) for each point. It is copied into n rows,
        // transformed, and copied back in place.
        double[,] temp = new double[n,2];
        PeArrays.toDoubleDimension(coord, temp, n);
        int ans = geogToGeog(gtEntry, n, temp, h, transform_direction);
        PeArrays.toSingleDimension(temp, coord, n);
        return ans;
    }

    /*
     * compare selection criteria for entries when a data extent is checked.
     */
    static int compareReg(PeGTlistExtendedEntry p1, PeGTlistExtendedEntry p2)
    {
        double d;
        int i;

        // first by intersection mode (higher first)
        i = p2.m_intersect_mode - p1.m_intersect_mode;
        if (i != 0) return i;
        // accuracy (smaller is better)
        d = p1.m_accuracy - p2.m_accuracy;
        if (!PeMacros.PE_ZERO(d)) return d > 0.0 ? 1 : -1;
        // coverage percentage
        d = p2.m_percent - p1.m_percent;
        if (!PeMacros.PE_ZERO(d)) return d > 0.0 ? 1 : -1;
        // prefer less geogtrans steps (1 is single step, 2 is double step)
        i = p1.m_steps - p2.m_steps;
        if (i != 0) return i;
        // geogtran code ascending
        i = p1.getEntries()[0].getGeogtran().getCode() - p2.getEntries()[0].getGeogtran().getCode();
        if (i != 0) return i;
        if (p1.m_steps > 1 && p2.m_steps > 1)
        {
            i = p1.getEntries()[1].getGeogtran().getCode() - p2.getEntries()[1].getGeogtran().getCode();
            if (i != 0) return i;
        }

        // no clue - same intersection values...
        return 0;
    }

    /*
     * compare selection criteria for entries when no data extent is checked
     * or PE_GTLIST_OPTS_UNKONTOP is set.
     */
    static int compareUnk(PeGTlistExtendedEntry p1, PeGTlistExtendedEntry p2)
    {
        int i1 = p1.m_intersect_mode;
        int i2 = p2.m_intersect_mode;

        double d;
        int i;

        // Mode 1 (no data extent) is mapped to 10 so that it ranks above every overlap mode.
        if (i1 == 1) i1 = 10;
        if (i2 == 1) i2 = 10;

        // first by intersection mode (1 is best)
        i = i2 - i1;
        if (i != 0) return i;

        // A zero coverage, which comes from no extent, counts as full coverage of 100.
        double coverage1 = p1.m_percent == 0.0 ? 100.0 : p1.m_percent;
        double coverage2 = p2.m_percent == 0.0 ? 100.0 : p2.m_percent;

        // coverage percentage
        d = coverage2 - coverage1;
        if (!PeMacros.PE_ZERO(d)) return d > 0.0 ? 1 : -1;

        // accuracy (smaller is better)
        d = p1.m_accuracy - p2.m_accuracy;
        if (!PeMacros.PE_ZERO(d)) return d > 0.0 ? 1 : -1;

        // prefer less geogtrans steps (1 is single step, 2 is double step)
        i = p1.m_steps - p2.m_steps;
        if (i != 0) return i;

        // geogtran code ascending
        i = p1.getEntries()[0].getGeogtran().getCode() - p2.getEntries()[0].getGeogtran().getCode();
        if (i != 0) return i;
        if (p1.m_steps > 1 && p2.m_steps > 1)
        {
            i = p1.getEntries()[1].getGeogtran().getCode() - p2.getEntries()[1].getGeogtran().getCode();
            if (i != 0) return i;
        }

        // no clue - same intersection values...
        return 0;
    }


}
}
