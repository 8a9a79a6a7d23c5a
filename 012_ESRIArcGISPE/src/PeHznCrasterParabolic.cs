/*
 * Registers the Craster parabolic horizon and metadata callbacks under 43046. The projected
 * horizon is not computed in closed form. A preset world outline with point poles comes from
 * worldPointPolesSetup, and the projection's own forward transform then converts it in place.
 * Defaults fill three slots, and pcsinfo reports both poles as points on the edge.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Craster Parabolic
	/// </summary>
	internal class PeHznCrasterParabolic
	{
		//	EPSG:43046
		//	name: Craster_Parabolic
		//	param: Central_Meridian
		//	param-xypart: 2
		//	param-xyz: 2

		internal static PeHorzListEntry vector=new PeHorzListEntry(43046,new PeHorizonFunction(horizonGCS),new PeHorizonFunction(horizonPCS),null,null,new PePCSDefaultsFunction(defaults),new PePCSInfoFunction(pcsinfo));

		internal static PeHorizon[] 
		horizonGCS(double[] sph,double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph,parm);
		}
		internal static PeHorizon[] 
		horizonPCS(double[] sph,double[] parm)
		{
			PeHorizon[] r=null;

			r=PeHorizonPCSrtns.worldPointPolesSetup(.25,2E-13);

			// Zeroing parm[2], the slot pcsinfo reads as the central meridian, centres the outline
			// on the origin. The write goes to the caller's array, so a later pcsinfo call with
			// that array reports 0.
			parm[2]=0.0;
			if(r!=null)
				PePrjCrasterParabolic.forward(sph,parm,r[0].size,r[0].coord,null,null);

			return r;
		}

		internal static int 
		defaults(PeParameter[] parms)
		{
			parms[0]=PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[1]=PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[2]=PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			return 3;
		}

		internal static int 
		pcsinfo(PePCSInfo pcsinfo,PeProjcs projcs,double[] sph,double ang,double[] parm)
		{
			pcsinfo.north_pole_location=((int)PePCSInfo.POLE_LOCATION.EDGE_PCS);
			pcsinfo.north_pole_geometry=((int)PePCSInfo.POLE_GEOMETRY.POINT);
			pcsinfo.south_pole_location=((int)PePCSInfo.POLE_LOCATION.EDGE_PCS);
			pcsinfo.south_pole_geometry=((int)PePCSInfo.POLE_GEOMETRY.POINT);
			pcsinfo.is_horizon_convex_hull=true;
			pcsinfo.is_entire_world=true;
			pcsinfo.is_central_meridian_vertical=true;
			pcsinfo.central_meridian=parm[2]/ang;
			return 0;
		}

	} // class PeHznCrasterParabolic
}	// namespace
