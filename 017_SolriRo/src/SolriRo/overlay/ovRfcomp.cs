/*
 * Orders shell references by type ascending; equal types give 0.
 */
namespace SolriRo.overlay {
	using System.Collections.Generic;

	internal class ovRfcomp : IComparer<SHELLREF>
	{
		public virtual int Compare(SHELLREF a, SHELLREF b)
		{
			 return (a.type > b.type ? 1 : (a.type >= b.type ? 0 : -1));
		}
	}
}
