/*
 * Provides the Plate Carrée horizons under 43001. The geographic horizon comes from the shared
 * normal-cylindrical routine. The projected horizon is the rectangle spanning ±π·E in x and ±π/2·E
 * in y, where E is sph[0]. This is longitude and latitude in radians scaled by that axis. Defaults
 * fill three slots. pcsinfo describes line poles on the edge of a pannable rectangle.
 */
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Plate Carree
	/// </summary>
	internal class PeHznPlateCarree
	{
		//	EPSG:43001
		//	name: Plate_Carree
		//	param: Central_Meridian
		//	param-xypart: 2
		//	param-xyz: 2

		internal static PeHorzListEntry vector=new PeHorzListEntry(43001,new PeHorizonFunction(horizonGCS),new PeHorizonFunction(horizonPCS),null,null,new PePCSDefaultsFunction(defaults),new PePCSInfoFunction(pcsinfo));

		internal static PeHorizon[] horizonGCS(double[] sph,double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph,parm);
		}
		internal static PeHorizon[] horizonPCS(double[] sph,double[] parm)
		{
			PeHorizon[] r=null;
			// With E = 1 the corners become (−3.14159165, −1.57080) and (3.14159165, 1.57080).
			// Only x is moved inward, by 1.0e-6 on each side.
			double E=sph[0];

			r=new PeHorizon[1];
			if(r!=null)
			{
				r[0]=new PeHorizon();
				r[0].nump=1;
				r[0].kind=0;
				r[0].inclusive=1;
				r[0].replicate=0;
				r[0].size=2;
				r[0].coord=new double[r[0].size,2];
				if(r[0].coord!=null)
				{
					r[0].coord[0,0]=E*-PeDefs.PE_PI+1.0e-6;
					r[0].coord[0,1]=E*-PeDefs.PE_PI2;
					r[0].coord[1,0]=E*PeDefs.PE_PI-1.0e-6;
					r[0].coord[1,1]=E*PeDefs.PE_PI2;
				}
				else
					r=null;
			}
			return r;
		}
		internal static int defaults(PeParameter[] parms)
		{
			parms[0]=PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[1]=PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[2]=PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			return 3;
		}

		internal static int 
		pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph,double ang, double[] parm)
		{
			pcsinfo.north_pole_location=((int)PePCSInfo.POLE_LOCATION.EDGE_PCS);
			pcsinfo.north_pole_geometry=((int)PePCSInfo.POLE_GEOMETRY.LINE);
			pcsinfo.south_pole_location=((int)PePCSInfo.POLE_LOCATION.EDGE_PCS);
			pcsinfo.south_pole_geometry=((int)PePCSInfo.POLE_GEOMETRY.LINE);
			pcsinfo.is_horizon_convex_hull=true;
			pcsinfo.is_entire_world=true;
			pcsinfo.is_central_meridian_vertical=true;
			pcsinfo.is_pannable_rectangle=true;
			// The central meridian is reported as parm[2] divided by ang, the same as in the other
			// horizon entries.
			pcsinfo.central_meridian=(parm[2]/ang);
			return 0;
		}

	} // class PeHznPlateCarree
}	// namespace
