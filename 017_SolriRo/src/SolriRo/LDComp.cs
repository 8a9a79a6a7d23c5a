/*
 * Orders line records by the coordinates of their endpoints, which it looks up in the point array
 * m_pt.
 */
namespace SolriRo {
	using System.Collections.Generic;

	internal class LDComp : IComparer<VF_LDEX>
	{
		public SgSimpleIntPoint[] m_pt;
		public virtual int Compare(VF_LDEX a, VF_LDEX b)
		{
			 // Compares the first endpoint's x, then y, then the second endpoint's x and y. Ties
			 // fall to the imid difference. m_pt must be set before sorting.
			 if (m_pt[a.ip1].x != m_pt[b.ip1].x)
					return (m_pt[a.ip1].x <= m_pt[b.ip1].x ? -1 : 1);

			   if (m_pt[a.ip1].y != m_pt[b.ip1].y)
					return (m_pt[a.ip1].y <= m_pt[b.ip1].y ? -1 : 1);

			   if (m_pt[a.ip2].x != m_pt[b.ip2].x)
					return (m_pt[a.ip2].x <= m_pt[b.ip2].x ? -1 : 1);

			   if (m_pt[a.ip2].y != m_pt[b.ip2].y)
					return (m_pt[a.ip2].y <= m_pt[b.ip2].y ? -1 : 1);

			   return (a.imid - b.imid);
		}
	}
}
