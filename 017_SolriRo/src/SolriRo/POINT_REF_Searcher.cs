/*
 * Orders point references by the point's x, then its y. PointPosition is ignored, so references to
 * equal points compare as 0.
 */
namespace SolriRo {
	using System.Collections.Generic;

	internal class POINT_REF_Searcher : IComparer<PointReference>
	{
		public virtual int Compare(PointReference pr1, PointReference pr2)
		{
			 if (pr1.Point.x < pr2.Point.x)
					return (-1);

			   if (pr1.Point.x > pr2.Point.x)
					return (1);

			   if (pr1.Point.y < pr2.Point.y)
					return (-1);

			   if (pr1.Point.y > pr2.Point.y)
					return (1);

			   return (0);
		}
	}
}
