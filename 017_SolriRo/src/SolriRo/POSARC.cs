/*
 * An arc given by two endpoints, its center and its radius.
 */
namespace SolriRo {
	internal struct POSARC
	{
		public SgSimpleIntPoint p1;
		public SgSimpleIntPoint p2;
		public SgSimpleIntPoint center;
		public double radius;
	}
}
