/*
 * Orders vector records by their vector value, largest first; equal values give 0.
 */
namespace SolriRo {
	using System.Collections.Generic;

	internal class VectComp : IComparer<VF_VECT>
	{
		public virtual int Compare(VF_VECT a, VF_VECT b)
		{
			 return (a.vector == b.vector ? 0 : (a.vector > b.vector ? -1 : 1));
		}
	}
}
