/*
 * Names one segment and one shell in each of two features.
 */
namespace SolriRo {

	internal struct SE_COMPLINE
	{
		public int iline1;
		public int iline2;
		public int ishell1;
		public int ishell2;
	}
}
