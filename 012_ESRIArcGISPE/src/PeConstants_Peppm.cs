namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Slots of the stereographic projection's constants block (PeConstants.ivals and dvals).
	/// </summary>
	internal class PeConstants_Peppm
	{
		internal const int PE_ITH_CI_LEN = 0;
		internal const int PE_ITH_CD_LEN = 1;
		internal const int PE_CONST_STEREO_IVALS = 2;

		internal const int PE_ITH_CONST1 = 0;
		internal const int PE_ITH_CONST2 = 1;
		internal const int PE_ITH_CONST3 = 2;
		internal const int PE_ITH_CONST4 = 3;
		internal const int PE_ITH_CONST5 = 4;
		internal const int PE_ITH_CONST6 = 5;
		internal const int PE_ITH_CONST7 = 6;
		/// <summary>First of the 16 conformal-latitude series constants (ellipsoid only).</summary>
		internal const int PE_ITH_CONST_MU3 = 7;

		internal const int PE_CONST_STEREO_DVALS_SPH = 3;
		internal const int PE_CONST_STEREO_DVALS_ELL = PE_ITH_CONST_MU3 + 16;
	}
}
