/*
 * Builds horizons for the rectified skew orthomorphic natural-origin projection (43053) by reusing
 * Hotine oblique Mercator code. The geographic horizon and pcsinfo delegate outright. The
 * projected horizon is first built by PeHznHotine and then pushed through this projection's
 * forward transform in place. Defaults fill seven slots chosen by parameter code rather than in
 * order.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Rectified Skew Orthomorphic Natural Origin
	/// </summary>
	internal class PeHznRectifiedSkewOrthomorphicNaturalOrigin
	{
		//	EPSG:43053
		//	name: Rectified_Skew_Orthomorphic_Natural_Origin

		internal static PeHorzListEntry vector=new PeHorzListEntry(43053,new PeHorizonFunction(horizonGCS),new PeHorizonFunction(horizonPCS),null,null,new PePCSDefaultsFunction(defaults),new PePCSInfoFunction(pcsinfo));

		internal static PeHorizon[] horizonGCS(double[] sph,double[] parm)
		{
			return PeHznHotineAzimuth.horizonGCS(sph,parm);
		}

		internal static PeHorizon[] horizonPCS(double[] sph,double[] parm)
		{
			PeHorizon[] r=null;
			// parm[15] is cleared before PeHznHotine builds the outline. It stays zero in the
			// caller's array for the forward call that follows.
			parm[15]=0.0;
			r=PeHznHotine.horizonPCS(sph,parm);

			if(r!=null)
				PePrjRectifiedSkewOrthomorphicNaturalOrigin.forward(sph,parm,r[0].size,r[0].coord,null,null);

			return r;
		}
		internal static int defaults(PeParameter[] parms)
		{
			parms[0]=PeParmList.getParameter(100001);
			parms[1]=PeParmList.getParameter(100002);
			parms[5]=PeParmList.getParameter(100003);
			parms[10]=PeParmList.getParameter(100012);
			parms[11]=PeParmList.getParameter(100022);
			parms[7]=PeParmList.getParameter(100004);
			parms[14]=PeParmList.getParameter(100039);
			// The 7 returned matches the slots filled (0, 1, 5, 7, 10, 11, 14). Every other slot
			// keeps whatever the caller left there.
			return 7;
		}

		internal static int 
		pcsinfo(PePCSInfo pcsinfo,PeProjcs projcs,double[] sph,double ang,double[] parm)
		{
			return PeHznHotine.pcsinfo(pcsinfo,projcs,sph,ang,parm);
		}

	}	// class PeHznRectifiedSkewOrthomorphicNaturalOrigin
}	// namespace
