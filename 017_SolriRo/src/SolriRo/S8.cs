/*
 * Puts a double and its eight bytes at offset 0 for byte reinterpretation.
 */
namespace SolriRo {
	using System.Runtime.InteropServices;

	[StructLayout(LayoutKind.Explicit, Pack = 8)]
	internal struct S8
	{
		[FieldOffset(0)]
		public B8 b8;
		[FieldOffset(0)]
		public double D;
	}
}
