/*
 * Byte buffers for code and tokens, plus integer counts and index fields.
 */
namespace SolriRo {
	internal struct COMPILER_INFO
	{
		public byte[] codebase;
		public byte[] tokbase;
		public int tokens;
		public int exprsize;
		public int itok;
		public int ictok;
		public int icodebuffer;
		public int iccp;
	}
}
