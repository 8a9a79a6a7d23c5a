using System;
using SolriRo;
using SolriRo.clean;

internal partial class Module
{
	// Builds the polygon structure for a selfoverlaid polygon and
	// collects all interior intersections.
	internal static int ov_findselfintersections(SgShapeRecord primary, OVDATA mem)
	{
		mem.touching = 0;

		// preprocessing - bldpolystruct
		mem.pf.feat = primary;

		int result = bldpolystruct(mem.pf, null);
		if (result != 0)
		{
			return result;
		}

		// find all footprints
		int nummarks = System.Math.Min(50000, primary.numofpts * 4);
		mem.markbase1 = new byte[primary.numofpts];
		mem.ipbase = new INTERSECTPOINT[nummarks];
		mem.iintersect_point = 0;

		ovselflinetestdata ud = new ovselflinetestdata();
		ud.m_ov = mem;

		usertestDelegate he = new usertestDelegate(ud.linetest);
		// The sweep calls linetest for every candidate pair of lines, and that callback fills
		// ipbase through ov_recordintersect.
		result = drv_sweep(mem.pf, mem.pf, he, 0);

		if (result != 0)
		{
			return result;
		}

		// check for touch concerns on the input shells
		int ishell;

		for (ishell = mem.pf.ifirstshell; ishell < mem.pf.ilastshell; ++ishell)
		{
			ref var shell = ref mem.pf._shells[ishell];
			if (shell.sected != 0)
			{
				// A crossed shell that lacks either flag means rings touch rather than cross
				// cleanly. This is only noted in mem.touching; the loop still marks every shell as
				// type 1.
				if (shell.flag1 == 0 || shell.flag2 == 0)
				{
					mem.touching = 1;
				}
			}
			shell.type = 1;
		}

		return 0;
	}

	// records an intersection found on a line
	internal static int ov_recordintersect(
			  ref SgSimpleIntPoint pt,
			  int ipt,
			  ref SgSimpleIntLine line,
			  int iline,
			  int ptype,
			  OVDATA mem)
	{
		mem.ipbase[mem.iintersect_point].frompt = line.p1;
		mem.ipbase[mem.iintersect_point].ifrompt = iline;
		mem.ipbase[mem.iintersect_point].ip = pt;
		mem.iintersect_point++;

		// Bit 1 marks the point as the start of a broken line. ov_buildldex and ov_bothconpoints
		// mask marks with 6, so this bit never changes the run grouping there.
		mem.markbase1[ipt] |= 1;

		return 1;
	}

	// builds the doubly linked ldex structures from the shells,
	// breaking the lines at the observed intersects
	internal static int ov_buildldex(OVDATA mem)
	{
		// sort intersections
		if (mem.iintersect_point >= 2)
		{
			var ic = new ovSorter();
			// Sorting brings equal entries together, which the compaction below relies on. Only
			// the first iintersect_point entries hold data, so the sort is limited to that range.
			System.Array.Sort<INTERSECTPOINT>(mem.ipbase, 0, mem.iintersect_point, ic);

			// make them unique
			int i = 0;
			// In-place compaction: i is the last kept entry, and a later entry is copied down only
			// when its line index or point differs from entry i.
			for (int lower = i + 1; lower < mem.iintersect_point; lower++)
			{
				if (mem.ipbase[i].ifrompt != mem.ipbase[lower].ifrompt ||
					mem.ipbase[i].ip.x != mem.ipbase[lower].ip.x ||
					mem.ipbase[i].ip.y != mem.ipbase[lower].ip.y)
				{
					i++;
					if (i < lower)
					{
						mem.ipbase[i] = mem.ipbase[lower];
					}
				}
			}

			// After compaction the count is the number of unique entries. For example, keys
			// A,A,B,C,C leave three entries.
			mem.iintersect_point = i + 1;
		}

		// allocate ldex structures
		int nosegs = mem.iintersect_point;
		int nodouble = ov_bothconpoints(mem);
		// Each intersection splits a segment into two pieces and every piece is stored twice, once
		// per direction, so the factor 4 leaves room for both. For example, 3 intersections and 5
		// runs give (3*2+5)*4 = 44 entries.
		int nldex = (nosegs * 2 + nodouble) * 4;
		mem.ldexbase = new OV_LDEX[nldex];

		mem.ipstringbase = new SgSimpleIntPoint[nosegs * 3];

		SE_SHELL[] pbfa = mem.pf._shells;
		int nisofshells = 0;
		int maxverts = 0;

		for (int si = mem.pf.ifirstshell; si < mem.pf.ilastshell; ++si)
		{
			ref var shell = ref pbfa[si];
			if (shell.type == 0)
			{
				shell.type = 1;
			}
			maxverts += shell.ilast - shell.ifirst + 1;
			nisofshells++;
		}

		// allocate shell structures
		mem.shellbase = new SE_SHELL[2 * nisofshells + nodouble / 2 + nosegs];

		// allocated, refined intersection points
		mem.stringbase = new SgSimpleIntPoint[(nosegs + nodouble + maxverts) * 2];

		// build doubly linked ldex (lambda, external) structures
		mem.ildextop = 0;

		int numldex = 0;
		mem.ishelltop = 0;
		int ib1_intersect_point = 0;
		int istringtop = 0;

		// match new intersection points with "real" lines' points
		SgSimpleIntPoint[] pointlist = mem.pf.feat.pt;

		// marks of the points
		byte[] aptype = mem.markbase1;

		// shells
		SE_SHELL[] sb = mem.pf._shells;

		// compute intersect for each shell
		for (int si = mem.pf.ifirstshell; si < mem.pf.ilastshell; ++si)
		{
			ref var shell = ref sb[si];
			// An uncrossed shell is copied straight to the output only when flag1 is zero.
			// Otherwise it is dropped here.
			if (shell.sected == 0)
			{
				if (shell.flag1 == 0)
				{
					// shell without intersections is kept as it is
					ref var sb_shellbase = ref mem.shellbase[mem.ishelltop];
					mem.ishelltop++;

					sb_shellbase = sb[si];
				}
				continue;
			}

			// Shells that carry both flags are skipped, so they produce no pieces.
			if (shell.flag1 != 0 && shell.flag2 != 0)
			{
				continue;
			}

			// FIND ALL BREAKS on this line
			int ikeep = shell.ilast;
			int ifirst = shell.ifirst;

			// Intersections are sorted by line index, so one cursor moves forward across all
			// shells and never rewinds.
			while (ib1_intersect_point < mem.iintersect_point && mem.ipbase[ib1_intersect_point].ifrompt < ifirst)
			{
				ib1_intersect_point++;
			}

			// break all lines into OV_LDEX
			while (ifirst < shell.ilast)
			{
				// is this line broken?
				if (ib1_intersect_point < mem.iintersect_point &&
					ifirst == mem.ipbase[ib1_intersect_point].ifrompt)
				{
					// front point
					int ilt3_istringbase = istringtop;
					mem.ipstringbase[istringtop] = pointlist[ifirst];
					istringtop++;

					// intersection on the front point itself
					if (ov_pcompint(ref pointlist[ifirst], ref mem.ipbase[ib1_intersect_point].ip) == 0)
					{
						ib1_intersect_point++;
					}

					while (ib1_intersect_point < mem.iintersect_point && mem.ipbase[ib1_intersect_point].ifrompt == ifirst)
					{
						// pull the matching stuff up
						ref var mem_ipstringbase = ref mem.ipstringbase[istringtop];
						mem_ipstringbase = mem.ipbase[ib1_intersect_point].ip;

						ib1_intersect_point++;
						istringtop++;
					}

					// take care of the end point of the line
					ifirst++;
					// The end point is appended only when it differs from the last intersection.
					// Otherwise istringtop steps back so the loop below does not build an empty
					// final piece.
					if (ov_pcompint(ref pointlist[ifirst], ref mem.ipstringbase[istringtop - 1]) != 0)
					{
						ref var mem_ipstringbase = ref mem.ipstringbase[istringtop];
						mem_ipstringbase = pointlist[ifirst];
					}
					else
					{
						istringtop--;
					}

					// now make the "lines" (really, its just sections of a single line)
					for (; ilt3_istringbase < istringtop; ilt3_istringbase++)
					{
						ref var _mem_ldexbase = ref mem.ldexbase[numldex];
						ref var _mem_ldexbase_numldex1 = ref mem.ldexbase[numldex + 1];

						_mem_ldexbase.a = 2;
						_mem_ldexbase.ip1 = ilt3_istringbase;
						_mem_ldexbase.ip2 = ilt3_istringbase + 1;

						// imid is the end that compares greater by ov_pcompint. The sort comparers
						// use it to order pieces that share the same points.
						SgSimpleIntPoint pti6 = _mem_ldexbase.p2(mem);
						SgSimpleIntPoint pti = _mem_ldexbase.p1(mem);

						if (ov_pcompint(ref pti, ref pti6) < 0)
						{
							_mem_ldexbase.imid = _mem_ldexbase.ip2;
						}
						else
						{
							_mem_ldexbase.imid = _mem_ldexbase.ip1;
						}

						_mem_ldexbase.@is = shell.type;
						_mem_ldexbase.not = 0;
						_mem_ldexbase.sected = shell.sected;
						_mem_ldexbase.selfonly = shell.flag2;

						// The reverse twin copies every field and then swaps its ends. Its inside
						// flag moves to not and is becomes 0, so the two sides of one edge carry
						// opposite roles.
						_mem_ldexbase_numldex1 = _mem_ldexbase;

						_mem_ldexbase_numldex1.ip1 = _mem_ldexbase.ip2;
						_mem_ldexbase_numldex1.ip2 = _mem_ldexbase.ip1;
						_mem_ldexbase_numldex1.not = _mem_ldexbase.@is;
						_mem_ldexbase_numldex1.@is = 0;

						numldex += 2;
					}

					// adjust to regular index style
					istringtop++;
				}
				else if (pointlist[ifirst].x != pointlist[ifirst + 1].x ||
						 pointlist[ifirst].y != pointlist[ifirst + 1].y)
				{
					// front, but, not degen or repeated

					ref var _mem_ldexbase = ref mem.ldexbase[numldex];
					ref var _mem_ldexbase_numldex1 = ref mem.ldexbase[numldex + 1];
					_mem_ldexbase_numldex1.a = _mem_ldexbase.a = 0;

					int itempmarkbase = ifirst;

					// stringbase
					_mem_ldexbase.ip1 = ifirst;

					ifirst++;
					_mem_ldexbase.sected = shell.sected;
					_mem_ldexbase.selfonly = shell.flag2;

					// find all the others "ilk" in this segment
					byte ab = (byte)(aptype[itempmarkbase] & 6); // mask to the significant bits
					itempmarkbase++;

					// keep going until there is a change in form
					while (itempmarkbase < ikeep && aptype[itempmarkbase] == ab
						&& (ib1_intersect_point >= mem.iintersect_point || ifirst != mem.ipbase[ib1_intersect_point].ifrompt))
					{
						ifirst++;
						itempmarkbase++;
					}

					if (ab == 2)
					{
						if (shell.type != 1)
						{
							// Runs marked 2 or 4 are kept only on type 1 shells. Elsewhere the run
							// is dropped and the loop resumes at the advanced ifirst.
							continue;
						}

						_mem_ldexbase.@is = 3;
						_mem_ldexbase.not = 0;
					}
					else if (ab == 4)
					{
						if (shell.type != 1)
						{
							continue;
						}

						_mem_ldexbase.@is = 1;
						_mem_ldexbase.not = 2;
					}
					else
					{
						_mem_ldexbase.@is = shell.type;
						_mem_ldexbase.not = 0;
					}

					// the line ends on its own first point
					SgSimpleIntPoint point = _mem_ldexbase.p1(mem);

					// The run came back to its own start point. A closed run shorter than three
					// steps is discarded, and a longer one gives up its last step so the piece
					// does not end on its start.
					if (point.x == pointlist[ifirst].x)
					{
						SgSimpleIntPoint point1 = _mem_ldexbase.p1(mem);
						if (point1.y == pointlist[ifirst].y)
						{
							// so we eliminate "too small" lines
							if (ifirst - _mem_ldexbase.ip1 < 3)
							{
								continue;
							}
							ifirst--;
						}
					}

					_mem_ldexbase.ip2 = ifirst;

					// midpoint for segment vector
					SgSimpleIntPoint pti4 = _mem_ldexbase.p2(mem);
					SgSimpleIntPoint pti1 = _mem_ldexbase.p1(mem);

					// imid is one step in from the larger end, so the sort has a real neighbouring
					// vertex for direction.
					if (ov_pcompint(ref pti1, ref pti4) < 0)
					{
						_mem_ldexbase.imid = _mem_ldexbase.ip1 + 1;
					}
					else
					{
						_mem_ldexbase.imid = _mem_ldexbase.ip2 - 1;
					}

					// ok now flip it
					_mem_ldexbase_numldex1 = _mem_ldexbase;

					_mem_ldexbase_numldex1.ip1 = _mem_ldexbase.ip2;
					_mem_ldexbase_numldex1.ip2 = _mem_ldexbase.ip1;
					_mem_ldexbase_numldex1.not = _mem_ldexbase.@is;
					_mem_ldexbase_numldex1.@is = _mem_ldexbase.not;

					numldex += 2;
				}
				else
				{
					// ok to just lose repeated and pure degen points
					ifirst++;
				}
			}
		}

		// flag the actual used ending of the linear structure for sort comp
		mem.ildextop = numldex;

		return 0;
	}

	// counts the runs of equally marked points on all shells
	internal static int ov_bothconpoints(OVDATA mem)
	{
		int count = 0;
		SE_SHELL[] shells = mem.pf._shells;
		byte[] marks = mem.markbase1;

		for (int si = mem.pf.ifirstshell; si < mem.pf.ilastshell; si++)
		{
			int ipt = shells[si].ifirst;
			int ilast = shells[si].ilast;
			// Each shell reserves two extra slots, then one per run of equal masked marks.
			count += 2;

			while (ipt < ilast)
			{
				byte mark = (byte)(marks[ipt] & 6);
				ipt++;

				while (ipt < ilast && marks[ipt] == mark)
				{
					ipt++;
				}

				count++;
			}
		}

		return count;
	}

	// merges shared lines, sorts the lines radially about each vertex
	// and links every line to the next one around the vertex
	internal static int prelease_manifoldingnext(OVDATA mem)
	{
		OV_LDEX[] local2 = new OV_LDEX[100];
		OV_VECT[] pva = new OV_VECT[100];

		// Four entries, one segment in both directions for each of two pieces, are needed before
		// anything can be sorted meaningfully.
		if (mem.ildextop < 4)
		{
			// 1 degenerate seg is the minimum possible
			return -2000;
		}

		ovLbcomp ldesort1 = new ovLbcomp();
		ldesort1.m = mem;
		System.Array.Sort<OV_LDEX>(mem.ldexbase, 0, mem.ildextop, ldesort1);

		ovVcomp vcomp = new ovVcomp();

		// ** phase 2 = merge lines lying on each other

		int ldindex = 0;
		int iwrite = 0;
		int ifullengthpatch = 0;

		// Entries that compare equal after the sort lie on top of each other. Their is/not counts
		// are netted against each other, and the result is kept as one entry.
		for (int tempnext2 = 0; tempnext2 < mem.ildextop; tempnext2 += ifullengthpatch)
		{
			int ptemp;
			for (ptemp = tempnext2 + 1; ptemp < mem.ildextop; ptemp++)
			{
				if (ldesort1.Compare(mem.ldexbase[tempnext2], mem.ldexbase[ptemp]) != 0)
				{
					break;
				}
			}

			// opposing side counts of the shared lines cancel each other
			ifullengthpatch = ptemp - tempnext2;
			if (ifullengthpatch > 1)
			{
				int currentcountnot = 0;
				int currentcountis = 0;
				int specialcountnot = 0;
				int specialcountis = 0;

				for (int nnext = tempnext2; nnext < ptemp; nnext++)
				{
					if ((mem.ldexbase[nnext].not & 1) != 0)
					{
						currentcountnot++;
					}
					if ((mem.ldexbase[nnext].not & 2) != 0)
					{
						specialcountnot++;
					}
					if ((mem.ldexbase[nnext].@is & 1) != 0)
					{
						currentcountis++;
					}
					if ((mem.ldexbase[nnext].@is & 2) != 0)
					{
						specialcountis++;
					}
				}

				if (currentcountnot > currentcountis)
				{
					currentcountnot -= currentcountis;
					currentcountis = 0;
				}
				else if (currentcountnot < currentcountis)
				{
					currentcountis -= currentcountnot;
					currentcountnot = 0;
				}

				if (specialcountnot > specialcountis)
				{
					specialcountnot -= specialcountis;
					specialcountis = 0;
				}
				else if (specialcountnot < specialcountis)
				{
					specialcountis -= specialcountnot;
					specialcountnot = 0;
				}

				// When both sides still count after netting, the side cannot be decided, so both
				// are cleared.
				if (currentcountis != 0 && currentcountnot != 0)
				{
					// no information
					currentcountis = 0;
					currentcountnot = 0;
				}

				// no information
				if (specialcountis != 0 && specialcountnot != 0)
				{
					specialcountis = 0;
					specialcountnot = 0;
				}

				mem.ldexbase[tempnext2].not = 0;
				mem.ldexbase[tempnext2].@is = 0;
				if (currentcountis != 0)
				{
					mem.ldexbase[tempnext2].@is |= 1;
				}
				if (specialcountis != 0)
				{
					mem.ldexbase[tempnext2].@is |= 2;
				}
				if (currentcountnot != 0)
				{
					mem.ldexbase[tempnext2].not |= 1;
				}
				if (specialcountnot != 0)
				{
					mem.ldexbase[tempnext2].not |= 2;
				}

				// nothing left over from full length sharing
				if (mem.ldexbase[tempnext2].@is == 0 && mem.ldexbase[tempnext2].not == 0)
				{
					continue; // it get's skipped now
				}
			}

			// keep the unique line
			if (iwrite < tempnext2)
			{
				ref var mem_ldexbase = ref mem.ldexbase[iwrite];
				mem_ldexbase = mem.ldexbase[tempnext2];
			}

			// update to a general index scheme
			mem.ldexbase[iwrite].index = ldindex;
			ldindex++;
			mem.ldexbase[iwrite].canned = 0;
			mem.ldexbase[iwrite].used = 0;

			iwrite++;
		}

		mem.ildextop = iwrite;

		if (mem.ildextop < 4)
		{
			// 1 degenerate seg is the minimum possible
			return -2000;
		}

		// ** phase 3 = vectors at degenerate vertices

		int ktemp = 0;
		do
		{
			// count comparable vertices (the whole ldex array is sorted for this)
			int ne = ktemp;
			ktemp++;

			while (ktemp < mem.ildextop)
			{
				if (mem.ldexbase[ne].p2(mem).x != mem.ldexbase[ktemp].p2(mem).x ||
					mem.ldexbase[ne].p2(mem).y != mem.ldexbase[ktemp].p2(mem).y)
				{
					break;
				}
				ktemp++;
			}

			int i = ktemp - ne;
			// Each vertex must end at least two lines. A lone line means the ring is open.
			if (i < 2)
			{
				return -666;
			}

			// --- case of only 2
			if (i == 2)
			{
				// With exactly two lines meeting, each simply links to the other by trading index.
				int swap = mem.ldexbase[ne].index;
				mem.ldexbase[ne].index = mem.ldexbase[ne + 1].index;
				mem.ldexbase[ne + 1].index = swap;

				mem.ldexbase[ne].type = mem.ldexbase[ne].@is;
				mem.ldexbase[ne + 1].type = mem.ldexbase[ne + 1].@is;
				continue;
			}

			int im = 0;
			for (int ptemp = ne; ptemp < ktemp; ptemp++, im++)
			{
				// store away: x coord is just index
				pva[im].iline = ptemp;
				// The direction is measured from the end vertex toward the neighbouring point
				// inside the line, with the step depending on which way the line runs through the
				// string.
				int ln_lastpoint = mem.ldexbase[ptemp].ip2 <= mem.ldexbase[ptemp].ip1 ?
					mem.ldexbase[ptemp].ip2 + 1 :
					mem.ldexbase[ptemp].ip2 - 1;

				// store away the angle
				SgSimpleIntPoint pti = mem.ldexbase[ptemp].pi(ln_lastpoint, mem);
				double dx = pti.x - mem.ldexbase[ptemp].p2(mem).x;
				double dy = pti.y - mem.ldexbase[ptemp].p2(mem).y;

				// Atan2 gives angles in (-pi, pi]. Sorting by angle orders the lines around the
				// vertex.
				pva[im].vector = System.Math.Atan2(dy, dx);
			}

			System.Array.Sort<OV_VECT>(pva, 0, i, vcomp);

			// two vectors in the same direction can't be resolved
			for (int ii = 0; ii < i - 1; ++ii)
			{
				// Two lines leaving a vertex at the same angle cannot be ordered, so the call
				// fails.
				if (pva[ii].vector == pva[ii + 1].vector)
				{
					return -777;
				}
			}

			int nlocal = 0;
			for (int ii = 0; ii < i; ++ii)
			{
				local2[nlocal++] = mem.ldexbase[pva[ii].iline];
			}

			// The copy at nlocal wraps around so the last line links to the first. The local
			// buffers hold 100 entries, and a vertex with more lines would overflow them.
			local2[nlocal] = local2[0];

			byte jm = 0;
			byte em = 0;

			// The first pass only primes jm and em with the state left after one full turn. The
			// second pass then starts from that state, so the first line sees its real
			// predecessor.
			for (int il = 0; il < nlocal; ++il)
			{
				local2[il].index = local2[il + 1].index;

				if ((local2[il].@is & 1) != 0)
				{
					jm = 1;
				}
				else if ((local2[il].not & 1) != 0)
				{
					jm = 0;
				}
				if ((local2[il].@is & 2) != 0)
				{
					em = 1;
				}
				else if ((local2[il].not & 2) != 0)
				{
					em = 0;
				}
			}

			for (int il = 0; il < nlocal; ++il)
			{
				local2[il].type = local2[il].@is;
				byte dm = local2[il].not;

				if ((dm & 1) != 0)
				{
					jm = 0;
				}
				if ((dm & 2) != 0)
				{
					em = 0;
				}

				int type = local2[il].type;

				// A line whose type is still partly open takes the other flag from the lines
				// before it. Type 3 means both flags are seen around this vertex.
				switch (type)
				{
					case 0:
						if (dm == 1 && em != 0)
						{
							local2[il].type = 2;
						}
						else if (dm == 2 && jm != 0)
						{
							local2[il].type = 1;
						}
						break;
					case 1:
						if (em != 0)
						{
							local2[il].type = 3;
						}
						break;
					case 2:
						if (jm != 0)
						{
							local2[il].type = 3;
						}
						break;
				}

				if ((local2[il].@is & 1) != 0)
				{
					jm = 1;
				}
				if ((local2[il].@is & 2) != 0)
				{
					em = 1;
				}
			}

			// replace the structure back in the main array
			int ld = 0;
			while (ne < ktemp)
			{
				mem.ldexbase[ne] = local2[ld];

				ld++;
				ne++;
			}
		}
		while (ktemp < mem.ildextop);

		ovLfcomp OV_LDEXbackward = new ovLfcomp();
		OV_LDEXbackward.m = mem;

		// The sort is put back into the order that ov_search_ldexarray and the index links expect.
		System.Array.Sort<OV_LDEX>(mem.ldexbase, 0, mem.ildextop, OV_LDEXbackward);

		return 0;
	}

	// sorts the lines radially about each vertex and links every line
	// to the next one around the vertex, keeping all lines
	internal static int uservdebug(OVDATA mem)
	{
		OV_LDEX[] local2 = new OV_LDEX[100];
		OV_VECT[] pva = new OV_VECT[100];

		if (mem.ildextop < 4)
		{
			return -2000;
		}

		ovLbcomp ldesort1 = new ovLbcomp();
		ldesort1.m = mem;
		System.Array.Sort<OV_LDEX>(mem.ldexbase, 0, mem.ildextop, ldesort1);

		ovVcomp vcomp = new ovVcomp();

		int ldindex = 0;
		int tempnext2;
		// This debug pass gives each line an index and links lines around each vertex without
		// merging any.
		for (tempnext2 = 0; tempnext2 < mem.ildextop; tempnext2++)
		{
			mem.ldexbase[tempnext2].index = ldindex;
			ldindex++;
			mem.ldexbase[tempnext2].canned = 0;
			mem.ldexbase[tempnext2].used = 0;
		}

		mem.ildextop = tempnext2;

		int ktemp = 0;
		do
		{
			int ne = ktemp;
			ktemp++;

			while (ktemp < mem.ildextop)
			{
				if (mem.ldexbase[ne].p2(mem).x != mem.ldexbase[ktemp].p2(mem).x ||
					mem.ldexbase[ne].p2(mem).y != mem.ldexbase[ktemp].p2(mem).y)
				{
					break;
				}
				ktemp++;
			}

			int i = ktemp - ne;
			if (i < 2)
			{
				return -666;
			}

			if (i == 2)
			{
				int swap = mem.ldexbase[ne].index;
				mem.ldexbase[ne].index = mem.ldexbase[ne + 1].index;
				mem.ldexbase[ne + 1].index = swap;
				continue;
			}

			int im = 0;
			for (int ptemp = ne; ptemp < ktemp; ptemp++, im++)
			{
				pva[im].iline = ptemp;
				int ln_lastpoint = mem.ldexbase[ptemp].ip2 <= mem.ldexbase[ptemp].ip1 ?
					mem.ldexbase[ptemp].ip2 + 1 :
					mem.ldexbase[ptemp].ip2 - 1;

				SgSimpleIntPoint pti = mem.ldexbase[ptemp].pi(ln_lastpoint, mem);
				double dx = pti.x - mem.ldexbase[ptemp].p2(mem).x;
				double dy = pti.y - mem.ldexbase[ptemp].p2(mem).y;

				pva[im].vector = System.Math.Atan2(dy, dx);
			}

			System.Array.Sort<OV_VECT>(pva, 0, i, vcomp);

			for (int ii = 0; ii < i - 1; ++ii)
			{
				if (pva[ii].vector == pva[ii + 1].vector)
				{
					return -777;
				}
			}

			int nlocal = 0;
			for (int ii = 0; ii < i; ++ii)
			{
				local2[nlocal++] = mem.ldexbase[pva[ii].iline];
			}

			local2[nlocal] = local2[0];

			for (int il = 0; il < nlocal; ++il)
			{
				local2[il].index = local2[il + 1].index;
			}

			int ld = 0;
			while (ne < ktemp)
			{
				mem.ldexbase[ne] = local2[ld];

				ld++;
				ne++;
			}
		}
		while (ktemp < mem.ildextop);

		ovLfcomp OV_LDEXbackward = new ovLfcomp();
		OV_LDEXbackward.m = mem;

		System.Array.Sort<OV_LDEX>(mem.ldexbase, 0, mem.ildextop, OV_LDEXbackward);

		return 0;
	}

	// get the ldex list into "manifold" state
	internal static int ov_manifold(OVDATA mem)
	{
		OV_LDEX verthack = default(OV_LDEX);

		int ktemp = prelease_manifoldingnext(mem);
		if (ktemp != 0)
		{
			return ktemp;
		}

		ovLfcomp ldesort = new ovLfcomp();
		ldesort.m = mem;

		int build = 0;
		int tempnext = 0;

		while (true)
		{
			// skip dealt with items
			while (tempnext < mem.ildextop
				&& (mem.ldexbase[tempnext].used != 0 || mem.ldexbase[tempnext].type == 0))
			{
				tempnext++;
			}

			// done?
			if (tempnext >= mem.ildextop)
			{
				break;
			}

			int used = tempnext;
			byte cycletype = 0;

			do
			{
				// trace that we ever saw this side
				cycletype |= mem.ldexbase[tempnext].type;
				mem.ldexbase[tempnext].used = 1;

				tempnext = mem.ldexbase[tempnext].index;
			}
			while (tempnext != used);

			do
			{
				bool patchit;
				// A cycle that saw both types cans every line not fully inside both. Otherwise it
				// cans lines that have an outside flag, together with their reverse twins.
				if (cycletype == 3)
				{
					patchit = mem.ldexbase[tempnext].@is != 3;
				}
				else
				{
					patchit = mem.ldexbase[tempnext].not != 0;
				}

				if (patchit)
				{
					verthack.a = mem.ldexbase[tempnext].a;
					verthack.ip1 = mem.ldexbase[tempnext].ip2;
					verthack.ip2 = mem.ldexbase[tempnext].ip1;
					verthack.imid = mem.ldexbase[tempnext].imid;

					int patch = ov_search_ldexarray(ref verthack, ldesort, mem);
					mem.ldexbase[patch].canned = 1;
					mem.ldexbase[tempnext].canned = 1;
					build = 1;
				}

				tempnext = mem.ldexbase[tempnext].index;
			}
			while (tempnext != used);

			tempnext++;
		}

		if (build != 0)
		{
			if (sortmultandrec_usingovdebug(mem) != 0)
			{
				// A failure is tolerated if some shells were already written.
				return mem.ishelltop <= 0 ? -2000 : 0;
			}

			int ne = uservdebug(mem);

			if (ne != 0)
			{
				return ne == -2000 ? (mem.ishelltop <= 0 ? -2000 : 0) : ne;
			}
		}
		else
		{
			// no vectors needed patching

			// wipe out the basic usage flags
			int patch = 0;

			// Cycle tracing set the used flags, and they must be cleared before ov_placeloopsfirst
			// walks again.
			while (patch < mem.ildextop)
			{
				mem.ldexbase[patch].used = 0;
				++patch;
			}
		}

		// place all the loops, with orientations
		return ov_placeloopsfirst(mem);
	}

	// walks the linked ldex cycles and writes each one out as a shell
	internal static int ov_placeloopsfirst(OVDATA mem)
	{
		int sal_stringtop = 0;
		int tmp = mem.ishelltop;
		int ln_vtstart = 0;

		while (true)
		{
			// skip dealt with items
			while (ln_vtstart < mem.ildextop
				&& (mem.ldexbase[ln_vtstart].used != 0 || mem.ldexbase[ln_vtstart].type == 0))
			{
				ln_vtstart++;
			}

			if (ln_vtstart >= mem.ildextop)
			{
				mem.ishelltop = tmp;
				return 0;
			}

			// store the structure place
			ref var pzshellbase = ref mem.shellbase[tmp];
			pzshellbase.a = 2;
			pzshellbase.ifirst = sal_stringtop;
			int ashell_start = ln_vtstart;
			pzshellbase.type = 0;

			do
			{
				pzshellbase.type |= mem.ldexbase[ln_vtstart].type;
				mem.ldexbase[ln_vtstart].used = 1;

				int ortind = mem.ldexbase[ln_vtstart].ip1;

				// Points are copied from ip1 up to ip2, or down to it, excluding ip2. The next
				// line starts there, so shared vertices are written only once.
				if (ortind < mem.ldexbase[ln_vtstart].ip2)
				{
					while (ortind < mem.ldexbase[ln_vtstart].ip2)
					{
						// write down all the points of the line
						SgSimpleIntPoint poi = mem.ldexbase[ln_vtstart].pi(ortind, mem);
						++ortind;
						ref var _mem_stringbase = ref mem.stringbase[sal_stringtop];
						++sal_stringtop;
						_mem_stringbase = poi;
					}
				}
				else
				{
					while (ortind > mem.ldexbase[ln_vtstart].ip2)
					{
						// same for downwards until landing on the recorded stopping index
						SgSimpleIntPoint poi = mem.ldexbase[ln_vtstart].pi(ortind, mem);
						--ortind;
						ref var _mem_stringbase = ref mem.stringbase[sal_stringtop];
						++sal_stringtop;
						_mem_stringbase = poi;
					}
				}

				ln_vtstart = mem.ldexbase[ln_vtstart].index;
			}
			while (ln_vtstart != ashell_start);

			// close the shell with its first point
			SgSimpleIntPoint firstpoint = mem.ldexbase[ln_vtstart].p1(mem);
			// The ring is closed explicitly, so ilast points at a copy of the first point and the
			// area sees a closed ring.
			mem.stringbase[sal_stringtop] = firstpoint;

			pzshellbase.ilast = sal_stringtop;
			++sal_stringtop;
			pzshellbase.sected = (byte)mem.ldexbase[ashell_start].sected;
			pzshellbase.flag2 = (byte)mem.ldexbase[ashell_start].selfonly;
			pzshellbase.flag1 = 0;
			pzshellbase.area = ov_calc_internal_shell_area_ideal(mem.stringbase, pzshellbase.ifirst, pzshellbase.ilast);

			ln_vtstart++;
			tmp++;
		}
	}
}
