/*
 * A line with an index and four single-byte status fields.
 */
namespace SolriRo {
	internal struct LDEX
	{
		public SgSimpleIntLine line;
		public int index;
		public byte type;
		public byte used;
		public byte node;
		public byte not_used;
	}
}
