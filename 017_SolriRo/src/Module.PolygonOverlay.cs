/*
 * Polygon overlay helpers work on integer-coordinate shape records that carry optional z and m
 * arrays, and return 0 or a negative error code. PolygonOverlay is the entry: it checks that both
 * shapes have entity bit 8, handles shapes with disjoint envelopes on their own, and otherwise
 * drives the ov_* helpers through one shared OVDATA before collecting results into the
 * OVERLAYINFO. RebuildOverlayInput walks the shells of one overlay input and appends to rfeat the
 * runs of points whose mark matches a chosen side, with (-1, 0) separators between runs.
 * NormalizeFeature compacts such a point list in place, drops a trailing separator, recomputes the
 * envelope and z/m ranges and checks each shell's length. The rest are primitives:
 * point-on-segment and segment intersection in 3D, an arc sweep test, and a sorted, de-duplicated
 * merge of two point features.
 */
using System;

partial class Module
{
	/// <summary>
	/// Appends to rfeat the kept pieces of one input's shells and always returns 0. t selects the
	/// input: 1 and 3 read mem.pf with markbase1/common1, and 2 reads mem.sf with
	/// markbase2/common2. self is the mark a point must match to be kept: 0 for t 1 and 2, and 2
	/// for t 3. Shells with sected 0 are copied whole for t 1 and 2 and skipped for t 3.
	/// </summary>
	internal static int RebuildOverlayInput(SolriRo.loverlay.LOVDATA mem, SolriRo.SgShapeRecord rfeat, int t)
	{
		byte self = 0;
		int f = 0;
		int lastpt;
		byte[] markbase = null;
		byte[] common = null;
		int ss = 0;
		int i = 0;
		int j = 0;
		int x, y;
		int n = 0;
		// Scratch list of the intersection points merged at one vertex. The merge loop stops
		// before j reaches 255, so the index stays within the 256 slots.
		SolriRo.loverlay.INTERSECTPOINT[] ipbase = new SolriRo.loverlay.INTERSECTPOINT[256];
		SolriRo.loverlay.INTERSECTPOINT prev = default(SolriRo.loverlay.INTERSECTPOINT);
		SolriRo.SgShapeRecord originalcopy;
		long[] rzpt = null;
		long[] rmval = null;
		int type;
		var features = (t == 1 || t == 3) ? mem.pf : mem.sf;
		SolriRo.SE_FEATURESPEC original = features;

		rzpt = rfeat.zpt;
		rmval = rfeat.mval;

		// Determine intersect type
		type = t;
		switch(type)
		{
		case 1:
			{
				markbase = mem.markbase1;
				common = mem.common1;
				self = 0;
			}
			break;
		case 2:
			{
				markbase = mem.markbase2;
				common = mem.common2;
				self = 0;
			}
			break;
		case 3:
			{
				markbase = mem.markbase1;
				common = mem.common1;
				self = 2;
			}
			break;
		}

		originalcopy = original.feat;

		n = 0;

		lastpt = originalcopy.numofpts;
		f = 0;

		// shellHit starts as the count of entries in mem.ipbase. The loop moves f past leading
		// entries whose ifrompt falls outside [0, numofpts), so that f points at the first entry
		// for this feature.
		int shellHit = mem.iintersect_point;
		if (shellHit > f)
		{
			while(true)
			{
				if (f >= shellHit || (mem.ipbase[f].ifrompt >= n && mem.ipbase[f].ifrompt < lastpt))
					break;

				f++;
			}
			if(f == 0)
			{
				shellHit = f;

				while (shellHit < mem.iintersect_point && mem.ipbase[shellHit].ifrompt >= n && mem.ipbase[shellHit].ifrompt < lastpt)
					shellHit++;
			}
		}

		//for (each shell)
		for (int ctr = original.ifirstshell; ctr < original.ilastshell; ctr++)
		{
			int semaphore = 0;
			int run = 0;
			ref var currentshell = ref original._shells[ctr];

			// Point range of the current shell
			n = currentshell.ifirst;
			lastpt = currentshell.ilast;

			if(currentshell.sected == 0)
			{
				if(t == 3)
				{
					continue;
				}

				// A separator is written only when rfeat already holds points, so the output never
				// starts with (-1, 0). NormalizeFeature rejects that case with -2029.
				if(rfeat.numofpts > 0)
				{
					x = rfeat.numofpts;
					// The point (-1, 0) is the shell separator, with z 0 and m -1 as filler. NormalizeFeature
					// below treats it the same way.
					rfeat.pt[x].x = -1;
					rfeat.pt[x].y = 0;

					if (rzpt != null)
						rzpt[x] = 0;

					if (rmval != null)
						rmval[x] = -1;

					rfeat.numofpts = rfeat.numofpts + 1;
				}

				x = rfeat.numofpts;

				// Copies points ifirst through ilast inclusive. i moves with n to index the z and
				// m arrays.
				for(i = n; n <= lastpt; n++, x++, i++)
				{
					rfeat.pt[x] = originalcopy.pt[n];

					if (rzpt != null)
						rzpt[x] = originalcopy.zpt[i];

					if (rmval != null)
						rmval[x] = originalcopy.mval[i];
				}

				rfeat.numofpts = x;
				continue;
			}

			// state 0 walks ordinary vertices. state 1 emits the merged points ipbase[ss..j]
			// gathered at the current vertex, one per loop pass.
			int state = 0;
			while (n <= lastpt)
			{
				if(state == 0 && f < shellHit && n == mem.ipbase[f].ifrompt)
				{
					// Slot 0 is the vertex itself, with its own mark and common count. A zero mark
					// is stored as 4.
					j = 0;
					ss = j;
					i = n;
					ipbase[j].bPF = (byte)(t != 2 ? 1 : 0);
					ipbase[j].ifrompt = n;
					ipbase[j].ip.x = originalcopy.pt[n].x;
					ipbase[j].ip.y = originalcopy.pt[n].y;

					if (rzpt != null)
						ipbase[j].ip.z = originalcopy.zpt[i];
					else
						ipbase[j].ip.z = 0;

					if (rmval != null)
						ipbase[j].ip.m = originalcopy.mval[i];
					else
						ipbase[j].ip.m = -1;

					ipbase[j].type = markbase[i];

					if (ipbase[j].type == 0)
						ipbase[j].type = 4;

					ipbase[j].common = common[i];

					// Takes every mem.ipbase entry that starts at this vertex. An entry at a
					// different x/y, or a different z when mem.threeD is set, opens a new slot. A
					// coincident entry ORs its type into the current slot and adds its common. A
					// type 0 entry counts as type 4 and lowers common by one.
					while (f < shellHit && j < 255 && n == mem.ipbase[f].ifrompt)
					{
						ref var mip = ref mem.ipbase[f];
						if(mip.ifrompt != ipbase[j].ifrompt ||
							mip.ip.x != ipbase[j].ip.x ||
							mip.ip.y != ipbase[j].ip.y ||
							(mip.ip.z != ipbase[j].ip.z && mem.threeD != 0))
						{
							j++;

							ipbase[j] = mip;

							if (ipbase[j].type == 0)
							{
								ipbase[j].type = 4;
								ipbase[j].common--;
							}
						}
						else
						{
							if (mip.type == 0)
								ipbase[j].type |= 4;
							else
								ipbase[j].type |= mip.type;

							if (ipbase[j].common != 0)
								ipbase[j].common += mip.common;
							else if (mip.type == 0)
								ipbase[j].common--;
						}

						f++;
					}

					// The vertex is consumed here. The following passes emit ipbase[0..j] in place
					// of it.
					n++;

					semaphore = 0;
					state = 1;
					// A prev.ifrompt of -1 keeps the duplicate check at the emit step from
					// matching a point left over from an earlier vertex.
					prev.ifrompt = -1;
				}

				if (state != 0)
				{
					// semaphore counts how deep the walk is inside the other shape. Type bit 2
					// adds common outright. Bit 4 adds it only while semaphore is nonzero, clamped
					// so the total cannot go below zero: with semaphore 3 and common -5,
					// Math.Max(-5, -3) adds -3, giving 0.
					ref var pt = ref ipbase[ss];
					if ((pt.type & 2) != 0)
						semaphore += pt.common;
					else if ((pt.type & 4) != 0 && semaphore != 0)
						semaphore += Math.Max((int)pt.common, -semaphore);

					var s = (byte)((semaphore == 0 ? 0 : 2));
					// Opening a run writes a separator first, unless the output is empty. On
					// leaving a run, y takes the old run value, so the first point past the
					// boundary is still written and the run closes on it.
					if(s == self)
					{
						y = 1;
						if(run == 0 && rfeat.numofpts > 0)
						{
							x = rfeat.numofpts;
							rfeat.pt[x].x = -1;
							rfeat.pt[x].y = 0;

							if (rzpt != null)
								rzpt[x] = 0;

							if (rmval != null)
								rmval[x] = -1;

							rfeat.numofpts = rfeat.numofpts + 1;
						}
					   run = 1;
					}
					else
					{
						y = run;
						run = 0;
					}
					if(y != 0)
					{
						// Coincident intersection points that follow one another are written once.
						if(pt.ifrompt != prev.ifrompt || pt.ip.x != prev.ip.x || pt.ip.y != prev.ip.y || pt.ip.z != prev.ip.z)
						{
							x = rfeat.numofpts;
							rfeat.pt[x].x = pt.ip.x;
							rfeat.pt[x].y = pt.ip.y;

							if (rzpt != null)
								rzpt[x] = pt.ip.z;

							if (rmval != null)
								rmval[x] = pt.ip.m;

							rfeat.numofpts = rfeat.numofpts + 1;

							prev = pt;
						}
					}

					ss++;
					// Once ss passes j, the merged group is finished and the walk goes back to
					// ordinary vertices.
					state = ss > j ? 0 : 1;
				}
				else
				{
					// Inside a simple chunk outside the intersect points.
					i = n;
					// The shell's last point only closes an open run; it never starts one.
					if(n == lastpt)
						y = run;
					else if(markbase[i] == self)
					{
						y = 1;
						if(run == 0 && rfeat.numofpts > 0)
						{
							x = rfeat.numofpts;
							rfeat.pt[x].x = -1;
							rfeat.pt[x].y = 0;

							if (rzpt != null)
								rzpt[x] = 0;

							if (rmval != null)
								rmval[x] = -1;

							rfeat.numofpts = rfeat.numofpts + 1;
						}
					   run = 1;
					}
					else
					{
						y = run;
						run = 0;
					}
					if(y != 0)
					{
						x = rfeat.numofpts;

						rfeat.pt[x] = originalcopy.pt[n];

						if (rzpt != null)
							rzpt[x] = originalcopy.zpt[i];

						if (rmval != null)
							rmval[x] = originalcopy.mval[i];

						rfeat.numofpts = rfeat.numofpts + 1;
					}

					n = n + 1;
				}
			}
		}

		int ret = 0;
		return ret;
	}

	/// <summary>
	/// Returns 1 when (pt, pz) lies on the 3D segment within integer rounding, and 0 otherwise. It
	/// first tests the bounding box, then takes a parameter n from the axis with the largest
	/// extent, rebuilds every coordinate rounded half away from zero and compares exactly. Example:
	/// segment (0,0,0)-(10,4,0) with pt (5,2) and pz 0 gives n 0.5, and x 5, y 2, z 0 all match, so
	/// 1. With pt (5,3), y rebuilds as 2, so 0.
	/// </summary>
	internal static int PointOnSegment3D(ref SolriRo.SgSimpleIntLine line, long lz0, long lz1, ref SolriRo.SgSimpleIntPoint pt, long pz)
	{
		if(!(pt.x >= Math.Min(line.p1.x, line.p2.x) && pt.x <= Math.Max(line.p1.x, line.p2.x) &&
				pt.y >= Math.Min(line.p1.y, line.p2.y) && pt.y <= Math.Max(line.p1.y, line.p2.y) &&
				pz >=  Math.Min(lz0, lz1) && pz <= Math.Max(lz0, lz1)))
		{
			return 0;
		}

		long dx;
		long dy;
		long dz;
		if(line.p1.x > line.p2.x)
			dx = line.p1.x - line.p2.x;
		else
			dx = line.p2.x - line.p1.x;

		if(line.p1.y > line.p2.y)
			dy = line.p1.y - line.p2.y;
		else
			dy = line.p2.y - line.p1.y;

		if(lz0 > lz1)
			dz = lz0 - lz1;
		else
			dz = lz1 - lz0;

		var maxd = Math.Max(dx, dy);
		if(dz > maxd)
			maxd = dz;

		double n;
		// Dividing by the largest extent keeps the denominator away from zero unless all three
		// extents are zero.
		if(maxd == dx)
			n = (double)(pt.x - line.p1.x) / (double)(line.p2.x - line.p1.x);
		else if(maxd == dy)
			n = (double)(pt.y - line.p1.y) / (double)(line.p2.y - line.p1.y);
		else
			n = (double)(pz - lz0) / (double)(lz1 - lz0);

		var e = (line.p2.x - line.p1.x) * n;

		long recalc;
		recalc = e < 0 ? (long)(e - .5) : (long)(e + .5);
		if(pt.x != line.p1.x + recalc)
			return 0;


		e = (line.p2.y - line.p1.y) * n;
		recalc = e < 0 ? (long)(e - .5) : (long)(e + .5);
		if(pt.y != line.p1.y + recalc)
			return 0;

		e = (lz1 - lz0) * n;
		recalc = e < 0 ? (long)(e - .5) : (long)(e + .5);
		if(pz != lz0 + recalc)
			return 0;

		return 1;
	}

	/// <summary>
	/// Makes fresh primary and secondary remainder shapes with ShapeCreate and passes each input
	/// with its new remainder to gj. Always returns 0.
	/// </summary>
	internal static int CopyDisjointRemainders(SolriRo.SgShapeRecord primary, SolriRo.SgShapeRecord secondary, SolriRo.OVERLAYINFO ovdata)
	{
	   ShapeCreate(null, out ovdata.primary_remainder);
	   gj(primary, ovdata.primary_remainder);
	   ShapeCreate(null, out ovdata.secondary_remainder);
	   gj(secondary, ovdata.secondary_remainder);

	   int ret = 0;
	   return ret;
	}

	/// <summary>
	/// Merges two point features into result. It returns -2002 for a null argument, -2006 when
	/// either input lacks entity bit 1, and -2008 when both are empty. z and m are carried only
	/// when both inputs have them; otherwise each point gets z 0 and m -1. result.pt, and
	/// result.zpt/mval when used, must have room for the merged points.
	/// </summary>
	internal static int MergePointFeatures(SolriRo.SgShapeRecord primary, SolriRo.SgShapeRecord secondary, SolriRo.SgShapeRecord result)
	{
		int ret;

		if(primary == null || secondary == null || result == null)
		{
			ret = -2002;
		}
		else if(((primary.entity & 1) == 0) || ((secondary.entity & 1) == 0))
		{
			ret = -2006;
		}
		else if(primary.numofpts == 0 && secondary.numofpts == 0)
		{
			ret = -2008;
		}
		else
		{
			var size = primary.numofpts + secondary.numofpts;
			int temppoints = 0;

			var points = new SolriRo.SgIntPoint[size];
			int zpt = (primary.zpt != null && secondary.zpt != null) ? 1 : 0;
			int mval = (primary.mval != null && secondary.mval != null) ? 1 : 0;

			long[] tmzval = null;

			long[] tmmval = null;

			SolriRo.SgIntPoint[] temp = points;
			SolriRo.SgSimpleIntPoint[] newPoints = primary.pt;
			if(zpt != 0) {tmzval = primary.zpt;}
			if(mval != 0) {tmmval = primary.mval;}
			{
				temppoints = 0;

				int ipt = 0;

				for(; ipt < primary.numofpts; ipt++, temppoints++)
				{
					temp[temppoints].x = newPoints[ipt].x;
					temp[temppoints].y = newPoints[ipt].y;

					temp[temppoints].z = zpt != 0 ? tmzval[ipt] : 0;
					temp[temppoints].m = mval != 0 ? tmmval[ipt] : -1;
				}
			}

			newPoints = secondary.pt;
			if(zpt != 0)
				tmzval = secondary.zpt;

			if(mval != 0)
				tmmval = secondary.mval;

			for(int ipt = 0; ipt < secondary.numofpts; ipt++, temppoints++)
			{
				temp[temppoints].x = newPoints[ipt].x;
				temp[temppoints].y = newPoints[ipt].y;

				temp[temppoints].z = zpt != 0 ? tmzval[ipt] : 0;
				temp[temppoints].m = mval != 0 ? tmmval[ipt] : -1;
			}

			if(temppoints > 1)
			{
				var sorter = new SolriRo.loverlay.ovSdepsort();
				// The copy loop below drops only neighbouring duplicates, so the sorted order
				// decides which equal points get merged.
				Array.Sort<SolriRo.SgIntPoint>(points, 0, temppoints, sorter);
			}

			// The all -1 starting value makes the first point compare as new unless it is exactly
			// (-1, -1, -1, -1).
			SolriRo.SgIntPoint prev = default(SolriRo.SgIntPoint);
			prev.m = -1;
			prev.z = -1;
			prev.y = -1;
			prev.x = -1;

			int finish = temppoints;
			newPoints = result.pt;
			int nextpoint = 0;

			for(int i = 0; i < finish; i++)
			{
				if(points[i].x != prev.x || points[i].y != prev.y || points[i].z != prev.z || points[i].m != prev.m)
				{
					newPoints[nextpoint].x = points[i].x;
					newPoints[nextpoint].y = points[i].y;

					if (zpt != 0)
						result.zpt[nextpoint] = points[i].z;

					if (mval != 0)
						result.mval[nextpoint] = points[i].m;

					nextpoint++;
					prev = points[i];
				}
			}

			result.numofpts = nextpoint;

			// 257 is 1 with the 256 multi-part flag, the same value NormalizeFeature gives a point
			// feature with more than one point.
			if(nextpoint > 1)
				result.entity = 257;
			else
				result.entity = 1;

			ret = 0;
		}

		return ret;
	}

	/// <summary>
	/// Starts the intersection at recursion depth 0.
	/// </summary>
	internal static int IntersectSegments3D(ref SolriRo.LINE3DL line1, ref SolriRo.LINE3DL line2, ref SolriRo.POINT3DL ip)
	{
		int saverecurse = 0;
		return IntersectSegments3DCore(ref line1, ref line2, ref ip, saverecurse);
	}

	/// <summary>
	/// Intersects two 3D segments by solving the xy projection with Cramer's rule. w is the
	/// determinant, d/w is the parameter along line1, and c/w is the parameter along line2 from p1
	/// toward p2. Returns 1 for a point inside both segments, written to ip, and 0 for none. It
	/// returns 2 when the segments are also collinear in the xz plane, which is reached through the
	/// one-level retry.
	/// </summary>
	internal static int IntersectSegments3DCore(ref SolriRo.LINE3DL line1, ref SolriRo.LINE3DL line2, ref SolriRo.POINT3DL ip, int recursecount)
	{
		// 2^53, the largest range in which a double holds every integer exactly. Results outside
		// it are rejected.
		const double maxcoord = 9007199254740992.0;
		int ret;
		SolriRo.LINE3DL _secondline = default(SolriRo.LINE3DL);
		SolriRo.LINE3DL _firstline = default(SolriRo.LINE3DL);
		SolriRo.POINT3DL temp = default(SolriRo.POINT3DL);
		double a = line1.p2.x - line1.p1.x;
		double e = line2.p1.x - line2.p2.x;
		double x = line2.p1.x - line1.p1.x;
		double b = line1.p2.y - line1.p1.y;
		double f = line2.p1.y - line2.p2.y;
		double y = line2.p1.y - line1.p1.y;
		double w = a * f - b * e;
		double d = x * f - y * e;
		double c = a * y - b * x;
		// If d or c is nonzero the projections are parallel and apart; if any axis range is
		// disjoint there is no overlap. Both cases return 0.
		if(w == 0)
		{
			// Parallel in the xy plane: retry in the xz plane.
			if(d != 0 || c != 0 || Math.Min(line1.p1.x, line1.p2.x) > Math.Max(line2.p1.x, line2.p2.x) ||
					Math.Min(line2.p1.x, line2.p2.x) > Math.Max(line1.p1.x, line1.p2.x) ||
					Math.Min(line1.p1.y, line1.p2.y) > Math.Max(line2.p1.y, line2.p2.y) ||
					Math.Min(line2.p1.y, line2.p2.y) > Math.Max(line1.p1.y, line1.p2.y) ||
					Math.Min(line1.p1.z, line1.p2.z) > Math.Max(line2.p1.z, line2.p2.z) ||
					Math.Min(line2.p1.z, line2.p2.z) > Math.Max(line1.p1.z, line1.p2.z))
			{
				return 0;
			}

			if(recursecount != 0)
			{
				return 2;
			}

			// Swaps y and z and retries once. A hit is swapped back into ip.
			_firstline.p1.x = line1.p1.x;
			_firstline.p1.y = line1.p1.z;
			_firstline.p1.z = line1.p1.y;
			_firstline.p2.x = line1.p2.x;
			_firstline.p2.y = line1.p2.z;
			_firstline.p2.z = line1.p2.y;
			_secondline.p1.x = line2.p1.x;
			_secondline.p1.y = line2.p1.z;
			_secondline.p1.z = line2.p1.y;
			_secondline.p2.x = line2.p2.x;
			_secondline.p2.y = line2.p2.z;
			_secondline.p2.z = line2.p2.y;

			recursecount++;
			ret = IntersectSegments3DCore(ref _firstline, ref _secondline, ref temp, recursecount);
			recursecount--;

			if(ret == 1)
			{
				ip.x = temp.x;
				ip.y = temp.z;
				ip.z = temp.y;
			}

			return ret;
		}

		// Both parameters lie in [0, 1] exactly when d*(w-d) and c*(w-c) are non-negative,
		// whatever the sign of w.
		int within = (d * (w - d) >= 0 && c * (w - c) >= 0) ? 1 : 0;

		var ta = d / w;
		double px = ta * a + line1.p1.x;
		double py = ta * b + line1.p1.y;

		// At depth 0, x and y must be non-negative. In the swapped call, py holds the original z,
		// so it may go down to -maxcoord.
		double lower = recursecount == 0 ? 0 : -maxcoord;

		if(px < 0 || px > maxcoord || py < lower || py > maxcoord)
		{
			ret = 0;
			return ret;
		}

		// This gives -maxcoord at depth 0 and 0 in the swapped call, where pz holds the original
		// y.
		double zlower = -maxcoord - lower;

		double pz;
		// Interpolates z along the larger of the two xy extents, to avoid dividing by a small or
		// zero value. pz2 does the same on line2, from its p2 end.
		if(Math.Abs(a) > Math.Abs(b))
			pz = (px - line1.p1.x) / a * (line1.p2.z - line1.p1.z) + line1.p1.z;
		else
			pz = (py - line1.p1.y) / b * (line1.p2.z - line1.p1.z) + line1.p1.z;

		if(pz < zlower || pz > maxcoord)
		{
			ret = 0;
			return ret;
		}

		double pz2;
		if(Math.Abs(e) > Math.Abs(f))
			pz2 = (px - line2.p2.x) / e * (line2.p1.z - line2.p2.z) + line2.p2.z;
		else
			pz2 = (py - line2.p2.y) / f * (line2.p1.z - line2.p2.z) + line2.p2.z;

		if(pz2 < zlower || pz2 > maxcoord)
		{
			ret = 0;
			return ret;
		}

		// Both segments must reach the same rounded z, or they pass each other at different
		// heights: pz 4.4 against pz2 4.6 rounds to 4 and 5, so the result is 0.
		if((long)(pz + .5) != (long)(pz2 + .5))
		{
			ret = 0;
			return ret;
		}

		ip.x = (long)(px + .5);
		ip.y = (long)(py + .5);
		ip.z = (long)(pz + .5);

		// If the parameter test failed, the rounded point still counts when it lies in both
		// segments' boxes on every axis.
		if(within == 0)
		{
			within = (ip.x >= Math.Min(line1.p1.x, line1.p2.x) && ip.x <= Math.Max(line1.p1.x, line1.p2.x) &&
					ip.x >= Math.Min(line2.p1.x, line2.p2.x) && ip.x <= Math.Max(line2.p1.x, line2.p2.x) &&
					ip.y >= Math.Min(line1.p1.y, line1.p2.y) && ip.y <= Math.Max(line1.p1.y, line1.p2.y) &&
					ip.y >= Math.Min(line2.p1.y, line2.p2.y) && ip.y <= Math.Max(line2.p1.y, line2.p2.y) &&
					ip.z >= Math.Min(line1.p1.z, line1.p2.z) && ip.z <= Math.Max(line1.p1.z, line1.p2.z) &&
					ip.z >= Math.Min(line2.p1.z, line2.p2.z) && ip.z <= Math.Max(line2.p1.z, line2.p2.z)) ? 1 : 0;
		}

		ret = within;
		return ret;
	}

	/// <summary>
	/// Validates and tidies a feature in place. Low byte 0 resets it to empty and returns 0. Low
	/// bytes 1, 2, 4 and 8 are accepted; any other returns -2006. Parametric shapes go to fm. Other
	/// errors: -2028 for no points or a too-short shell, -2002 for a null pt, -2029 for a leading
	/// separator or a separator in a point feature, and -2021 when the envelope's minimum x or y is
	/// negative.
	/// </summary>
	internal static int NormalizeFeature(SolriRo.SgShapeRecord feat)
	{
		int ret;

		int numshell = 0;
		SolriRo.SgSimpleIntPoint[] pt;
		long[] zpt = null;
		long[] mval = null;

		ref SolriRo.ENVELOPE win = ref feat.win;

		switch (feat.entity & 255)
		{
		case 0:
			{
				feat.entity = 0;
				ah(ref feat.win);
				feat.numofpts = 0;
				ret = 0;
			}
			return ret;
		case 1:
		case 2:
		case 4:
		case 8:
			{
				pt = feat.pt;
				zpt = feat.zpt;
				mval = feat.mval;
			}
			break;
		default:
			ret = -2006;
			return ret;
		}

		if (ShapeIsParametric(feat) != 0)
		{
			ret = fm(feat);
			return ret;
		}

		if (feat.numofpts < 1)
		{
			ret = -2028;
			return ret;
		}

		if (feat.pt == null)
		{
			ret = -2002;
			return ret;
		}

		if (feat.pt[0].x == -1 && feat.pt[0].y == 0)
		{
			ret = -2029;
			return ret;
		}

		int f = 0;
		int size = feat.numofpts;
		// Point 0 seeds the envelope and the z/m ranges, so the scan below starts at index 1.
		win.maxx = pt[0].x;
		win.minx = win.maxx;
		win.maxy = pt[0].y;
		win.miny = win.maxy;

		if (zpt != null)
		{
			feat.maxz = zpt[0];
			feat.minz = feat.maxz;
		}
		else
		{
			feat.maxz = 0;
			feat.minz = 0;
		}

		if (mval != null)
		{
			feat.max_measure = mval[0];
			feat.min_measure = feat.max_measure;
		}
		else
		{
			feat.max_measure = -1;
			feat.min_measure = -1;
		}

		if ((feat.entity & 1) != 0)
		{
			if (feat.numofpts == 1)
			{
				feat.entity = 1;
				ret = win.minx >= 0 && win.miny >= 0 ? 0 : (-2021);
				return ret;
			}

			// A point feature with more than one point becomes 257 here, so the compaction below
			// is skipped and its duplicates stay.
			feat.entity |= 256;
		}

		if (feat.entity !=  257)
		{
			// Compacts in place: f is the last point kept. A run of (-1, -1) points is skipped and
			// the next real point is kept, and PointsEqual drops consecutive duplicates.
			for (int pointOffset = f + 1; pointOffset < size; pointOffset++)
			{
				if(pt[pointOffset].x == -1 && pt[pointOffset].y == -1)
				{
					pointOffset++;

					while (pointOffset < size && pt[pointOffset].x == -1 && pt[pointOffset].y == -1)
						pointOffset++;

					if (pointOffset < size)
					{
						f++;

						if (f < pointOffset)
						{
							pt[f] = pt[pointOffset];

							if (zpt != null)
								zpt[f] = zpt[pointOffset];

							if (mval != null)
								mval[f] = mval[pointOffset];
						}
					}
				}
				else if (PointsEqual(f, pointOffset, feat) == 0)
				{
					f++;
					if (f < pointOffset)
					{
						pt[f] = pt[pointOffset];

						if (zpt != null)
							zpt[f] = zpt[pointOffset];

						if (mval != null)
							mval[f] = mval[pointOffset];
					}
				}
			}

			// f is the index of the last point kept, so the compacted count is f + 1.
			size = f + 1;
		}

		// Drop a trailing shell separator
		if (pt[size - 1].x == -1 && pt[size - 1].y == 0)
			size = size - 1;

		feat.numofpts = size;

		// Update envelope, z and m ranges, and check each shell.
		f = 0;
		// Each (-1, 0) separator, or the end of the points, closes the shell that starts at f.
		// Types 2 and 4 need at least 2 points, and type 8 needs 4: a shell at 0..3 with its
		// separator at 4 gives 4 - 0 and passes. A point feature may not contain a separator.
		for (int currentId = f + 1; ; currentId++)
		{
			if (currentId == size || (pt[currentId].x == -1 && pt[currentId].y == 0))
			{
				switch (feat.entity & 255)
				{
				case 1:
					{
						if (currentId < size)
						{
							ret = -2029;
							return ret;
						}
					}
					break;

				case 2:
				case 4:
					{
						if (currentId - f < 2)
						{
							ret = -2028;
							return ret;
						}
					}
					break;

				case 8:
					{
						if (currentId - f < 4)
						{
							ret = -2028;
							return ret;
						}
					}
					break;
				}

				if (currentId == size)
					break;

				// The z and m of a separator are set to 0.
				if (zpt != null)
					zpt[currentId] = 0;

				if (mval != null)
					mval[currentId] = 0;

				f = currentId + 1;
				numshell = numshell + 1;
			}
			else
			{
				// Min and max start equal to point 0, so a value below the minimum cannot also
				// exceed the maximum, and the else-if loses nothing.
				if (pt[currentId].x < win.minx)
					win.minx = pt[currentId].x;
				else if (pt[currentId].x > win.maxx)
					win.maxx =  pt[currentId].x;

				if (pt[currentId].y < win.miny)
					win.miny = pt[currentId].y;
				else if (pt[currentId].y > win.maxy)
					win.maxy =  pt[currentId].y;

				if(zpt != null || mval != null)
				{
					if (zpt != null)
					{
						if (zpt[currentId] < feat.minz)
							feat.minz = zpt[currentId];
						else if (zpt[currentId] > feat.maxz)
							feat.maxz = zpt[currentId];
					}

					// Negative m values are skipped. While min_measure is still -1, the first
					// valid m seeds both ends of the range.
					if (mval != null && mval[currentId] > -1)
					{
						if (feat.min_measure == -1)
						{
							feat.max_measure = mval[currentId];
							feat.min_measure = feat.max_measure;
						}
						else if (mval[currentId] < feat.min_measure)
							feat.min_measure = mval[currentId];
						else if (mval[currentId] > feat.max_measure)
							feat.max_measure = mval[currentId];
					}
				}
			}
		}

		// Point features end as 1 or 257 by count. Other types get the 256 flag only when a
		// separator remains.
		if ((feat.entity & 255) == 1)
		{
			if (feat.numofpts > 1)
				feat.entity = 257;
			else
				feat.entity = 1;
		}
		else if (numshell != 0)
			feat.entity |= 256;
		else
			feat.entity &= 255;

		ret = win.minx >= 0 && win.miny >= 0 ? 0 : (-2021);

		return ret;
	}

	/// <summary>
	/// Returns 1 when points a and b share x and y and either both are (-1, 0) separators or their
	/// z values agree or are absent. m is not compared.
	/// </summary>
	internal static int PointsEqual(int a, int b, SolriRo.SgShapeRecord feat)
	{
		int ret;
		if (feat.pt[a].x != feat.pt[b].x || feat.pt[a].y != feat.pt[b].y)
			ret = 0;
		else if (feat.pt[a].x == -1 && feat.pt[a].y == 0)
			ret = 1;
		else if (feat.zpt != null && feat.zpt[a] !=  feat.zpt[b])
			ret = 0;
		else
			ret = 1;

		return ret;
	}

	/// <summary>
	/// Returns 1 when pt lies in the angular sweep of the arc from p1 to p2 around the center,
	/// judged by the signs from SideOfLine. When the two side tests disagree, the arc's own turn direction
	/// decides.
	/// </summary>
	internal static int PointInArcSweep(ref SolriRo.SgSimpleIntPoint pt, ref SolriRo.POSARC inarc)
	{
		int ret;
		SolriRo.POSARC arc = inarc;
		int c1 = SideOfLine(ref arc.center, ref arc.p1, ref pt) >= 0 ? 1 : 0;
		int c2 = SideOfLine(ref arc.center, ref arc.p2, ref pt) <= 0 ? 1 : 0;
		if ((c1 ^ c2) == 1)
			c1 =  SideOfLine(ref arc.center, ref arc.p1, ref arc.p2) <= 0 ? 1 : 0;

		ret = c1;

		return ret;
	}

	/// <summary>
	/// Polygon overlay entry. Shapes whose envelopes are disjoint go straight to ov_rebuildoutlines. Otherwise the
	/// intersections are built and the loop repeats while ov_annihilatesmallpolys asks for another pass, failing with
	/// -2013 when ildextop drops below 2.
	/// </summary>
	internal static int PolygonOverlay(SolriRo.SgShapeRecord primary, SolriRo.SgShapeRecord secondary, SolriRo.OVERLAYINFO ovdata, double minpolysize, double sliverfactor)
	{
		int ret;
		int status;
		SolriRo.overlay.OVDATA ov = new SolriRo.overlay.OVDATA();

		// Both shapes and their point arrays must exist (otherwise -2002), and both must carry
		// entity bit 8 (otherwise -2006).
		if (primary == null || secondary ==  null || ovdata == null)
		{
			ret = -2002;
		}
		else if (primary.pt == null || secondary.pt == null)
		{
			ret = -2002;
		}
		else if ((primary.entity & 8) == 0 || (secondary.entity & 8) == 0)
		{
			ret = -2006;
		}
		else
		{
			// The outputs are cleared first, so a failing return leaves null for every part not
			// produced.
			ov.operation = 0;
			ovdata.common_area = null;
			ovdata.primary_remainder = null;
			ovdata.secondary_remainder = null;
			// The comparisons are strict, so envelopes that only touch take the full path.
			if (primary.win.minx > secondary.win.maxx || primary.win.maxx < secondary.win.minx || primary.win.miny > secondary.win.maxy || primary.win.maxy < secondary.win.miny)
			{
				ret = ov_rebuildoutlines(primary, secondary, ovdata);
			}
			else
			{
				// A nonzero status from eq is returned as is. Otherwise ov.touching chooses
				// between loading the shells straight away and running es with the small-polygon
				// cleanup.
				if ((status = eq(primary, secondary, ov)) != 0)
				{
					ret = status;
				}
				else
				{
					if (ov.touching == 0)
					{
						ov.shellbase = null;
						if ((status = ov_loadshells(ov)) != 0)
						{
							ret = status;
							return ret;
						}

						ov_findholes(ov, false);
					}
					else
					{
						if ((status = es(ov)) != 0)
						{
							ret = status;
							return ret;
						}

						while(true)
						{
							if(ov_annihilatesmallpolys(minpolysize, sliverfactor, ov) == 0)
								break;

							// The status from ov_dropcannededges is replaced by -2013 when too few
							// edges remain.
							status = ov_dropcannededges(ov);
							if (ov.ildextop < 2)
							{
								status = -2013;
							}
							if (status != 0)
							{
								ret = status;
								return ret;
							}
						}

						// Returns -2000 when the cleanup leaves no shells.
						if (ov.ishelltop == 0)
						{
							ret = -2000;
							return ret;
						}
						if ((status = ov_buildworkspec(ov)) != 0)
						{
							ret = status;
							return ret;
						}

						ov_findholes(ov, true);
					}

					// Both branches end here, and ov_collectresults fills ovdata from ov.
					ret = ov_collectresults(ovdata, ov);
				}
			}
		}

		return ret;
	}
}
