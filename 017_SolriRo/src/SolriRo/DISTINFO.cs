/*
 * Two feature specs with a minimum-distance value and an inside-test flag.
 */
namespace SolriRo {
	internal struct DISTINFO
	{
		public SE_FEATURESPEC pf;
		public SE_FEATURESPEC sf;
		public double mindist2;
		public int test_inside;
	}
}
