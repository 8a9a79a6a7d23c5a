/*
 * Rebuilds a polygon's rings from one run of nodes in a source shape and appends them to the
 * workspace's target shape. MarkNodeLoops first tags pairs of nodes that share a point as a loop
 * start and a loop end, each with a nesting level. VerrotAssembleRings then copies each loop's
 * points with AppendPoints, skipping nested loops. OrientRing sets each ring's direction and adds
 * its signed area. The outer ring, found by matching the full node extent, must be placed before
 * any other ring is kept.
 */
using SolriRo;

internal partial class Module
{
	internal static int VerrotAssembleRings(SgShapeRecord feat, ref VERROT_WORKSPACE wk)
	{
		SgShapeRecord target = wk.feat;
		ENVELOPE nodeExtent = default(ENVELOPE);
		ENVELOPE ringExtent = default(ENVELOPE);
		int savedCount = target.numofpts;
		int firstNode = wk.ifnode;
		int lastNode = wk.ilnode - 1;
		int start, end, rc;

		// With only two nodes there are no loops to find, so the whole span between them is one
		// ring, oriented positive.
		if (lastNode - firstNode == 1)
		{
			start = target.numofpts;
			rc = AppendPoints(feat, wk.nodebase[firstNode].inode, wk.nodebase[lastNode].inode, target);
			if (rc != 0)
				return rc;
			end = target.numofpts - 1;
			return OrientRing(target, start, end, 1);
		}

		rc = MarkNodeLoops(feat, ref wk);
		if (rc != 0)
			return rc;

		// This is the extent of every source point from the first node to the last; a ring whose
		// extent equals it is taken as the outer ring.
		start = wk.nodebase[firstNode].inode;
		end = wk.nodebase[lastNode].inode;
		nodeExtent.maxx = feat.pt[start].x;
		nodeExtent.minx = nodeExtent.maxx;
		nodeExtent.maxy = feat.pt[start].y;
		nodeExtent.miny = nodeExtent.maxy;
		for (int i = start + 1; i <= end; i++)
		{
			if (feat.pt[i].x < nodeExtent.minx)
				nodeExtent.minx = feat.pt[i].x;
			else if (feat.pt[i].x > nodeExtent.maxx)
				nodeExtent.maxx = feat.pt[i].x;
			if (feat.pt[i].y < nodeExtent.miny)
				nodeExtent.miny = feat.pt[i].y;
			else if (feat.pt[i].y > nodeExtent.maxy)
				nodeExtent.maxy = feat.pt[i].y;
		}

		int outerPending = 1;
		for (int node = firstNode; node < lastNode; node++)
		{
			// Skip ahead to the next node that starts a loop and has not yet been made into a
			// ring.
			while (node < lastNode && !((wk.nodebase[node].type & 1) != 0 && wk.nodebase[node].used != 1))
				node++;
			if (node >= lastNode)
				break;

			int closing = node + 1;
			// The closing node is the next loop end at the same level on the same point; finding
			// none means the tags do not pair up, so -2030 is returned.
			while (closing <= lastNode && ((wk.nodebase[closing].type & 2) == 0 || wk.nodebase[closing].level != wk.nodebase[node].level || ComparePoints(ref feat.pt[wk.nodebase[node].inode], ref feat.pt[wk.nodebase[closing].inode]) != 0))
				closing++;
			if (closing > lastNode)
				return -2030;

			start = target.numofpts;
			AppendPoints(feat, wk.nodebase[node].inode, wk.nodebase[node].inode, target);
			int current = node;
			while (current < closing)
			{
				// Copying starts after the current node's point so that shared node points are not
				// copied twice. If the next node opens a nested loop, current jumps to that loop's
				// closing node, leaving the nested loop for its own ring.
				rc = AppendPoints(feat, wk.nodebase[current].inode + 1, wk.nodebase[current + 1].inode, target);
				if (rc != 0)
					return rc;
				current++;
				while ((wk.nodebase[current].type & 1) != 0 && current < closing)
				{
					int loopStart = current;
					current++;
					while (current < closing && ((wk.nodebase[current].type & 2) == 0 || wk.nodebase[current].level != wk.nodebase[loopStart].level || ComparePoints(ref feat.pt[wk.nodebase[current].inode], ref feat.pt[wk.nodebase[loopStart].inode]) != 0))
						current++;
				}
			}
			end = target.numofpts - 1;

			if (outerPending != 0)
			{
				ringExtent.maxx = target.pt[start].x;
				ringExtent.minx = ringExtent.maxx;
				ringExtent.maxy = target.pt[start].y;
				ringExtent.miny = ringExtent.maxy;
				for (int i = start + 1; i <= end; i++)
				{
					if (target.pt[i].x < ringExtent.minx)
						ringExtent.minx = target.pt[i].x;
					else if (target.pt[i].x > ringExtent.maxx)
						ringExtent.maxx = target.pt[i].x;
					if (target.pt[i].y < ringExtent.miny)
						ringExtent.miny = target.pt[i].y;
					else if (target.pt[i].y > ringExtent.maxy)
						ringExtent.maxy = target.pt[i].y;
				}

				// Outer ring found: orient it positive and restart the scan from the first node,
				// because rings seen earlier were dropped while the outer ring was still pending.
				if (ringExtent.minx == nodeExtent.minx && ringExtent.miny == nodeExtent.miny && ringExtent.maxx == nodeExtent.maxx && ringExtent.maxy == nodeExtent.maxy)
				{
					rc = OrientRing(target, start, end, 1);
					wk.nodebase[node].used = 1;
					if (rc == 0)
					{
						outerPending = 0;
						if (node > firstNode)
							node = firstNode - 1;
					}
					else
					{
						target.numofpts = savedCount;
					}
				}
				else
				{
					// Not the outer ring: drop its points but leave it unused so the restart
					// revisits it.
					target.numofpts = savedCount;
				}
			}
			else
			{
				// Rings after the outer one are oriented negative; a degenerate ring is truncated
				// away but still marked used.
				rc = OrientRing(target, start, end, 0);
				wk.nodebase[node].used = 1;
				if (rc != 0)
					target.numofpts = start;
			}
		}

		// -2031 means no ring matched the node extent.
		return outerPending != 0 ? -2031 : 0;
	}

	internal static int AppendPoints(SgShapeRecord f1, int istart, int iend, SgShapeRecord f2)
	{
		// Copies the inclusive range, so 4..7 is four points, and returns -2030 if the target
		// would pass alloc_size. z and m values are copied only when the source has them.
		int count = iend - istart + 1;
		int offset = f2.numofpts;
		if (f2.numofpts + count > f2.alloc_size)
			return -2030;

		System.Array.Copy(f1.pt, istart, f2.pt, offset, count);
		if (f1.zpt != null)
			System.Array.Copy(f1.zpt, istart, f2.zpt, offset, count);
		if (f1.mval != null)
			System.Array.Copy(f1.mval, istart, f2.mval, offset, count);
		f2.numofpts += count;
		return 0;
	}

	/// <summary>
	/// Scans nodes backward, pairing each one with the nearest earlier node in the current window
	/// that has the same point. The earlier node gets bit 1 (loop start) and the later one gets bit
	/// 2 (loop end), both at the current level. A pair with more than one node between them pushes
	/// the window and raises the level so the scan continues inside the loop. Nodes whose points
	/// are adjacent in the source, with an index span of 1, are skipped as plain duplicates.
	/// </summary>
	internal static int MarkNodeLoops(SgShapeRecord feat, ref VERROT_WORKSPACE wk)
	{
		int lastVisited = -1;
		// Holds the saved window bottoms, one for each open level; popping it when empty returns
		// -2030.
		int[] stack = new int[feat.numofpts / 3 + 4];
		byte level = 0;
		int top = -1;
		int firstNode = wk.ifnode;
		int lastNode = wk.ilnode - 1;

		for (int n = firstNode; n <= lastNode; n++)
		{
			wk.nodebase[n].type = 0;
			wk.nodebase[n].used = 0;
			wk.nodebase[n].level = 0;
		}

		int node = lastNode;
		int lower = firstNode;
		while (true)
		{
			if (node < firstNode)
				break;
			if (node == firstNode && (wk.nodebase[node].type & 1) != 0)
				break;

			if (node <= lower && level != 0)
			{
				do
				{
					node = lower - 1;
					if (top < 0)
						return -2030;
					lower = stack[top];
					top--;
					level--;
				} while (node <= lower && level != 0);

				if (node > firstNode && (wk.nodebase[node].type & 1) != 0 && wk.nodebase[node].inode - wk.nodebase[node - 1].inode == 1)
				{
					node--;
					continue;
				}
			}

			int match = node - 1;
			while (match >= lower && ComparePoints(ref feat.pt[wk.nodebase[node].inode], ref feat.pt[wk.nodebase[match].inode]) != 0)
				match--;

			if (match < lower)
			{
				if ((wk.nodebase[lower].type & 1) != 0 || level != 0)
				{
					node--;
					continue;
				}
				// At top level with no match, walk forward past loop ends; landing on the same
				// node twice means no progress, so -2030 is returned.
				do
				{
					if (node == lastVisited)
						return -2030;
					lastVisited = node;
					node++;
				} while (node < lastNode && ((wk.nodebase[node].type & 2) != 0 || wk.nodebase[node].level != level));
				if (node < lastNode)
					continue;
				return -2030;
			}

			int span = wk.nodebase[node].inode - wk.nodebase[match].inode;
			if (span == 1)
			{
				node--;
			}
			else
			{
				wk.nodebase[match].type |= 1;
				wk.nodebase[match].level = level;
				wk.nodebase[node].type |= 2;
				wk.nodebase[node].level = level;
				if (node - match > 2)
				{
					node--;
					top++;
					stack[top] = lower;
					level++;
					lower = match + 1;
				}
				else
				{
					node = match;
				}
				if (node > firstNode && (wk.nodebase[node].type & 1) != 0 && wk.nodebase[node].inode - wk.nodebase[node - 1].inode == 1)
					node--;
			}
		}
		return 0;
	}

	internal static int OrientRing(SgShapeRecord feat, int ifirst, int ilast, int positive)
	{
		// The sign of ComputeRingArea gives the direction, and zero area returns -2032. On a
		// mismatch the points, z and m values are reversed together and the area is negated, so a
		// ring of area 12 asked for negative adds -12 to feat.area.
		double area = ComputeRingArea(feat.pt, ifirst, ilast);
		if (area == 0d)
			return -2032;

		if (positive != 0 && area < 0d || positive == 0 && area > 0d)
		{
			area = -area;
			ReversePoints(feat, ifirst, ilast);
			if (feat.zpt != null)
				ReverseValues(feat.zpt, ifirst, ilast);
			if (feat.mval != null)
				ReverseValues(feat.mval, ifirst, ilast);
		}
		feat.area += area;
		return 0;
	}

	internal static void ReversePoints(SgShapeRecord f, int ia, int ib)
	{
		// Swaps ends inward over the inclusive range, so 2..5 swaps 2 with 5 and 3 with 4.
		for (; ia < ib; ia++, ib--)
		{
			SgSimpleIntPoint temp = f.pt[ia];
			f.pt[ia] = f.pt[ib];
			f.pt[ib] = temp;
		}
	}

	internal static void ReverseValues(long[] values, int ia, int ib)
	{
		for (; ia < ib; ia++, ib--)
		{
			long temp = values[ia];
			values[ia] = values[ib];
			values[ib] = temp;
		}
	}
}
