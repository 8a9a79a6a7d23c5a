/*
 * A code index with single-byte sof and prec fields and a signed level.
 */
namespace SolriRo {
	internal struct LOGIC_RECORD
	{
		public int icode;
		public byte sof;
		public sbyte level;
		public byte prec;
	}
}
