/*
 * Orders polygon nodes by the x, then the y, of the point that each inode selects in m_pts. m_pts
 * must be set first, and equal points give 0.
 */
namespace SolriRo {
	using System.Collections.Generic;

	internal class PolyNodeSorter1 : IComparer<POLYNODE>
	{
		public SgSimpleIntPoint[] m_pts;
		public virtual int Compare(POLYNODE a, POLYNODE b)
		{
			 if (m_pts[a.inode].x != m_pts[b.inode].x)
					return (m_pts[a.inode].x >= m_pts[b.inode].x ? 1 : -1);

			   if (m_pts[a.inode].y != m_pts[b.inode].y)
					return (m_pts[a.inode].y >= m_pts[b.inode].y ? 1 : -1);

			   return (0);
		}
	}
}
