/*
 * Named integer codes for angular units (radian, degree, minute, second, grad, gon and others),
 * exposed as public constants for other code to compare against.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeAngunitDefs
	{
		public const int PE_U_RADIAN = 9101;
		public const int PE_U_DEGREE = 9102;
		public const int PE_U_MINUTE = 9103;
		public const int PE_U_SECOND = 9104;
		public const int PE_U_GRAD = 9105;
		public const int PE_U_GON = 9106;
		public const int PE_U_MICRORADIAN = 9109;
		public const int PE_U_MINUTE_CENTESIMAL = 9112;
		public const int PE_U_SECOND_CENTESIMAL = 9113;
		public const int PE_U_MIL_6400 = 9114;
	}
}
