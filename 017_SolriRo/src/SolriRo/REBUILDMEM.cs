/*
 * An array of line records with an integer count named strings.
 */
namespace SolriRo {
	internal struct REBUILDMEM
	{
		public VF_LDEX[] lbase;
		public int strings;
	}
}
