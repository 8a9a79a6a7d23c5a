/*
 * Clips or overlays a shape record against a polygon shape record. overlay_helper checks the
 * inputs and rejects disjoint envelopes. It then calls init_clip on both features, gathers
 * intersection points through simple_intersect and a line-test callback, marks zero-length
 * segments (error_corrections), and sorts, merges and interpolates the intersections
 * (merge_intersections). write_clip then walks each shell of the clipped feature and emits runs of
 * points, either to a raw point callback or through write_normalshell to a feature callback.
 * Overlay drives this in overlay mode: collect_overlay_piece buffers each run prefixed by a -1 or
 * -2 marker, and two passes rebuild those runs into the common and remainder records. CLIPINFO
 * carries the shared state: both features, the intersection buffer and the per-vertex flag bytes.
 */
using System;
using System.Collections.Generic;

namespace SolriRo
{
	internal partial class Module
	{
		/// <summary>
		/// Overlays a line feature with a polygon feature, returning the common area
		/// and the remainder of the line feature.
		/// </summary>
		internal static int Overlay(SgShapeRecord areafeat, SgShapeRecord lfeat, OVERLAYINFO ovdata)
		{
			// Holds the record filled by the current pass; in the disjoint-envelope case it is the
			// copied remainder.
			SgShapeRecord bestshape = null;
			int res;

			int count, i, j;

			// Passed as the callback argument through overlay_helper, so write_clip can also read
			// and clear its error field.
			areaclip.OVDATA MY_OVDATA = new areaclip.OVDATA();

			int pieces;
			SgIntPoint[] pts;

			if (lfeat == null || areafeat == null || ovdata == null)
			{
				res = -2002;
			}
			else if (lfeat.pt == null || areafeat.pt == null)
			{
				res = -2002; // no points means trouble
			}
			else if ((lfeat.entity & 6) == 0 || (areafeat.entity & 8) == 0)
			{
				// The line feature needs bit 2 or 4 set in entity, and the area feature needs bit
				// 8.
				res = -2006;
			}
			else
			{
				// Outputs are reset first, so any part not produced stays null, including after an
				// early error return.
				ovdata.common_area = null;
				ovdata.primary_remainder = null;
				ovdata.secondary_remainder = null;

				// Envelopes do not touch, so the whole line feature becomes the remainder and
				// common_area stays null.
				if ((lfeat.win.minx > areafeat.win.maxx) || (lfeat.win.maxx < areafeat.win.minx) || (lfeat.win.miny > areafeat.win.maxy) || (lfeat.win.maxy < areafeat.win.miny))
				{
					count = lfeat.numofpts;
					sg_null_shaperecord(null, out ovdata.primary_remainder);
					sg_copy_shaperecord(lfeat, ovdata.primary_remainder);
					bestshape = ovdata.primary_remainder;
					res = 0;
				}
				else
				{
					// Buffer starts at twice the combined point count plus up to 4000 more: 100
					// and 50 points give 300 + 300 = 600, while 3000 combined points give 6000 +
					// 4000 = 10000. collect_overlay_piece grows it if needed.
					count = (lfeat.numofpts + areafeat.numofpts) * 2;
					count = count + System.Math.Min(count, 4000);
					MY_OVDATA.arraysize = count;
					MY_OVDATA.pbase = new SgIntPoint[count];
					// overlay = 1 makes write_clip keep outside runs as well and prefix each run
					// with a marker; a non-negative result is the number of runs delivered.
					res = overlay_helper(areafeat, lfeat, collect_overlay_piece, null, MY_OVDATA, null, 1);
					// An error recorded by collect_overlay_piece takes precedence over the return
					// value.
					if (res < 0 || MY_OVDATA.error != 0)
					{
						if (MY_OVDATA.error != 0)
							res = MY_OVDATA.error;
						return res;
					}
					if (res == 0)
						return -2008;

					// Pass 0 builds common_area from runs marked -1 and pass 1 builds
					// primary_remainder from runs marked -2; res is reused as the marker to search
					// for.
					for (int pass = 0; pass < 2; ++pass)
					{
						switch (pass)
						{
							case 0:
								if (MY_OVDATA.common == 0)
									continue;
								sg_null_shaperecord(null, out bestshape);
								bestshape.coord_ref = null; // so we don't mistakenly free it
								ovdata.common_area = bestshape;
								res = -1;
								break;
							case 1:
								if (MY_OVDATA.remainder == 0)
									continue;
								sg_null_shaperecord(null, out bestshape);
								bestshape.coord_ref = null;
								ovdata.primary_remainder = bestshape;
								res = -2;
								break;
						}
						// The first scan only counts. pieces - i includes the marker slot, so each
						// run reserves one extra slot; the spare slots cover the separators
						// written between runs.
						count = 0;
						pieces = 0;
						pts = MY_OVDATA.pbase;
						j = MY_OVDATA.count;
						for (i = 0; i < j; i = pieces)
						{
							while (i < j && pts[i].x != res)
								++i;  // get up to a special value -- hopefully not places in the actual data!
							if (i >= j)
								break; // getting up to the meta-marker couldn't be done

							// A run ends at the first point whose x is not positive, which is the
							// next run's marker. This relies on real coordinates having positive
							// x.
							for (pieces = i + 1; pieces < j && pts[pieces].x > 0; ++pieces)
							{
						;
							}
							count += pieces - i;
						}

						// allocate based on type of entity and amount of info along with pts
						if (lfeat.mval != null)
							j = 1;
						else
							j = 0;
						// i and j are reused as the z and m presence flags passed to the
						// allocator.
						if (lfeat.zpt != null)
							i = 1;
						else
							i = 0;

						sg_allocate_shape_record(bestshape, count, i, j);

						// The second scan copies. With two runs of 3 and 4 points, 9 slots were
						// allocated and 3 + 1 separator + 4 = 8 are written.
						count = 0;
						pieces = 0;
						pts = MY_OVDATA.pbase;
						j = MY_OVDATA.count;
						for (i = 0; i < j; i = pieces)
						{
							while (i < j && pts[i].x != res)
								++i;  // get up to a special value -- hopefully not places in the actual data!
							if (i >= j)
								break; // getting up to the meta-marker couldn't be done

							// A (-1, 0) separator point goes between runs but not before the first
							// one.
							if (count != 0)
							{
								bestshape.pt[count].x = -1;
								bestshape.pt[count++].y = 0;
							}
							for (pieces = i + 1; pieces < j && pts[pieces].x > 0; ++pieces)
							{
								bestshape.pt[count].x = pts[pieces].x;
								bestshape.pt[count].y = pts[pieces].y;
								if (bestshape.zpt != null)
									bestshape.zpt[count] = pts[pieces].z;
								if (bestshape.mval != null)
									bestshape.mval[count] = pts[pieces].m;
								++count;
							}
						}
						// The stored count is the number actually copied, so it is one less than
						// the allocation whenever a pass has any runs.
						bestshape.numofpts = count;
						bestshape.entity = lfeat.entity;
					}

					if (ovdata.common_area != null)
					{
						// Each built record must pass the integrity check, and its nonzero code is
						// returned as is.
						res = sg_integrity_check3(ovdata.common_area); // verify that the returned shape is well-formed
						if (res != 0)
							return res;
					}
					if (ovdata.primary_remainder != null)
					{
						res = sg_integrity_check3(ovdata.primary_remainder); // verify that the returned shape is well-formed
						if (res != 0)
							return res;
					}
					return 0;
				}
			}

			return res;
		}


		/// <summary>
		/// Clips clipfeat against the polygon areafeat, handing each piece to ufunc in rfeat.
		/// </summary>
		internal static int Clip(SgShapeRecord areafeat, SgShapeRecord clipfeat, SgShapeRecord rfeat, FeatureCallback ufunc, SgShapeRecord argument)
		{
			int i;

			// rfeat must have a point array because write_normalshell writes each piece into it
			// before calling ufunc.
			if (rfeat == null)
			{
				i = -2002;
			}
			else if (rfeat.pt == null || ufunc == null)
			{
				i = -2002;
			}
			else
			{
				// With no raw point callback, write_clip sends every inside piece through
				// write_normalshell into rfeat.
				i = overlay_helper(areafeat, clipfeat, null, ufunc, argument, rfeat, 0);
			}

			return i;
		}

		/// <summary>
		/// Clips clipfeat against the polygon areafeat, handing each piece's points to user_function.
		/// </summary>
		internal static int Clip(SgShapeRecord areafeat, SgShapeRecord clipfeat, UserCallback user_function, SgShapeRecord argument)
		{
			// Each inside piece reaches user_function as an SgIntPoint array and count, together
			// with argument; the result is the number of pieces delivered or an error code.
			int functionvalue = overlay_helper(areafeat, clipfeat, user_function, null, argument, null, 0);

			return functionvalue;
		}

		/// <summary>
		/// implementation function for 2 overlay functions above plus the overlay function itself</summary>
		internal static int overlay_helper(SgShapeRecord areafeat, SgShapeRecord clipfeat, UserCallback user_function, FeatureCallback featurefunc, object argument, SgShapeRecord userfeat, int overlay)
		{
			areaclip.CLIPINFO cinfo = new areaclip.CLIPINFO();
			int i;
			int intersect_buffsize;

			int iclassification;
			areaclip.cliplinetestdata mydata;
			usertestDelegate linetestdel;
			SgIntPoint[] destination;
			ENVELOPE ue = new ENVELOPE();

			// Stored before validation; write_normalshell and write_clip read these later.
			cinfo.userfunk = featurefunc;
			cinfo.userfeat = userfeat;
			cinfo.argument = argument;

			// At least one of the two callbacks is required.
			if (areafeat == null || clipfeat == null || (user_function == null && featurefunc == null))
			{
				i = -2002;
			}
			else if (areafeat.pt == null || clipfeat.pt == null)
			{
				i = -2002;
			}
			else if ((areafeat.entity & 8) == 0)
			{ // only valid to clip with a polygon
				i = -2006;
			}
			else
			{
				// The low byte of the clipped feature's entity must be exactly 2, 4 or 8.
				iclassification = clipfeat.entity & 0xff;
				switch (iclassification)
				{
					case 2:
					case 4:
					case 8:
						break;
					default:
						i = -2002;
						return i;
				}

				// trivial reject
				ue = areafeat.win;
				// Disjoint envelopes return 0 pieces without calling any callback.
				if ((ue.minx > clipfeat.win.maxx) || (ue.maxx < clipfeat.win.minx) || (ue.miny > clipfeat.win.maxy) || (ue.maxy < clipfeat.win.miny))
				{
					i = 0;
				}
				else
				{
					//  ready for doing work!
					cinfo.pf.feat = areafeat;
					cinfo.sf.feat = clipfeat;

					i = init_clip(cinfo.pf, null);
					if (i != 0)
					{
						return i;
					}

					// In clip mode the clipped feature is initialised with a copy of the polygon
					// envelope; in overlay mode it gets null.
					ValueType tempVar;
					if (overlay != 0)
						tempVar = null;
					else
						tempVar = ue.Clone();
					i = init_clip(cinfo.sf, tempVar);
					if (i != 0)
					{
						return i;
					}

					i = clipfeat.numofpts + areafeat.numofpts;
					// The intersection buffer is capped at 4000 entries: 300 combined points give
					// 600, while 5000 give 4000.
					intersect_buffsize = Math.Min(4000, i * 2);

					// destination holds one output piece at a time, including the overlay marker
					// slot and inserted intersection points.
					destination = new SgIntPoint[clipfeat.numofpts + areafeat.numofpts];
					cinfo.ipbase = new areaclip.INTERSECTPOINT[intersect_buffsize];
					cinfo.iintersect_point = 0;

					// One flag byte per vertex; write_clip treats the values 1 and 2 differently.
					cinfo.flagbase = new byte[clipfeat.numofpts + areafeat.numofpts];


					mydata = new areaclip.cliplinetestdata();
					mydata.m_ci = cinfo;
					// linetest is bound to an object holding cinfo, so intersections found by
					// simple_intersect can be recorded there.
					linetestdel = new usertestDelegate(mydata.linetest);

					// Zero-length marking must come before merging, and merging before write_clip,
					// which expects sorted, deduplicated intersections.
					i = simple_intersect(cinfo.pf, cinfo.sf, linetestdel, 0);
					if (i == 0)
					{
						error_corrections(cinfo);
						if (cinfo.iintersect_point > 0)
						{
							merge_intersections(cinfo);
						}
						i = write_clip(destination, user_function, cinfo, overlay);
					}
				}
			}
			return i;
		}

		/// <summary>
		/// should only get overlapping or abutting intersections</summary>
		internal static int merge_intersections(areaclip.CLIPINFO cinfo)
		{
			int i;

			// After sorting, adjacent entries with the same segment index and x, y are collapsed
			// into the earlier one, and their flags are OR-ed together. Entries A and B on segment
			// 3 at (5,5) with flags 1 and 2, followed by C, become A with flag 3 followed by C, so
			// the count drops to 2.
			if (cinfo.iintersect_point >= 2)
			{
				areaclip.clipSorter clipsorter;

				clipsorter = new areaclip.clipSorter();
				Array.Sort(cinfo.ipbase, 0, cinfo.iintersect_point, (IComparer<areaclip.INTERSECTPOINT>)clipsorter);

				int newintersect_point;
				for (newintersect_point = 0, i = newintersect_point + 1; i < cinfo.iintersect_point; ++i)
				{
					if (cinfo.ipbase[newintersect_point].ifrompt != cinfo.ipbase[i].ifrompt || cinfo.ipbase[newintersect_point].ip.x != cinfo.ipbase[i].ip.x || cinfo.ipbase[newintersect_point].ip.y != cinfo.ipbase[i].ip.y)
					{
						++newintersect_point;
						if (newintersect_point < i)
							cinfo.ipbase[newintersect_point] = cinfo.ipbase[i];
					}
					else
					{
						cinfo.ipbase[newintersect_point].flag |= cinfo.ipbase[i].flag;
					}
				}
				cinfo.iintersect_point = newintersect_point + 1;
			}

			long[] zpt, mval;
			zpt = cinfo.sf.feat.zpt;
			mval = cinfo.sf.feat.mval;
			// z and m are interpolated at fraction = |frompt→ip| / |segment|. With frompt (0,0),
			// next vertex (10,0) and ip (4,0), the fraction is 0.4, so z from 100 to 200 gives 100
			// + (long)(40 + 0.5) = 140.
			if (mval != null || zpt != null)
			{
				for (i = 0; i < cinfo.iintersect_point; ++i)
				{
					double xdist, ydist;

					xdist = (cinfo.ipbase[i].ip.x - cinfo.ipbase[i].frompt.x);
					ydist = (cinfo.ipbase[i].ip.y - cinfo.ipbase[i].frompt.y);
					double proportionaldist = Math.Sqrt(xdist * xdist + ydist * ydist); // get the length of the line between frompt and ip
					SgSimpleIntPoint otherpt = cinfo.sf.feat.pt[cinfo.ipbase[i].ifrompt + 1];
					xdist = otherpt.x - cinfo.ipbase[i].frompt.x;
					ydist = otherpt.y - cinfo.ipbase[i].frompt.y;

					proportionaldist /= Math.Sqrt(xdist * xdist + ydist * ydist);

					int iindex = cinfo.ipbase[i].ifrompt;
					if (zpt != null)
					{ // interpolate zpt
						cinfo.ipbase[i].ip.z = zpt[iindex] + (long)((zpt[iindex + 1] - zpt[iindex]) * proportionaldist + 0.5);
					}

					// m is interpolated only when both endpoint measures are above -1; otherwise
					// ip.m is left untouched.
					if (mval != null && mval[iindex + 1] > -1 && mval[iindex] > -1)
					{ // interpolate M carefully
						cinfo.ipbase[i].ip.m = mval[iindex] + (long)((mval[iindex + 1] - mval[iindex]) * proportionaldist + 0.5);
					}
				}
			}

			return 0;
		}

		/// <summary>
		/// Sets the flag byte to 2 for each already-flagged segment whose start and end vertices
		/// coincide; unflagged segments are never changed.
		/// </summary>
		internal static void error_corrections(areaclip.CLIPINFO cinfo)
		{
			int i;

			i = 0;
			for (int iindex = 0; i < cinfo.sf.feat.numofpts - 1; ++i, ++iindex)
			{
				if (cinfo.flagbase[iindex] != 0 && cinfo.sf.feat.pt[i].x == cinfo.sf.feat.pt[i + 1].x && cinfo.sf.feat.pt[i].y == cinfo.sf.feat.pt[i + 1].y)
				{
					cinfo.flagbase[iindex] = 2;
				}
			}
		}

		/// <summary>
		/// Walks shells ifirstshell up to ilastshell - 1. A shell without intersections is
		/// classified by its first vertex alone. Other shells are walked vertex by vertex, with
		/// intersection points inserted between them. Each stretch is classified as inside or
		/// outside, and the open piece is flushed whenever the classification flips. Returns the
		/// number of pieces delivered.
		/// </summary>
		internal static int write_clip(SgIntPoint[] destination, UserCallback user_function, areaclip.CLIPINFO cinfo, int overlay)
		{
			areaclip.OVDATA MACinfo;
			int i;
			SgSimpleIntPoint[] pts;
			int functionvalue = 0;
			int intersectpoint, intpoint;
			long[] zs, ms;

			int needstomake = 0;
			int flag;
			SgSimpleIntLine tempLine;
			tempLine = new SgSimpleIntLine();
			SgSimpleIntLine halfSegment;
			SgSimpleIntPoint tempSSIpt;

			// In overlay mode argument must be the OVDATA, so that -2028 errors raised by
			// collect_overlay_piece can be cleared here.
			MACinfo = (overlay == 0 ? null : (areaclip.OVDATA)cinfo.argument);

			pts = cinfo.sf.feat.pt;

			zs = cinfo.sf.feat.zpt;
			ms = cinfo.sf.feat.mval;

			intersectpoint = 0;

			for (int shell = cinfo.sf.ifirstshell; shell < cinfo.sf.ilastshell; ++shell)
			{
				ref SE_SHELL shellptr = ref cinfo.sf._shells[shell];

				int iFirst, iLast;
				iFirst = shellptr.ifirst;
				iLast = shellptr.ilast;
				i = 0;

				if (shellptr.sected == 0)
				{
					flag = usertest(ref pts[iFirst], cinfo.pf);
					// In clip mode, shells lying outside the polygon are dropped.
					if (overlay == 0 && flag == 0)
						continue;

					if (overlay != 0)
					{
						int common_remainderflag;
						if (flag != 0)
							common_remainderflag = -1;
						else
							common_remainderflag = -2;
						destination[i].x = common_remainderflag;
						++i;
					}

					for (; iFirst <= iLast; ++iFirst, ++i)
					{
						destination[i].x = pts[iFirst].x;
						destination[i].y = pts[iFirst].y;
						// A missing z becomes 0 and a missing m becomes -1.
						long getz = (zs != null) ?
							zs[iFirst] : 0;
						destination[i].z = getz;
						long getm = (ms != null) ? ms[iFirst] : -1;
						destination[i].m = getm;
					}

					if (user_function != null)
					{
						user_function(cinfo.argument, destination, i);
						// -2028 marks a degenerate ring rejected by collect_overlay_piece: the
						// error is cleared and the piece is not counted.
						if (MACinfo != null && -2028 == MACinfo.error)
						{
							MACinfo.error = 0; // mask error and don't record shell
							i = 0; // start up again
						}
						else
						{
							++functionvalue;
						}
					}
					else
					{
						write_normalshell(destination, i, cinfo);
						++functionvalue;
					}
					continue;
				}

				// A nonzero needstomake means the next point to emit is the intersection at
				// intersectpoint rather than a vertex; intpoint indexes flagbase in step with
				// iFirst.
				needstomake = 0;
				flag = needstomake;
				int intersect_flag = 0;
				intpoint = iFirst;

				while (true)
				{
					if (iFirst > iLast)
					{
						break;
					}

					// A positive i means a piece is open, so the current point is appended to it.
					if (i > 0)
					{
						if (needstomake != 0)
						{
							destination[i] = cinfo.ipbase[intersectpoint].ip;
						}
						else
						{
							destination[i].x = pts[iFirst].x;
							destination[i].y = pts[iFirst].y;
							long getz = (zs != null) ?
								zs[iFirst] : 0;
							destination[i].z = getz;
							long getm = (ms != null) ? ms[iFirst] : -1;
							destination[i].m = getm;
						}
						++i;
					}
					// The last vertex with no pending intersection closes the shell and flushes
					// any open piece.
					if (iFirst == iLast && needstomake == 0)
					{
						if (i > 0)
						{
							if (user_function != null)
							{
								user_function(cinfo.argument, destination, i);
								if (MACinfo != null && -2028 == MACinfo.error)
								{
									MACinfo.error = 0; // mask error and don't record shell
									i = 0; // start up again
								}
								else
								{
									++functionvalue;
								}
							}
							else
							{
								write_normalshell(destination, i, cinfo);
								++functionvalue;
							}
						}
						break;
					}

					// A stretch starting at an intersection is tested at the midpoint to the next
					// intersection on the same segment, or else to the next vertex. An
					// intersection flag with bit 2 counts as inside.
					if (needstomake != 0)
					{
						if ((cinfo.ipbase[intersectpoint].flag & 2) != 0)
						{
							flag = 1;
						}
						else
						{
							tempSSIpt = cinfo.ipbase[intersectpoint].ip.op_Implicit();
							tempLine.p1 = tempSSIpt;

							if (intersectpoint + 1 < cinfo.iintersect_point && cinfo.ipbase[intersectpoint].ifrompt == cinfo.ipbase[intersectpoint + 1].ifrompt)
							{
								tempSSIpt = cinfo.ipbase[intersectpoint + 1].ip.op_Implicit();
								tempLine.p2 = tempSSIpt;
								flag = usertestline(ref tempLine, cinfo);
							}
							else
							{
								tempLine.p2 = pts[iFirst];
								if (cinfo.flagbase[intpoint] != 0)
								{
									flag = usertestline(ref tempLine, cinfo);
								}
								else
								{
									flag = usertestpoint(ref pts[iFirst], cinfo);
								}
							}
						}
					}
					else if ((cinfo.flagbase[intpoint] & 2) != 0)
					{
						// Bit 2 on the vertex flag (set for zero-length segments) counts as inside
						// without testing.
						flag = 1;
					}
					else if (intersectpoint < cinfo.iintersect_point && iFirst == cinfo.ipbase[intersectpoint].ifrompt)
					{
						// The segment from this vertex has an intersection, so the part up to that
						// intersection is tested.
						tempLine.p1 = pts[iFirst];
						tempSSIpt = cinfo.ipbase[intersectpoint].ip.op_Implicit();
						tempLine.p2 = tempSSIpt;

						if (cinfo.flagbase[intpoint] != 0)
						{
							flag = usertestline(ref tempLine, cinfo);
						}
						else
						{
							flag = usertestpoint(ref pts[iFirst], cinfo);
						}
					}
					else if (cinfo.flagbase[intpoint] == 1)
					{
						// A vertex flagged 1 is classified by half_segment when the next vertex is
						// also flagged, or else by the next vertex itself.
						if (cinfo.flagbase[intpoint + 1] != 0)
						{
							halfSegment = new SgSimpleIntLine();
							half_segment(ref halfSegment, pts, iFirst);
							flag = usertestline(ref halfSegment, cinfo);
						}
						else
						{
							flag = usertestpoint(ref pts[iFirst + 1], cinfo);
						}
					}
					else
					{
						flag = usertestpoint(ref pts[iFirst], cinfo);
					}
					if (i > 0)
					{
						// intersect_flag records the open piece's side (-1 inside, -2 outside); a
						// change of side flushes that piece.
						if ((flag != 0 && intersect_flag == -2) || (flag == 0 && intersect_flag == -1))
						{
							if (user_function != null)
							{
								user_function(cinfo.argument, destination, i);
								if (MACinfo != null && -2028 == MACinfo.error)
								{
									MACinfo.error = 0; // clear error and don't record shell
								}
								else
								{
									++functionvalue;
								}
							}
							else
							{
								write_normalshell(destination, i, cinfo);
								++functionvalue;
							}
							i = 0;
							intersect_flag = 0;
						}
					}

					// A new piece starts on inside stretches, or on either side in overlay mode,
					// where it is prefixed by its side marker.
					if (flag != 0 || overlay != 0)
					{
						if (i == 0)
						{  // only done at start of each shell
							intersect_flag = flag == 0 ? -2 : -1; // == -2 for usertestpoint == false == remainder if overlay working
							if (overlay != 0)
							{
								destination[i].x = intersect_flag;
								++i;
							}

							if (needstomake != 0)
							{
								destination[i] = cinfo.ipbase[intersectpoint].ip;
							}
							else
							{
								destination[i].x = pts[iFirst].x;
								destination[i].y = pts[iFirst].y;
								long getz = (zs != null) ?
									zs[iFirst] : 0;
								destination[i].z = getz;
								long getm = (ms != null) ? ms[iFirst] : -1;
								destination[i].m = getm;
							}
							++i;
						}
					}

					// After emitting an intersection, the next one is taken; intersection mode
					// continues only if it lies on the same segment.
					if (needstomake != 0)
					{
						++intersectpoint;
						int nthpoint;
						if (intersectpoint < cinfo.iintersect_point && cinfo.ipbase[intersectpoint].ifrompt == cinfo.ipbase[intersectpoint - 1].ifrompt)
						{
							nthpoint = 1;
						}
						else
						{
							nthpoint = 0;
						}
						needstomake = nthpoint;
					}
					else
					{
						// Otherwise the walk steps to the next vertex, switching to intersection
						// mode if the current intersection belongs to the segment just left.
						if (intersectpoint < cinfo.iintersect_point && cinfo.ipbase[intersectpoint].ifrompt == iFirst)
						{
							needstomake = 1;
						}
						++iFirst;
						++intpoint;
					}

					// Skips ahead over vertices flagged neither 1 nor (while outside) 2, appending
					// them to the open piece without testing.
					for (; (needstomake == 0 && iFirst < iLast && cinfo.flagbase[intpoint] != 1)
						&& !(cinfo.flagbase[intpoint] == 2 && intersect_flag != -1); ++iFirst, ++intpoint)
					{
						if (i > 0) // zero means shell terminated
						{
							destination[i].x = pts[iFirst].x;
							destination[i].y = pts[iFirst].y;
							long getz = (zs != null) ? zs[iFirst] : 0;
							destination[i].z = getz;
							long getm = (ms != null) ? ms[iFirst] : -1;
							destination[i].m = getm;
							++i;
						}

						if (intersectpoint < cinfo.iintersect_point && cinfo.ipbase[intersectpoint].ifrompt == iFirst)
						{
							needstomake = 1;
						}
					}
				}
			}
			return functionvalue;
		}

		/// <summary>
		/// Classifies a segment by its integer midpoint; halving the difference before adding keeps
		/// the sum small. For p1 (0,0) and p2 (5,3) the midpoint is (2,1).
		/// </summary>
		internal static int usertestline(ref SgSimpleIntLine line, areaclip.CLIPINFO cinfo)
		{
			int returnValue;
			SgSimpleIntPoint midpoint; // don't work with doubles
			midpoint = new SgSimpleIntPoint();
			midpoint.x = (line.p2.x - line.p1.x) / 2 + line.p1.x;
			midpoint.y = (line.p2.y - line.p1.y) / 2 + line.p1.y;
			returnValue = usertest(ref midpoint, cinfo.pf) == 0 ? 0 : 1;

			return returnValue;
		}

		/// <summary>
		/// Normalises usertest's result to 0 or 1.
		/// </summary>
		internal static int usertestpoint(ref SgSimpleIntPoint pt, areaclip.CLIPINFO cinfo)
		{
			int returnValue;
			returnValue = usertest(ref pt, cinfo.pf) == 0 ? 0 : 1;

			return returnValue;
		}

		/// <summary>
		/// Fills cinfo.userfeat with count points; its pt array must hold at least that many.
		/// Entity 4 or 8 becomes 4 and 2 stays 2.
		/// </summary>
		internal static void write_normalshell(SgIntPoint[] pts, int count, areaclip.CLIPINFO cinfo)
		{
			int i, j;

			SgShapeRecord rcd = cinfo.userfeat;
			rcd.numofpts = count;
			switch (cinfo.sf.feat.entity & 0xff)
			{
				case 4:
				case 8:
					rcd.entity = 4;
					break;
				case 2:
					rcd.entity = 2;
					break;
			}

			j = 0;
			int destarraypos, resultarraypos;
			int jmaxplusone = j + count;
			for (resultarraypos = 0; j < jmaxplusone; ++j, ++resultarraypos)
			{
				rcd.pt[resultarraypos].x = pts[j].x;
				rcd.pt[resultarraypos].y = pts[j].y;
			}

			destarraypos = 0;
			if (rcd.zpt != null)
			{
				if (cinfo.sf.feat.zpt == null)
				{
					// With no source z, the whole z array is zeroed, not just count entries;
					// missing m is likewise set to -1 throughout.
					Array.Clear(rcd.zpt, 0, rcd.zpt.Length);
				}
				else
				{
					for (j = 0; j < jmaxplusone; ++j, ++destarraypos)
					{
						rcd.zpt[destarraypos] = pts[j].z;
					}
				}
			}

			destarraypos = 0;
			if (rcd.mval != null)
			{
				if (cinfo.sf.feat.mval == null)
				{
					for (i = 0; i < rcd.mval.Length; ++i)
					{
						rcd.mval[i] = -1;
					}
				}
				else
				{
					for (j = 0; j < jmaxplusone; ++j, ++destarraypos)
					{
						rcd.mval[destarraypos] = pts[j].m;
					}
				}
			}

			// Pieces that fail the integrity check are dropped without an error or a callback.
			if (sg_integrity_check3(rcd) == 0)
			{ // write it out
				cinfo.userfunk((SgShapeRecord)cinfo.argument, rcd);
			}
		}

		/// <summary>
		/// Collects each fragment reported by the overlay into the OVDATA buffer passed as mydata.
		/// </summary>
		internal static void collect_overlay_piece(object mydata, SgIntPoint[] ptarray, int count)
		{
			areaclip.OVDATA data;
			data = (areaclip.OVDATA)mydata;
			// Once an error is recorded, later pieces are ignored.
			if (data.error != 0)
			{
				return;
			}

			int i;

			// Slot 0 is the marker, so points 2 onward are compared with point 1. A marker
			// followed by three copies of (3,3) reaches i == count and is rejected with -2028, and
			// so is a run of one point.
			for (i = 2; i < count; i++)
			{
				if (ptarray[1].x != ptarray[i].x)
					break;
				if (ptarray[1].y != ptarray[i].y)
					break;
				if (ptarray[1].z != ptarray[i].z)
					break;
				if (ptarray[1].m != ptarray[i].m)
					break;
			}

			if (i == count)
			{  // for simple degenerate rings ONLY
				data.error = -2028;
			}
			else
			{
				// The marker decides which kind of run exists; any other marker sets -2000.
				if (ptarray[0].x == -1)
					data.common = 1;
				else if (ptarray[0].x == -2)
					data.remainder = 1;
				else
				{
					data.error = -2000;
					return;
				}
				// The buffer grows to exactly the size needed.
				i = data.count + count;
				if (i > data.arraysize)
				{
					error_resize(ref data.pbase, i);
					data.arraysize = i;
				}
				// The marker is copied along with the points; Overlay's scans depend on this
				// layout.
				Array.Copy(ptarray, 0, data.pbase, data.count, count);
				data.pieces++;
				data.count += count;
				data.error = 0;
			}
		}

		/// <summary>
		/// Grows the point array to newSize, copying by hand on Windows CE.
		/// </summary>
		internal static void error_resize(ref SgIntPoint[] a, int newSize)
		{
			// On Windows CE a new array is copied by hand; elsewhere Array.Resize is used. Both
			// keep the first min(old, new) elements.
			if (System.Environment.OSVersion.Platform == System.PlatformID.WinCE)
			{
				SgIntPoint[] na = new SgIntPoint[newSize];
				Array.Copy(a, na, Math.Min(newSize, a.Length));
				a = na;
			}
			else
			{
				error_resize_(ref a, newSize);
			}
		}

		/// <summary>
		/// Resizes through Array.Resize, replacing the caller's reference.
		/// </summary>
		internal static void error_resize_(ref SgIntPoint[] a, int newSize)
		{
			Array.Resize(ref a, newSize);
		}

		/// <summary>
		/// Resets an envelope to an empty extent.</summary>
		internal static void sg_null_extent(ref ENVELOPE e)
		{
			// The minimums are set to Int64.MaxValue and the maximums to 0.
			e.miny = Int64.MaxValue;
			e.minx = Int64.MaxValue;
			e.maxy = 0;
			e.maxx = 0;
		}
	}

}
