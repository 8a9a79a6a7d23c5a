/*
 * Like LDEX but holding an SgIntLine, with an index and status bytes.
 */
namespace SolriRo {
	internal struct SDELDEX
	{
		public SgIntLine line;
		public int index;
		public byte type;
		public byte used;
		public byte node;
		public byte not_used;
	}
}
