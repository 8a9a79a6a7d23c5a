/*
 * Orders POLY_SHELL records by absolute area ascending, so an area of -5 sorts after 3.
 */
namespace SolriRo {
	using System;
	using System.Collections.Generic;

	internal class ShellAreaSorter : IComparer<POLY_SHELL>
	{
		public virtual int Compare(POLY_SHELL a, POLY_SHELL b)
		{
			return (System.Math.Abs(a.area) > System.Math.Abs(b.area) ? 1 : (System.Math.Abs(a.area) < System.Math.Abs(b.area) ? -1 : 0));
		}
	}
}
