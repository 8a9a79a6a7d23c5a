/*
 * Four raw bytes that S4 overlays on an int for byte access.
 */
namespace SolriRo {
	internal struct B4
	{
		public byte b0;
		public byte b1;
		public byte b2;
		public byte b3;
	}
}
