/*
 * Orders shells by part number, then by signed area, largest first; this ordering matches
 * PartAreaComp.
 */
namespace SolriRo {
	using System.Collections.Generic;

	internal class ShellNumberComp : IComparer<SHELL>
	{
		public virtual int Compare(SHELL a, SHELL b)
		{
			 if (a.partno != b.partno)
					return (a.partno <= b.partno ? -1 : 1);

			   return (a.area > b.area ? -1 : (a.area < b.area ? 1 : 0));
		}
	}
}
