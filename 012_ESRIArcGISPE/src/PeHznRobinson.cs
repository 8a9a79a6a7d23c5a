/*
 * Supplies the Robinson entry of a horizon list. The geographic horizon is the shared
 * normal-cylindrical one. The projected horizon is a world outline from
 * worldStraightLinePolesSetup, projected in place by PePrjRobinson.forward after the caller's
 * central meridian slot is zeroed.
 */
namespace ESRI.ArcGIS.PE 
{
	class PeHznRobinson 
	{
		internal static PeHorzListEntry vector = new PeHorzListEntry (43030 , 
			new PeHorizonFunction (horizonGCS) , 
			new PeHorizonFunction (horizonPCS) , 
			null , 
			null , 
			new PePCSDefaultsFunction (defaults) , 
			new PePCSInfoFunction (pcsinfo) ) ;

		internal static PeHorizon[] horizonGCS  /*return the horizon of the gcs */
			(
			double[]	sph ,
			double[]	parm )
		{
			return(PeHorizonGCSrtns.normalCylindrical (sph , parm));
		}

		internal static PeHorizon[] horizonPCS     /*return the horizon of the pcs */
			(
			double[]	sph ,         /*array of doubles with sphere definition up to 10 doubles */
			double[]	parm )        /*array of doubles with parm definition up to 10 doubles */
		{
			PeHorizon[]     horizons = null;
			
			horizons = PeHorizonPCSrtns.worldStraightLinePolesSetup (0.25 , 0.1 , 89.0 , 2.0e-13);
			parm[2] = 0.0;

			if(horizons != null)
				PePrjRobinson.forward (sph , parm , horizons[0].size , horizons[0].coord , null , null) ;

			return(horizons);
		}

		/// <summary>
		/// Three-point interpolation in the table x, f. The first i from 2 with u &lt;= x[i] sets
		/// c, which is u's fraction of the way from x[i-1] to x[i]. The weights form the parabola
		/// through f[i-2], f[i-1] and f[i] at c = -1, 0 and 1, so c = 0 returns f[i-1] and c = 1
		/// returns f[i]. A u past every node, or an n below 3, returns f[n-1].
		/// </summary>
		internal static double interpolate( double[] x , double[] f , int n , double u )
		{
			int i ;
			for( i = 2 ; i < n ; i++ )
			{
				if( u <= x[i] )
				{
					double c = (u - x[i-1])/(x[i] - x[i-1]) ;
					double ret = c*(c - 1.0)/2.0*f[i-2] + (1.0 - c)*(1.0 + c) * f[i-1] +
						c*(c+1.0)/2.0*f[i] ;
					return ret ;
				}
			}
			return f[n-1] ;
		}

		internal static int defaults(PeParameter[] parms){

			parms[0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[1] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[2] = PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			return 3;
		}
		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			pcsinfo.north_pole_location = 1;
			pcsinfo.north_pole_geometry= 2;
			pcsinfo.south_pole_location = 1;
			pcsinfo.south_pole_geometry= 2;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;
			pcsinfo.is_densification_needed = true;
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[2] / ang ;
			return(0);
		}
	};
}
