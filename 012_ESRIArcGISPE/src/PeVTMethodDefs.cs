/*
 * Fixed integer codes for vertical-transformation methods; each constant is a distinct value, and
 * the _NS forms have codes separate from their base methods.
 */
namespace ESRI.ArcGIS.PE{

	public class PeVTMethodDefs{
		public const int PE_VTMTH_VTGRIDFILE			=129600;
		public const int PE_VTMTH_VERTICAL_OFFSET		=129616;
		public const int PE_VTMTH_VERTICAL_OFFSET_SLOPE	=129657;
		public const int PE_VTMTH_VERTCON				=129658;
		public const int PE_VTMTH_EGM96					=129661;
		public const int PE_VTMTH_GEOID					=129665;

		public const int PE_VTMTH_EGM96_NS				=129761;
		public const int PE_VTMTH_EGM84					=129861;
		public const int PE_VTMTH_EGM84_NS				=129961;
	}
}
