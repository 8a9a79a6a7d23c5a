/*
 * A 3D segment between two 64-bit integer points, p1 and p2.
 */
namespace SolriRo {
	internal struct LINE3DL
	{
		public POINT3DL p1;
		public POINT3DL p2;
	}
}
