/*
 * Puts an int and its four bytes at offset 0 for byte reinterpretation.
 */
namespace SolriRo {
	using System.Runtime.InteropServices;

	[StructLayout(LayoutKind.Explicit, Pack = 8)]
	internal struct S4
	{
		[FieldOffset(0)]
		public B4 b4;
		[FieldOffset(0)]
		public int L;
	}
}
