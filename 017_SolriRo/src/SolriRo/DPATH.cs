/*
 * A path given as first and last indexes, with quad and shell values.
 */
namespace SolriRo {
	internal struct DPATH
	{
		public int ifirst;
		public int ilast;
		public ushort quad;
		public uint shell;
	}
}
