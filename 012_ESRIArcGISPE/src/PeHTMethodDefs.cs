/*
 * Defines integer codes for the affine and 2D projective parametric methods.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeHTMethodDefs
	{
		public const int PE_HTMTH_AFFINE_PARAMETRIC = 119624;
		public const int PE_HTMTH_2D_PROJECTIVE_PARAMETRIC = 119625;
	}
}
