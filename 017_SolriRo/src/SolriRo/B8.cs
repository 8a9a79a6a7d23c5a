/*
 * Eight raw bytes that S8 overlays on a double for byte access.
 */
namespace SolriRo {
	internal struct B8
	{
		public byte b0;
		public byte b1;
		public byte b2;
		public byte b3;
		public byte b4;
		public byte b5;
		public byte b6;
		public byte b7;
	}
}
