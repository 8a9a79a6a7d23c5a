/*
 * Orders nodes by inode ascending; equal inodes return 1, never 0.
 */
namespace SolriRo {
	using System.Collections.Generic;

	internal class PolyNodeSorter2 : IComparer<POLYNODE>
	{
		public virtual int Compare(POLYNODE a, POLYNODE b)
		{
			return (a.inode >= b.inode ? 1 : -1);
		}
	}
}
