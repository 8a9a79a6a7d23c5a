/*
 * Cleans polygon shells into one face record, runs relation bytecode for pairs of entities, and
 * builds buffer outlines around points, lines and faces. The clean_ methods share one OVDATA:
 * clean_loadshells fills shellbase from pf, clean_findholes sorts it by absolute area and sets
 * each shell's shellno to its smallest enclosing shell, and clean_stitchshells uses that order and
 * shellno to copy each positive-area shell followed by its holes. TestHybridRelation and
 * TestRelationMatrix both go through RunRelationCode, an opcode loop over a per-call machine
 * state. BuildBufferOutline validates and thins the input, asks ComputeOffsetPoints (which calls
 * RotateOffsets) for offset points, then joins them with du or cd.
 */
using System;
using System.Runtime.InteropServices;

internal partial class Module
{
    // Resize memory to get rid of canned edges
    internal static int clean_dropcannededges(SolriRo.clean.OVDATA mem)
    {
        // Compacts ldexbase in place: i reads each entry below ildextop and j is the next write
        // slot, so only entries with canned == 0 are kept, in their original order. Example:
        // canned flags 0,1,0 give j = 2, with entry 2 moved into slot 1.
        int i = 0, j, result;

        j = i;

        // loop through variable part of structure
        for (i = 0; i < mem.ildextop; i++)
        {
            if (mem.ldexbase[i].canned == 0)
            {
                // While nothing has been dropped yet j equals i, so no copy is needed.
                if (j < i) mem.ldexbase[j] = mem.ldexbase[i];
                j++;
            }
        }

        // Nothing was dropped, which includes an empty list where both are 0, so -2000 is returned
        // and ildextop is left alone.
        if (j == mem.ildextop)
            result = -2000;
        else
        {
            // Slots from j up to the old top keep their old contents; only ildextop marks the live
            // range.
            mem.ildextop = j;
            result = 0;
        }
        return result;
    }

    // Binary search for an edge in the structure
    internal static int clean_findedge(ref SolriRo.clean.OV_LDEX sld, SolriRo.clean.ovLfcomp cmp, SolriRo.clean.OVDATA mem)
    {
        // Needs ldexbase[0..ildextop) sorted in the order cmp defines. Returns the index of a
        // matching entry, or -2000 when none matches or the list is empty (upper starts at -1).
        // With duplicates, whichever match the halving reaches first is returned. Example:
        // ildextop 5 gives middle 2; if c > 0, lower becomes 3 and middle becomes 3.
        int lower, upper, middle, result;
        lower = 0;
        upper = mem.ildextop - 1;
        result = -2000;
        while (lower <= upper)
        {
            middle = (lower + upper) / 2;
            int c;
            // A negative result means sld sorts before the middle entry, so the upper half is
            // discarded.
            c = cmp.Compare(sld, mem.ldexbase[middle]);
            if (c < 0)
                upper = middle - 1;
            else if (c > 0)
                lower = middle + 1;
            else
            {
                result = middle;
                break;
            }
        }

        return result;
    }

    // Build the work feature spec from the loaded shells
    internal static int clean_buildworkspec(SolriRo.clean.OVDATA mem)
    {
        int len;
        SolriRo.SgSimpleIntPoint[] orig_base = null;
        int ids = 0;
        int ilastpt;
        SolriRo.SgShapeRecord tfeat = new SolriRo.SgShapeRecord();

        // loop through shells
        ilastpt = 0;
        // Sizes the work spec's arrays by walking every loaded shell. Field a selects where a
        // shell's points live: 0 means pf.feat.pt and 2 means stringbase.
        for (int i = 0; i < mem.ishelltop; i++)
        {
            len = mem.shellbase[i].ilast - mem.shellbase[i].ifirst + 1;
            switch (mem.shellbase[i].a)
            {
                case 0:
                    orig_base = mem.pf.feat.pt;
                    break;
                case 2:
                    orig_base = mem.stringbase;
                    break;
            }

            // len changes from the shell's point count (ilast - ifirst + 1) to the number of
            // monotone paths CountMonotonePaths finds in it.
            len = CountMonotonePaths(orig_base, null, mem.shellbase[i].ifirst, len);
            ilastpt += len;
            // Each shell gets one group per 30 paths plus one. Example: 65 paths give 65/30 + 1 =
            // 3 groups, and exactly 30 paths give 2.
            ids += (len / 30) + 1;
        }

        // The work spec's feature points are the stringbase array itself, so writes through either
        // reference are seen by both.
        tfeat.pt = mem.stringbase;
        tfeat.zpt = null;
        tfeat.mval = null;
        mem.workspec.feat = tfeat;

        mem.workspec.ifirstshell = 0;
        mem.workspec.ilastshell = mem.ishelltop;
        mem.workspec.shells = mem.ishelltop;
        mem.workspec._paths = new SolriRo.SE_PATH[ilastpt];
        mem.workspec._groups = new SolriRo.SE_GROUP[ids];
        // _shells refers to the same shellbase array, so clean_findholes' sorting and shellno
        // values show up in the work spec.
        mem.workspec._shells = mem.shellbase;
        mem.workspec.ifirstpath = 0;

        // Whatever cv returns becomes this method's return value.
        len = cv(mem.workspec, null, mem.pf.feat.pt, null, mem.stringbase);

		int r = len;
		return r;
    }

    // Load unflagged face shells into structure
    internal static int clean_loadshells(SolriRo.clean.OVDATA mem)
    {
        byte result;
        int i, maxshells;

        // The shell range is half-open, [ifirstshell, ilastshell), so this is the most shells that
        // can be kept.
        maxshells = mem.pf.ilastshell - mem.pf.ifirstshell;
        mem.shellbase = new SolriRo.SE_SHELL[maxshells];
        mem.ishelltop = 0;
        for (i = mem.pf.ifirstshell; i < mem.pf.ilastshell; i++)
        {
            // Only shells with flag1 == 0 are kept. ishelltop counts them and may end below
            // maxshells, leaving later slots unused.
            if (mem.pf._shells[i].flag1 == 0)
            {
                mem.shellbase[mem.ishelltop] = mem.pf._shells[i];
                mem.ishelltop++;
            }
        }
        // The method returns 0 in every case.
        result = 0;

        return result;
    }

    // Sort shells by size, and compute which shell each one is inside of
    internal static void clean_findholes(SolriRo.clean.OVDATA mem, [MarshalAs(UnmanagedType.U1)] bool bRebuiltFeaturespec)
    {
        int isrc;
        int i, j;
        SolriRo.SgSimpleIntPoint[] src_base = null;
        SolriRo.SgSimpleIntPoint[] dst_base;
        SolriRo.SgSimpleIntPoint ipt;
        SolriRo.SE_FEATURESPEC ispec;
        SolriRo.clean.ovArabscomp areacompare;

        ipt = new SolriRo.SgSimpleIntPoint();
        dst_base = mem.stringbase;

        // Sort the shells by order of increasing absolute value of the area.
        i = mem.ishelltop;

        // Only the first ishelltop entries are sorted, and sorting is skipped for zero or one
        // shell.
        if (i > 1)
        {
            areacompare = new SolriRo.clean.ovArabscomp();
			Array.Sort(mem.shellbase, 0, i, areacompare);
        }

        // Find out which shell each one is in
        // The first one encountered wins.

        for (i = 0; i < mem.ishelltop; i++)
        {
            switch (mem.shellbase[i].a)
            {
                case 0:
                    src_base = mem.pf.feat.pt;
                    break;
                case 2:
                    src_base = mem.stringbase;
                    break;
            }
            // shellno 0 means no enclosing shell was found. That value is unambiguous because any
            // container j is greater than i, so it is never 0.
            mem.shellbase[i].shellno = 0;
            // Only shells later in the sort, with equal or larger absolute area, are tried as
            // containers.
            for (j = i + 1; j < mem.ishelltop; j++)
            {
                // Bounding-box containment is a cheap pre-check before the exact point-in-shell
                // test done by PointInShellSpec.
                if (mem.shellbase[i].win.minx >= mem.shellbase[j].win.minx &&
                        mem.shellbase[i].win.miny >= mem.shellbase[j].win.miny &&
                        mem.shellbase[i].win.maxx <= mem.shellbase[j].win.maxx &&
                        mem.shellbase[i].win.maxy <= mem.shellbase[j].win.maxy)
                {
                    isrc = mem.shellbase[i].ifirst;
                    // The test point is the midpoint of the shell's first segment, using integer
                    // division. Example: (0,0) to (10,5) gives (5,2). A shell therefore needs at
                    // least two points.
                    ipt.x = ((src_base[isrc + 1].x - src_base[isrc].x) / 2) + src_base[isrc].x;
                    ipt.y = ((src_base[isrc + 1].y - src_base[isrc].y) / 2) + src_base[isrc].y;

                    // The container's own points are chosen by its a field: 0 uses pf.feat.pt and
                    // any other value uses stringbase.
                    if (mem.shellbase[j].a == 0)
                    {
                        dst_base = mem.pf.feat.pt;
                    }
                    else
                    {
                        dst_base = mem.stringbase;
                    }

                    // The spec passed to PointInShellSpec must match where the shells' points currently live,
                    // whether in the rebuilt work spec or the original.
                    if (bRebuiltFeaturespec)
                        ispec = mem.workspec;
                    else
                        ispec = mem.pf;

                    if (PointInShellSpec(ref ipt, ref mem.shellbase[j], ispec, dst_base) != 0)
                    {
                        // Candidates are tried in increasing area order, so the break leaves the
                        // smallest enclosing shell in shellno.
                        mem.shellbase[i].shellno = (uint)j;
                        break;
                    }
                }
            }
        }

    }

    // Stitch edges together for each face shell
    internal static int clean_stitchshells(SolriRo.SgShapeRecord newf, SolriRo.clean.OVDATA mem)
    {
        // Depends on clean_findholes having sorted shellbase and set shellno. newf.pt must be
        // large enough for every copied point plus the separators, or Array.Copy throws.
        int localDest, j, origLen, ilastdest;

        // zero out shell structure
        newf.numofpts = 0;
        newf.area = 0.0;
        ah(ref newf.win);

        // go through each outer shell, largest first
        localDest = 0;

        for (j = mem.ishelltop - 1; j >= 0; j--)
        {
			ref SolriRo.SE_SHELL fl = ref mem.shellbase[j];
			// Only positive-area shells start a subshell. The negated test also skips a NaN area.
			if (!(fl.area > 0.0))
				continue;

			uint ishell = (uint)j;
			// The first subshell makes a plain face. Each later one is preceded by a (-1, 0)
			// separator that counts in numofpts. Example: outer shells of 5 and 4 points give
			// numofpts 10.
			if (localDest == 0)
			{
				newf.entity = (int)SolriRo.SGAPI.SG_ENTITY.sg_face_entity;
			}
			else
			{
				// insert the string terminator, and increases size of the subshell
				newf.pt[localDest].x = -1;
				newf.pt[localDest].y = 0;
				localDest++;
				newf.numofpts++;
				newf.entity = (int)SolriRo.SGAPI.SG_ENTITY.sg_face_entity | (int)SolriRo.SGAPI.SG_ENTITY.sg_sf_entity;
			}

            // set up face shell window
			if (newf.win.minx > fl.win.minx)
				newf.win.minx = fl.win.minx;
			if (newf.win.maxx < fl.win.maxx)
				newf.win.maxx = fl.win.maxx;
			if (newf.win.miny > fl.win.miny)
				newf.win.miny = fl.win.miny;
			if (newf.win.maxy < fl.win.maxy)
				newf.win.maxy = fl.win.maxy;

            // stich edges together to make subshell
			origLen = fl.ilast - fl.ifirst + 1;
			switch (fl.a)
			{
				case 0:
					Array.Copy(mem.pf.feat.pt, fl.ifirst, newf.pt, localDest, origLen);
					break;
				case 2:
					Array.Copy(mem.stringbase, fl.ifirst, newf.pt, localDest, origLen);
					break;
			}
			// Areas are summed with their signs, so holes reduce the total. Example: 100 plus a
			// hole of -20 gives 80.
			newf.area += fl.area;
			newf.numofpts += origLen;
			localDest += origLen;

			//search for any holes in subshell.  stich these in as well.
			for (int istart = j - 1; istart >= 0; istart--)
			{
				ref SolriRo.SE_SHELL df = ref mem.shellbase[istart];

				// Holes sort before their container, so only lower indices are searched. A hole is
				// copied only when its shellno names this outer shell and its area is negative.
				if (df.shellno != ishell || !(df.area < 0.0))
					continue;

				origLen = df.ilast-df.ifirst + 1;
				switch (df.a)
				{
					case 0:
						Array.Copy(mem.pf.feat.pt, df.ifirst, newf.pt, localDest, origLen);
						break;
					case 2:
						Array.Copy(mem.stringbase, df.ifirst, newf.pt, localDest, origLen);
						break;
				}
				newf.area += df.area;
				newf.numofpts += origLen;
				localDest += origLen;
			}
		}

        origLen = newf.numofpts;

        if (newf.zpt != null)
        {
            // Clears z values for every point written, separators included.
            Array.Clear(newf.zpt, 0, newf.numofpts);
        }

        if (newf.mval != null)
        {
            long mlow = -1;
            FillLongArray(newf.mval, ref mlow);
        }

        // The method returns 0 in every case; all results are left in newf.
        ilastdest = 0;

        int r = ilastdest;
        return r;
    }

    // Given two entities, test the given relationship
    internal static int TestHybridRelation(int entity1, int entity2, SolriRo.SgsHybridRelation pHRel, byte[] code)
    {
        int ret;
        // The 0x8000 bit makes RunRelationCode run the rule code. A hybrid relation is passed with no
        // intersection-dimension matrix.
        ret = Module.RunRelationCode(entity1, entity2, 0x8000, null, code, pHRel);
        return ret;
    }

    // Given two entities, test the given relationship matrix
    internal static int TestRelationMatrix(int entity1, int entity2, int mask, int[,] sectdims, byte[] code)
    {
        int ret;
        // The caller's mask is passed through unchanged, so when bit 0x8000 is clear and code is
        // not null, RunRelationCode returns 0 without running any code.
        ret = Module.RunRelationCode(entity1, entity2, mask, sectdims, code, null);
        return ret;
    }

    // Given two entities, test the given relationship
    internal static int RunRelationCode(int entity1, int entity2, int mask, int[,] sectdims, byte[] code, SolriRo.SgsHybridRelation pHRel)
    {
        // The opcode handlers take no arguments, so the loop below can only stop through changes
        // to rc, active or icd on this machine object.
        SolriRo.RUNTIME_INFO i = SolriRo.RUNTIME_INFO.GetMachine();
        int iret;

        // Use the model to find one of the given relationships.
        // Set dim depending on the type of the feature.
        if (code == null)
            iret = 1;
        else if ((mask & 0x8000) == 0)
            iret = 0;
        else
        {
            // The entity's low byte minus one selects a dimension: low byte 1 gives 0, 2 or 4
            // gives 1, and 8 gives 2. Any other value returns -2006 before code runs. Example:
            // 0x0104 has low byte 4, so case 3 and dim 1.
            switch ((entity1 & 0xff) - 1)
            {
                case 0:
                    i.dim1 = 0;
                    break;
                case 1:
                case 3:
                    i.dim1 = 1;
                    break;
                case 7:
                    i.dim1 = 2;
                    break;
                case 2:
                case 4:
                case 6:
                default:
                    iret = -2006;
                    return iret;
            }

            switch ((entity2 & 0xff) - 1)
            {
                case 0:
                    i.dim2 = 0;
                    break;
                case 1:
                case 3:
                    i.dim2 = 1;
                    break;
                case 7:
                    i.dim2 = 2;
                    break;
                case 2:
                case 4:
                case 6:
                default:
                    iret = -2006;
                    return iret;
            }
            // set up state
            i.mask = mask;
            // dims is null on the hybrid path.
            i.dims = sectdims;
            i.codebase = code;
            i.icd = 0;
            i.truth = 1;
            // Each call starts from a fresh 256-slot stack, with truth preset to 1.
            i.stack = new int[256];
            i.istack = 0;
            i.active = 1;
            i.rc = 0;
            i.bUseHybridRel = 0;

            if (pHRel != null)
            {
                i.bUseHybridRel = 1;
                i.pHybridRel = pHRel;
            }

            // Runs until an opcode sets rc nonzero, clears active, or a 0 byte is reached. Code
            // without a 0 byte or a stopping opcode reads past the array's end.
            while (i.rc == 0 && i.codebase[i.icd] != 0 && i.active != 0)
            {
                byte ic;
                ic = i.codebase[i.icd];
                i.icd++;

                // Each opcode byte directly indexes the handler table.
                SolriRo.RUNTIME_INFO.s_pOps[ic]();
            }

            // When rc is still 0 at the end, the final truth value becomes the result.
            if (i.rc == 0)
                i.rc = i.truth;

            iret = i.rc;
        }
        return iret;
    }

    // Build a buffer outline around a point, line or face
    internal static int BuildBufferOutline(SolriRo.SgShapeRecord input_feature, double buffer_dist,
        SolriRo.SgSimpleIntPoint[] destination, int max_dest_pts, SolriRo.SE_CIRCLE_TEMPLATE ct, int close_concave_gaps)
    {
        // Returns a negative code on failure, or otherwise the value from du or cd, or the count
        // of points written on the single-segment path.
        SolriRo.OFFSETPT[] offsetbase = null;
        double min_feature_dist, max_feature_dist;
        SolriRo.SgSimpleIntPoint[] temp;
        long user_error_tolerance, ret;
        int i, ilastoffset = 0, noffsets, last_dest_pt;
        SolriRo.SgShapeRecord temp_feat;
        temp_feat = new SolriRo.SgShapeRecord();

        // check entity
        switch (input_feature.entity)
        {
            case (int)SolriRo.SGAPI.SG_ENTITY.sg_point_entity:
            case (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity:
            case (int)SolriRo.SGAPI.SG_ENTITY.sg_face_entity:
                break;
            default:
                return -2006;
        }

        // check for error conditions
        if (buffer_dist < 1.0)
        {
            // Distances below 1 are rejected with the same code as the range check below.
            return -2015;
        }

        temp_feat.op_Assign(input_feature);
        temp_feat.zpt = null;
        temp_feat.mval = null;
        last_dest_pt = max_dest_pts - 1; // save room for last point

        // The window widened by the distance must stay within 0 to 2^53 on both axes. Example:
        // minx 5 with distance 10 gives -5, so -2015 is returned.
        if (temp_feat.win.minx - (long)buffer_dist < 0 || temp_feat.win.miny - (long)buffer_dist < 0 ||
            9007199254740992L - temp_feat.win.maxx < (long)buffer_dist ||
            9007199254740992L - temp_feat.win.maxy < (long)buffer_dist)
        {
            return -2015;
        }

        if (temp_feat.entity == (int)SolriRo.SGAPI.SG_ENTITY.sg_point_entity)
        {
            // A point buffer needs ct.rays + 1 destination slots.
            if (max_dest_pts < ct.rays + 1)
            {
                return -2012;
            }

            SolriRo.SgSimpleIntPoint hold, hold2;
            hold = new SolriRo.SgSimpleIntPoint();

            // Both ends passed to du are the point moved east by the distance rounded to the
            // nearest integer.
            hold.x = temp_feat.pt[0].x + (long)(buffer_dist + 0.5);
            hold.y = temp_feat.pt[0].y;
            hold2 = hold;
            ret = du(ref hold, ref hold2, ref temp_feat.pt[0], buffer_dist, ct, destination, 0, 0);
            return (int)ret;
        }

        if (temp_feat.entity == (int)SolriRo.SGAPI.SG_ENTITY.sg_face_entity)
        {
            // drop the points that follow the closing point of the face
            i = temp_feat.numofpts - 1;
            // Walks back from the last point to the last one equal to pt[0] and drops anything
            // after it. Example: 7 points with pt[4] equal to pt[0] leave 5. With no match, i
            // stops at 0 and the face is rejected.
            while (i > 0 && (temp_feat.pt[i].x != temp_feat.pt[0].x || temp_feat.pt[i].y != temp_feat.pt[0].y))
                i--;
            temp_feat.numofpts = i + 1;

            if (temp_feat.numofpts < 4)
            {
                return -2004;
            }
        }

        // && binds tighter than ||, so this rejects lines under 2 points or faces under 4.
        if (temp_feat.entity == (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity &&
                temp_feat.numofpts < 2 || temp_feat.entity == (int)SolriRo.SGAPI.SG_ENTITY.sg_face_entity &&
                temp_feat.numofpts < 4)
        {
            return -2004;
        }

        temp = new SolriRo.SgSimpleIntPoint[temp_feat.numofpts];

        // reduce number of points in buffer
        min_feature_dist = buffer_dist / 100000;
        if (min_feature_dist < 4.0)
            min_feature_dist = 4.0;

        user_error_tolerance = temp_feat.win.maxx - temp_feat.win.minx;
        ret = temp_feat.win.maxy - temp_feat.win.miny;
        if (ret > user_error_tolerance)
            user_error_tolerance = ret;

        max_feature_dist = user_error_tolerance / 10.0;
        if (max_feature_dist < min_feature_dist)
            min_feature_dist = max_feature_dist;

        if (min_feature_dist < 1.0)
            min_feature_dist = 1.0;

        // co writes the thinned points into temp and returns their count.
        temp_feat.numofpts = co(temp_feat.pt, temp_feat.numofpts, temp, min_feature_dist);

        // ret is used here as the index of the last thinned point.
        ret = temp_feat.numofpts - 1;
        temp_feat.pt = temp;
        // With too few points left, the feature becomes a 2-point line along the window's
        // diagonal, from its min corner to its max corner.
        if (temp_feat.numofpts < 2 || (temp_feat.entity != (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity && temp_feat.numofpts < 4) ||
                input_feature.entity == (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity && temp_feat.pt[0].x == temp_feat.pt[(int)ret].x &&
                temp_feat.pt[0].y == temp_feat.pt[(int)ret].y && temp_feat.numofpts < 4)
        {
            // not enough information - create a bounding box
            temp[0].x = temp_feat.win.minx;
            temp[0].y = temp_feat.win.miny;
            temp[1].x = temp_feat.win.maxx;
            temp[1].y = temp_feat.win.maxy;

            temp_feat.entity = (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity;
            temp_feat.numofpts = 2;
        }
        else
        {
            // A line whose thinned ends coincide and that kept at least 4 points is treated as a
            // face.
            if (input_feature.entity == (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity &&
                    temp_feat.pt[0].x == temp_feat.pt[(int)ret].x && temp_feat.pt[0].y == temp_feat.pt[(int)ret].y)
            {
                // line closes on itself - change entity type to face
                temp_feat.entity = (int)SolriRo.SGAPI.SG_ENTITY.sg_face_entity;
                // ShapeArea's sign gives the ring's direction. A negative area is reversed so the offset
                // pass always sees a positive-area ring.
                temp_feat.area = ShapeArea(temp_feat);
                if (temp_feat.area == 0.0)
                {
                    return -2004;
                }

                if (temp_feat.area < 0.0)
                {
                    ce(temp_feat.pt, 0, (int)ret);
                    temp_feat.area = -temp_feat.area;
                }
            }
        }

        // temp is now temp_feat.pt, so offset radii are measured from the thinned points.
        noffsets = Module.ComputeOffsetPoints(temp_feat, buffer_dist, temp, ref offsetbase, ref ilastoffset);

        if (noffsets < 0)
        {
            return noffsets;
        }

        // noffsets == number of resulting offset points
        ret = 0;

        // Exactly 4 offsets come from a single-segment line, two per side. The outline is offset
        // 0, a du join around pt[1] from offset 1 to 2, then one around pt[0] from offset 3 back
        // to offset 0.
        if (noffsets == 4)
        {
            i = 0;
            ilastoffset = 0; // will be used to index output destination

            destination[ilastoffset] = offsetbase[i].pt;
            ilastoffset++;

            ret = du(ref offsetbase[i + 1].pt, ref offsetbase[i + 2].pt, ref temp_feat.pt[1], buffer_dist, ct, destination, ilastoffset, last_dest_pt);
            ilastoffset = (int)(ilastoffset + ret);
            if (ret == -2012)
            {
                return -2012;
            }

            ret = du(ref offsetbase[i + 3].pt, ref offsetbase[i].pt, ref temp_feat.pt[0], buffer_dist, ct, destination, ilastoffset, last_dest_pt);
            ilastoffset = (int)(ilastoffset + ret);
            if (ret == -2012)
            {
                return -2012;
            }

            ret = ilastoffset;
        }
        else if (noffsets > 4)
        {
            // More offsets are joined by cd, whose result is returned.
            ret = cd(destination, max_dest_pts, ct, buffer_dist, offsetbase, ilastoffset, temp, close_concave_gaps);
        }

        return (int)ret;
    }

    // Compute the offset points around the feature
    internal static int ComputeOffsetPoints(SolriRo.SgShapeRecord feat, double buffer_distance, SolriRo.SgSimpleIntPoint[] centerpoint, ref SolriRo.OFFSETPT[] obase, ref int ilastoff)
    {
        SolriRo.OFFSETPT[] offsetbase;
        int i, j, max_offsets, iinside, iprev, inext, noffsets, ret;
        SolriRo.SgSimpleIntLine boffsets = new SolriRo.SgSimpleIntLine();
        long maxx, maxy, minx, miny;
        ushort edge_point;

        // Faces need two entries per segment plus two extras. Lines walk both sides, so they need
        // twice as many. Example: a 3-point line makes 8 offsets in 14 slots.
        if (feat.entity != (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity)
            max_offsets = 2 * feat.numofpts + 2;
        else
            max_offsets = 4 * feat.numofpts + 2;
        offsetbase = new SolriRo.OFFSETPT[max_offsets];
        obase = offsetbase;
        j = 0;

        iinside = feat.numofpts - 1;
        maxx = feat.pt[0].x;
        minx = maxx;
        maxy = feat.pt[0].y;
        miny = maxy;

        for (i = 1; i <= iinside; i++)
        {
            if (feat.pt[i].x < minx)
                minx = feat.pt[i].x;
            else if (feat.pt[i].x > maxx)
                maxx = feat.pt[i].x;
            if (feat.pt[i].y < miny)
                miny = feat.pt[i].y;
            else if (feat.pt[i].y > maxy)
                maxy = feat.pt[i].y;
        }

        i = 0;
        while (i < iinside)
        {
            // Each segment adds p1 marked as an end, then p2 marked as a join at the next vertex.
            // The join is convex (endpoint) when SideOfLine is positive and concave otherwise.
            OffsetSegment(ref feat.pt[i], ref feat.pt[i + 1], buffer_distance, ref boffsets);
            offsetbase[j].pt = boffsets.p1;
            offsetbase[j].connection = (ushort)SolriRo.SgOffsetConnectionBitmask.sg_offset_end;
            offsetbase[j].edge_point = 0;
            offsetbase[j].centerpoint = (uint)i;
            j++;

            offsetbase[j].pt = boffsets.p2;

            iprev = i;
            i++;
            inext = i + 1;

            if (i >= iinside)
            {
                if (feat.entity == (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity)
                    offsetbase[j].connection = (ushort)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint;
                else
                {
                    // A face's last point repeats pt[0], so the corner at the closing vertex is
                    // judged against pt[1].
                    inext = 1;
                    offsetbase[j].connection = (ushort)((SideOfLine(ref feat.pt[iprev], ref feat.pt[i], ref feat.pt[inext]) > 0.0)
                        ? (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint : (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_concave);
                }
            }
            else
                offsetbase[j].connection = (ushort)((SideOfLine(ref feat.pt[iprev], ref feat.pt[i], ref feat.pt[inext]) > 0.0)
                    ? (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint : (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_concave);

            // centerpoint stores the index of the vertex the join turns around; it is later used
            // to look up radii.
            offsetbase[j].centerpoint = (uint)i;

            if (offsetbase[j].connection == (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint)
            {
                // Convex joins that lie on the bounding box are marked as edge points. The
                // rotation in RotateOffsets uses these so the outline starts on its outer extent.
                if (feat.pt[i].x == minx || feat.pt[i].x == maxx || feat.pt[i].y == miny || feat.pt[i].y == maxy)
                    edge_point = 1;
                else
                    edge_point = 0;
            }
            else
                edge_point = 0;
            offsetbase[j].edge_point = edge_point;

            j++;
        }

        if (feat.entity == (int)SolriRo.SGAPI.SG_ENTITY.sg_line_entity)
        {
            // The backward walk offsets reversed segments, producing the line's other side. The
            // join at pt[0] is always an endpoint, giving it a cap.
            while (i > 0)
            {
                OffsetSegment(ref feat.pt[i], ref feat.pt[i - 1], buffer_distance, ref boffsets);
                offsetbase[j].pt = boffsets.p1;
                offsetbase[j].connection = (ushort)SolriRo.SgOffsetConnectionBitmask.sg_offset_end;
                offsetbase[j].edge_point = 0;
                offsetbase[j].centerpoint = (uint)i;
                j++;

                offsetbase[j].pt = boffsets.p2;

                iprev = i;
                i--;
                inext = i - 1;

                if (i <= 0)
                    offsetbase[j].connection = (ushort)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint;
                else
                    offsetbase[j].connection = (ushort)((SideOfLine(ref feat.pt[iprev], ref feat.pt[i], ref feat.pt[inext]) > 0.0)
                        ? (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint : (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_concave);

                offsetbase[j].centerpoint = (uint)i;

                if (offsetbase[j].connection == (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint)
                {
                    if (feat.pt[i].x == minx || feat.pt[i].x == maxx || feat.pt[i].y == miny || feat.pt[i].y == maxy)
                        edge_point = 1;
                    else
                        edge_point = 0;
                }
                else
                    edge_point = 0;
                offsetbase[j].edge_point = edge_point;

                j++;
            }
        }

        ilastoff = j;

        noffsets = j;
        // Four or fewer offsets are returned without rotating or closing the ring.
        if (noffsets <= 4)
            ret = noffsets;
        else
        {
            // RotateOffsets always returns 0, so this branch always goes on to close the ring of offsets.
            max_offsets = Module.RotateOffsets(offsetbase, j);
            if (max_offsets != 0)
                ret = max_offsets;
            else
            {
                // copy element 0 to element ilastoff, but don't count the copy
                offsetbase[j] = offsetbase[0];

                // Offset 0 can only be an endpoint when RotateOffsets moved an edge point there.
                // Its vertex then lies on the bounding box, so one of the four branches below
                // applies.
                if (offsetbase[0].connection == (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint)
                {
                    // push the first offset point out to the buffer extent
                    SolriRo.SgSimpleIntPoint holdpoint;
                    long iroffset;

                    iroffset = (long)(buffer_distance + 0.5);

                    holdpoint = feat.pt[(int)offsetbase[0].centerpoint];

                    // Moves the vertex outward along the first box side it lies on, checking minx,
                    // maxx, miny, maxy in that order. Example: vertex (0,5) on minx with distance
                    // 9.6 becomes (-10,5).
                    if (holdpoint.x == minx)
                        holdpoint.x = holdpoint.x - iroffset;
                    else if (holdpoint.x == maxx)
                        holdpoint.x = holdpoint.x + iroffset;
                    else if (holdpoint.y == miny)
                        holdpoint.y = holdpoint.y - iroffset;
                    else if (holdpoint.y == maxy)
                        holdpoint.y = holdpoint.y + iroffset;

                    if (offsetbase[0].pt.x != holdpoint.x || offsetbase[0].pt.y != holdpoint.y)
                    {
                        // The old first offset stays at the old index j, and the moved point is
                        // copied again at j + 1 to close the ring. This adds one counted offset.
                        offsetbase[0].pt = holdpoint;
                        j++;
                        noffsets++;
                        offsetbase[j] = offsetbase[0];
                    }
                }

                ilastoff = j;

                // Compute connection point radii
                for (i = 0; i < ilastoff; i++)
                {
                    if (offsetbase[i].connection == (int)SolriRo.SgOffsetConnectionBitmask.sg_offset_endpoint)
                    {
                        offsetbase[i].radius = PointDistance(ref centerpoint[(int)offsetbase[i].centerpoint], ref offsetbase[i].pt);
                    }
                }
                ret = noffsets;
            }
        }

        return ret;
    }

    // Rotate the offsets so that the first edge point comes first.
    internal static int RotateOffsets(SolriRo.OFFSETPT[] offsetbase, int ilastoffset)
    {
        // Rotates the first ilastoffset entries left so the first edge point lands at index 0.
        // Example: with the edge point at 3 of 8, entries 0 to 2 move to 5 to 7. With no edge
        // point, i reaches ilastoffset and the copies leave the order unchanged.
        int i;
        SolriRo.OFFSETPT[] hld;

        i = 0;
        while (i < ilastoffset && offsetbase[i].edge_point == 0)
            i++;

        if (i > 0)
        {
            // move the leading offsets to the end
            hld = new SolriRo.OFFSETPT[i];
            Array.Copy(offsetbase, hld, i);
            Array.Copy(offsetbase, i, offsetbase, 0, ilastoffset - i);
            Array.Copy(hld, 0, offsetbase, ilastoffset - i, i);
        }

        // The method returns 0 in every case.
        i = 0;
        
        return i;
    }
}
