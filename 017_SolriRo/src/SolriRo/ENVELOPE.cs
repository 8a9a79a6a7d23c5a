/*
 * Integer bounding box: 64-bit minimum and maximum x and y.
 */
namespace SolriRo {
	internal struct ENVELOPE
	{
		public long minx;
		public long miny;
		public long maxx;
		public long maxy;
	}
}
