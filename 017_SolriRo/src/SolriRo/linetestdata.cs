/*
 * Compares one segment of a primary feature with one segment of a secondary feature and records
 * what they share in m_psd. Shared endpoints, crossings and overlaps flag the points involved in
 * pflag and sflag and set bits in mask. They also mark both shells as sected and raise cells of
 * dims, whose rows are primary locations and columns secondary locations (boundary 0, interior 1,
 * exterior 2). m_pf and m_psd must be set before linetest runs, and m_psd keeps its results from
 * one call to the next.
 */
namespace SolriRo {
	internal class linetestdata : linetestdatabase
	{
		/// <summary>
		/// Bits in shellFlags: the segment starts or ends at its shell's first or last point, for
		/// the primary and then the secondary.
		/// </summary>
		private const int FIRST_ON_SHELL = 1;
		private const int LAST_ON_SHELL = 2;
		private const int FIRST_ON_SHELL2 = 4;
		private const int LAST_ON_SHELL2 = 8;

		/// <summary>
		/// Bits in matched: line1.p1 equals line2.p1 or line2.p2, and line1.p2 equals line2.p1 or
		/// line2.p2.
		/// </summary>
		private const int MATCHED_POINT1 = 1;
		private const int MATCHED_POINT2 = 2;
		private const int MATCHED_POINT3 = 4;
		private const int MATCHED_POINT4 = 8;

		/// <summary>
		/// Codes OR-ed into the per-point pflag and sflag bytes.
		/// </summary>
		private const int POINT_CODE = 1;
		private const int CHAIN_CODE = 4;
		private const int SEGMENT_CODE = 8;

		/// <summary>
		/// Row and column indexes into m_psd.dims.
		/// </summary>
		private const int BOUNDARY = 0;
		private const int INTERIOR = 1;
		private const int EXTERIOR = 2;

		/// <summary>
		/// Values compared against m_psd.polys.
		/// </summary>
		private const int NOT_POLY = 0;
		private const int ARC = 1;
		private const int POLYGON = 2;

		/// <summary>
		/// Primary feature, indexed by compline.iline1 and ishell1.
		/// </summary>
		public SE_FEATURESPEC m_pf;
		/// <summary>
		/// Secondary feature and the shared result state that linetest writes.
		/// </summary>
		public SEARCHDATA m_psd;

		/// <summary>
		/// Raises a dims cell to 0 only while it is negative, so an existing 1 or 2 is never
		/// lowered.
		/// </summary>
		private void SetAtLeastZero(int row, int col)
		{
			if (m_psd.dims[row, col] < 0)
			{
				  m_psd.dims[row, col] = 0;
			}
		}

		/// <summary>
		/// Returns 0 on every path; all of its results are written into m_psd, the flag arrays and
		/// the shells.
		/// </summary>
		public override int linetest(ref SE_COMPLINE compline)
		{
			byte shellFlags;
			byte matched;
			int iline1;
			int iline2;
			int primaryClosed;
			int secondaryClosed;
			int first;
			int last;
			int sectType;
			int result;
			ZLINE zline1;
			ZLINE zline2;
			ZLINE overlap1;
			ZLINE overlap2;
			SgSimpleIntPoint sectPoint;
			SgSimpleIntLine line1;
			SgSimpleIntLine line2;

			matched = 0;
			shellFlags = 0;
			primaryClosed = 0;
			secondaryClosed = 0;

			line1 = new SgSimpleIntLine();
			line2 = new SgSimpleIntLine();
			sectPoint = new SgSimpleIntPoint();

			// Each segment runs from point iline to point iline + 1, so both indexes must exist.
			line1.p1 = m_pf.feat.pt[compline.iline1];
			line1.p2 = m_pf.feat.pt[compline.iline1 + 1];
			line2.p1 = m_psd.sf.feat.pt[compline.iline2];
			line2.p2 = m_psd.sf.feat.pt[compline.iline2 + 1];

			// A new shell pair clears onside before any work on it.
			if (m_psd.ishell1 != compline.ishell1 || m_psd.ishell2 != compline.ishell2)
			{
				m_psd.ishell1 = compline.ishell1;
				m_psd.ishell2 = compline.ishell2;
				m_psd.onside = 0;
			}

			iline1 = compline.iline1;
			iline2 = compline.iline2;

			// A linear shell counts as closed when its first and last points coincide; closed
			// shells later have their boundary cells reset to -1.
			if (m_psd.pdim == 1)
			{
				  first = m_pf._shells[compline.ishell1].ifirst;
				  last = m_pf._shells[compline.ishell1].ilast;

				  if (m_pf.feat.pt[first].x == m_pf.feat.pt[last].x && m_pf.feat.pt[first].y == m_pf.feat.pt[last].y)
				  {
					   primaryClosed = 1;
				  }
				  else
				  {
					   primaryClosed = 0;
				  }
			}

			if (m_psd.sdim == 1)
			{
				  first = m_psd.sf._shells[compline.ishell2].ifirst;
				  last = m_psd.sf._shells[compline.ishell2].ilast;

				  if (m_psd.sf.feat.pt[first].x == m_psd.sf.feat.pt[last].x && m_psd.sf.feat.pt[first].y == m_psd.sf.feat.pt[last].y)
				  {
					   secondaryClosed = 1;
				  }
				  else
				  {
					   secondaryClosed = 0;
				  }
			}

			// Area features flag both ends as boundary. For lines, take shell points 0 to 3:
			// segment 0 gets FIRST_ON_SHELL and segment 2, which ends at 3, gets LAST_ON_SHELL.
			if (m_psd.pdim == 2)
			{
				  shellFlags |= (FIRST_ON_SHELL | LAST_ON_SHELL);
			}
			else
			{
				  if (compline.iline1 == m_pf._shells[compline.ishell1].ifirst)
				  {
					   shellFlags |= FIRST_ON_SHELL;
				  }

				  if (compline.iline1 + 1 == m_pf._shells[compline.ishell1].ilast)
				  {
					   shellFlags |= LAST_ON_SHELL;
				  }
			}

			if (m_psd.sdim == 2)
			{
				  shellFlags |= (FIRST_ON_SHELL2 | LAST_ON_SHELL2);
			}
			else
			{
				  if (compline.iline2 == m_psd.sf._shells[compline.ishell2].ifirst)
				  {
					   shellFlags |= FIRST_ON_SHELL2;
				  }

				  if (compline.iline2 + 1 == m_psd.sf._shells[compline.ishell2].ilast)
				  {
					   shellFlags |= LAST_ON_SHELL2;
				  }
			}

			// line1.p1 can match at most one end of line2. The masked flags decide whether each
			// side of the shared point counts as boundary or interior, and that cell is raised to
			// 0.
			if (line1.p1.x == line2.p1.x && line1.p1.y == line2.p1.y)
			{
				  //line1.p1 == line2.p1
				  matched |= MATCHED_POINT1;
				  m_psd.pflag[iline1] = (byte)(m_psd.pflag[iline1] | POINT_CODE);
				  m_psd.sflag[iline2] = (byte)(m_psd.sflag[iline2] | POINT_CODE);

				  switch (shellFlags & (FIRST_ON_SHELL | FIRST_ON_SHELL2))
				  {
				  case 0:
					   SetAtLeastZero(INTERIOR, INTERIOR);
					   break;
				  case FIRST_ON_SHELL:
					   SetAtLeastZero(BOUNDARY, INTERIOR);
					   break;
				  case FIRST_ON_SHELL2:
					   SetAtLeastZero(INTERIOR, BOUNDARY);
					   break;
				  case FIRST_ON_SHELL | FIRST_ON_SHELL2:
					   SetAtLeastZero(BOUNDARY, BOUNDARY);
					   break;
				  }
			}
			else if (line1.p1.x == line2.p2.x && line1.p1.y == line2.p2.y)
			{
				  //line1.p1 == line2.p2
				  matched |= MATCHED_POINT2;
				  m_psd.pflag[iline1] = (byte)(m_psd.pflag[iline1] | POINT_CODE);
				  m_psd.sflag[iline2 + 1] = (byte)(m_psd.sflag[iline2 + 1] | POINT_CODE);

				  switch (shellFlags & (FIRST_ON_SHELL | LAST_ON_SHELL2))
				  {
				  case 0:
					   SetAtLeastZero(INTERIOR, INTERIOR);
					   break;
				  case FIRST_ON_SHELL:
					   SetAtLeastZero(BOUNDARY, INTERIOR);
					   break;
				  case LAST_ON_SHELL2:
					   SetAtLeastZero(INTERIOR, BOUNDARY);
					   break;
				  case FIRST_ON_SHELL | LAST_ON_SHELL2:
					   SetAtLeastZero(BOUNDARY, BOUNDARY);
					   break;
				  }
			}

			// This test is skipped when line2.p1 is already taken, and the else branch skips
			// line2.p2 likewise. So 1|4 is the same segment in the same direction, and 2|3 is the
			// same segment reversed: (0,0)-(10,0) against (10,0)-(0,0) gives 6.
			if (matched != MATCHED_POINT1 && line1.p2.x == line2.p1.x && line1.p2.y == line2.p1.y)
			{
				  //line1.p2 == line2.p1
				  matched |= MATCHED_POINT3;
				  m_psd.pflag[iline1 + 1] = (byte)(m_psd.pflag[iline1 + 1] | POINT_CODE);
				  m_psd.sflag[iline2] = (byte)(m_psd.sflag[iline2] | POINT_CODE);

				  switch (shellFlags & (LAST_ON_SHELL | FIRST_ON_SHELL2))
				  {
				  case 0:
					   SetAtLeastZero(INTERIOR, INTERIOR);
					   break;
				  case LAST_ON_SHELL:
					   SetAtLeastZero(BOUNDARY, INTERIOR);
					   break;
				  case FIRST_ON_SHELL2:
					   SetAtLeastZero(INTERIOR, BOUNDARY);
					   break;
				  case LAST_ON_SHELL | FIRST_ON_SHELL2:
					   SetAtLeastZero(BOUNDARY, BOUNDARY);
					   break;
				  }
			}
			else if (matched != MATCHED_POINT2 && line1.p2.x == line2.p2.x && line1.p2.y == line2.p2.y)
			{
				  //line1.p2 == line2.p2
				  matched |= MATCHED_POINT4;
				  m_psd.pflag[iline1 + 1] = (byte)(m_psd.pflag[iline1 + 1] | POINT_CODE);
				  m_psd.sflag[iline2 + 1] = (byte)(m_psd.sflag[iline2 + 1] | POINT_CODE);

				  switch (shellFlags & (LAST_ON_SHELL | LAST_ON_SHELL2))
				  {
				  case 0:
					   SetAtLeastZero(INTERIOR, INTERIOR);
					   break;
				  case LAST_ON_SHELL:
					   SetAtLeastZero(BOUNDARY, INTERIOR);
					   break;
				  case LAST_ON_SHELL2:
					   SetAtLeastZero(INTERIOR, BOUNDARY);
					   break;
				  case LAST_ON_SHELL | LAST_ON_SHELL2:
					   SetAtLeastZero(BOUNDARY, BOUNDARY);
					   break;
				  }
			}

			// With no shared endpoint, the segments are intersected as ZLINEs. A type 2 result
			// goes to mv, any other nonzero type goes to mu with sectPoint, and both shells are
			// marked sected.
			if (matched == 0)
			{
				  zline1 = new ZLINE();
				  zline2 = new ZLINE();

				  Module.dw(ref zline1, ref line1);
				  Module.dw(ref zline2, ref line2);

				  sectType = Module.dx(ref zline1, ref zline2, ref sectPoint);
				  if (sectType != 0)
				  {
						if (sectType == 2)
						{
							 Module.mv(ref line1, ref line2, iline1, iline2, matched, shellFlags, ref compline, this.m_psd, this.m_pf);
						}
						else
						{
							 Module.mu(ref line1, ref line2, ref sectPoint, iline1, iline2, shellFlags, this.m_psd, this.m_pf);
						}

						m_psd.sf._shells[compline.ishell2].sected = 1;
						m_pf._shells[compline.ishell1].sected = 1;
				  }

				  // A closed line has no boundary, so its boundary cells go back to -1 even after
				  // contact above.
				  if (primaryClosed != 0)
				  {
						m_psd.dims[BOUNDARY, EXTERIOR] = -1;
						m_psd.dims[BOUNDARY, INTERIOR] = -1;
						m_psd.dims[BOUNDARY, BOUNDARY] = -1;
				  }

				  if (secondaryClosed != 0)
				  {
						m_psd.dims[EXTERIOR, BOUNDARY] = -1;
						m_psd.dims[INTERIOR, BOUNDARY] = -1;
				  }

				  result = 0;
			}
			else
			{
				  // Any shared endpoint sets bit 2 in mask and marks both shells sected.
				  m_psd.mask = m_psd.mask | 2u;
				  m_psd.sf._shells[compline.ishell2].sected = 1;
				  m_pf._shells[compline.ishell1].sected = 1;

				  switch (matched)
				  {
				  // Reversed identical segment: sets bit 16 and SEGMENT_CODE, gives polygons
				  // exterior-interior cells of 2, and adds the segment's length to comlength.
				  case (MATCHED_POINT2 | MATCHED_POINT3):

						m_psd.mask = m_psd.mask | 16u;
						m_psd.pflag[iline1] = (byte)(m_psd.pflag[iline1] | SEGMENT_CODE);
						m_psd.sflag[iline2] = (byte)(m_psd.sflag[iline2] | SEGMENT_CODE);
						if (m_psd.polys == POLYGON)
						{
							 m_psd.dims[EXTERIOR, INTERIOR] = 2;
							 m_psd.dims[INTERIOR, EXTERIOR] = 2;
						}
						m_psd.comlength = m_psd.comlength + Module.Length2D(m_pf.feat.pt, compline.iline1, (compline.iline1 + 1));
						break;
				  // Same-direction identical segment: sets bit 8 and CHAIN_CODE, gives polygons an
				  // interior-interior cell of 2, and adds the segment's length.
				  case (MATCHED_POINT1 | MATCHED_POINT4):

						m_psd.mask = m_psd.mask | 8u;
						m_psd.pflag[iline1] = (byte)(m_psd.pflag[iline1] | CHAIN_CODE);
						m_psd.sflag[iline2] = (byte)(m_psd.sflag[iline2] | CHAIN_CODE);
						if (m_psd.polys == POLYGON)
						{
							 m_psd.dims[INTERIOR, INTERIOR] = 2;
						}
						m_psd.comlength = m_psd.comlength + Module.Length2D(m_pf.feat.pt, compline.iline1, (compline.iline1 + 1));
						break;
				  }

				  // A fully shared segment sets a 1 where each side's segment lies. For plain
				  // lines that is interior against interior, for ARC the line's interior against
				  // the other's boundary, and for polygons boundary against boundary.
				  if (matched == (MATCHED_POINT2 | MATCHED_POINT3) || matched == (MATCHED_POINT1 | MATCHED_POINT4))
				  {
						switch (m_psd.polys)
						{
						case NOT_POLY:

							 m_psd.dims[INTERIOR, INTERIOR] = 1;
							 break;
						case ARC:

							 if (m_psd.pdim == 1)
							 {
								  m_psd.dims[INTERIOR, BOUNDARY] = 1;
							 }
							 else
							 {
								  m_psd.dims[BOUNDARY, INTERIOR] = 1;
							 }
							 break;
						case POLYGON:

							 m_psd.dims[BOUNDARY, BOUNDARY] = 1;
							 break;
						}
				  }
				  else
				  {
						// With only one endpoint shared, mv runs when gf returns 2 for the two
						// ZLINEs.
						overlap1 = new ZLINE();
						overlap2 = new ZLINE();

						Module.dw(ref overlap1, ref line1);
						Module.dw(ref overlap2, ref line2);

						if (Module.gf(ref overlap1, ref overlap2) == 2)
						{
							 Module.mv(ref line1, ref line2, iline1, iline2, matched, shellFlags, ref compline, this.m_psd, this.m_pf);
						}
				  }

				  // Same boundary reset as above, except that here the secondary case also clears
				  // boundary-boundary.
				  if (primaryClosed != 0)
				  {
						m_psd.dims[BOUNDARY, EXTERIOR] = -1;
						m_psd.dims[BOUNDARY, INTERIOR] = -1;
						m_psd.dims[BOUNDARY, BOUNDARY] = -1;
				  }

				  if (secondaryClosed != 0)
				  {
						m_psd.dims[EXTERIOR, BOUNDARY] = -1;
						m_psd.dims[INTERIOR, BOUNDARY] = -1;
						m_psd.dims[BOUNDARY, BOUNDARY] = -1;
				  }

				  result = 0;
			}

			return result;
		}
	}
}
