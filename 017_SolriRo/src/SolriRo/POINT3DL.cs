/*
 * A point with 64-bit integer x, y and z coordinates.
 */
namespace SolriRo {
	internal struct POINT3DL
	{
		public long x;
		public long y;
		public long z;
	}
}
