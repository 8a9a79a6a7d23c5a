/*
 * Orders overlay line records by coordinates read through the OVDATA m: first endpoint x and y,
 * then second endpoint, then midpoint. m must be set before sorting.
 */
namespace SolriRo.overlay {
	using System.Collections.Generic;

	internal class ovLfcomp : IComparer<OV_LDEX>
	{
		public OVDATA m;
		public virtual int Compare(OV_LDEX a, OV_LDEX b)
		{
			   if (a.p1(m).x != b.p1(m).x)
					return a.p1(m).x <= b.p1(m).x ? -1 : 1;
			   else if (a.p1(m).y != b.p1(m).y)
					return a.p1(m).y <= b.p1(m).y ? -1 : 1;
			   else if (a.p2(m).x != b.p2(m).x)
					return a.p2(m).x <= b.p2(m).x ? -1 : 1;
			   else if (a.p2(m).y != b.p2(m).y)
					return a.p2(m).y <= b.p2(m).y ? -1 : 1;
			   else if (a.mid(m).x != b.mid(m).x)
					return a.mid(m).x <= b.mid(m).x ? -1 : 1;
			   else if (a.mid(m).y != b.mid(m).y)
					return a.mid(m).y <= b.mid(m).y ? -1 : 1;

                // Records equal in all six coordinates compare as 0.
                return 0;

		}
	}
}
