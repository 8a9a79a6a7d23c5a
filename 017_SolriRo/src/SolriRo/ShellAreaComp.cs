/*
 * Orders shells by absolute area ascending, so the sign is ignored; equal magnitudes give 0.
 */
namespace SolriRo {
	using System;
	using System.Collections.Generic;

	internal class ShellAreaComp : IComparer<SHELL>
	{
		public virtual int Compare(SHELL a, SHELL b)
		{
			return (System.Math.Abs(a.area) > System.Math.Abs(b.area) ? 1 : (System.Math.Abs(a.area) < System.Math.Abs(b.area) ? -1 : 0));
		}
	}
}
