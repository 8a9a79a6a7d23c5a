/*
 * Orders integer points by x ascending, then by y; points with equal coordinates compare as 0.
 */
namespace SolriRo {
	using System.Collections.Generic;

	internal class PCompare : IComparer<SgSimpleIntPoint>
	{
		public virtual int Compare(SgSimpleIntPoint a, SgSimpleIntPoint b)
		{
			 if (a.x != b.x)
					return (a.x >= b.x ? 1 : -1);

			   if (a.y != b.y)
					return (a.y >= b.y ? 1 : -1);

			   return (0);
		}
	}
}
