/*
 * Lists the HTMethod vectors: affine and 2D projective parametric.
 */
namespace ESRI.ArcGIS.PE {
	internal class PeHTMethListTable {

		internal static PeHTMethListEntry[] mList= {
			PeHtmAffineParametric.vector,
			PeHtm2DProjectiveParametric.vector
		};
	}
}
