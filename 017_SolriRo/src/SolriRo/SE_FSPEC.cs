/*
 * Counts of pieces, shells and paths for one feature.
 */
namespace SolriRo {
	internal struct SE_FSPEC
	{
		public int pieces;
		public int shells;
		public int paths;
	}
}
