/*
 * Pairs an integer point with its PointPosition index value.
 */
namespace SolriRo {
	internal struct PointReference
	{
		public SgSimpleIntPoint Point;
		public int PointPosition;
	}
}
