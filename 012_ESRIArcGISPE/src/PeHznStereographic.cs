/*
 * Supplies the stereographic entry of a horizon list. Both horizons are circles of angular radius
 * phimax about longitude parm[2] and latitude parm[6]. phimax comes from the scale factor in
 * parm[5]. The projected circle then goes through PePrjStereographic.forward with the central
 * meridian left as given. pcsinfo repeats the same radius rule to decide which poles the circle
 * reaches.
 */
using System;

namespace ESRI.ArcGIS.PE 
{
	class PeHznStereographic 
	{
		internal static PeHorzListEntry vector = new PeHorzListEntry (43026 , 
			new PeHorizonFunction (horizonGCS) , 
			new PeHorizonFunction (horizonPCS) , 
			null , 
			null , 
			new PePCSDefaultsFunction (defaults) , 
			new PePCSInfoFunction (pcsinfo) ) ; 

		internal static PeHorizon[] horizonGCS      /*return the horizon of the gcs*/
			(
			double[]	sph ,
			double[]	parm )
		{
			PeHorizon[]     horizons = null;
			double				a , anglestep , phi1 , phi2 , lam0 , phimax;

			a = sph[0];
			anglestep = (PeDefs.PE_PI / 180.0);

			phi1 = parm[6];
			phi2 = parm[5];
			lam0 = parm[2];

			// phimax = π − (π/4)·scale, clamped to [1°, 179°]. Scale 1 gives 135° and scale 2
			// gives 90°; scale 4 or more gives 0 or less and is raised to 1°.
			phimax = Math.PI - (Math.PI / 4.0) * phi2;
			phimax = (phimax > Math.PI - anglestep) ? (Math.PI - anglestep) : phimax ;
			phimax = (phimax < anglestep) ? anglestep : phimax ; 

			horizons = PeHorizonGCSrtns.circleSetup (a , 0.0 , lam0 , phi1 , phimax , 0.25 );

			return (horizons);
		}

		internal static PeHorizon[] horizonPCS      /*return the horizon of the pcs*/
			(
			double[]	sph ,
			double[]	parm )
		{
			PeHorizon[]     horizons = null;
			double				a , phi2 , phi1 , lam0 , phimax , delta;
			double				anglestep;

			a = sph[0];

			phi2 = parm[5];
			phi1 = parm[6];
			lam0 = parm[2];

			delta = 0.25;		/*degree (20+ use .5; 10+ use .25;*/
			anglestep = (PeDefs.PE_PI / 180.0);
			phimax = Math.PI - (Math.PI / 4.0) * phi2;
			phimax = (phimax > Math.PI - anglestep) ? (Math.PI - anglestep) : phimax ;
			phimax = (phimax < anglestep) ? anglestep : phimax ; 

			horizons = PeHorizonPCSrtns.circleSetup (a , 0.0 , lam0 , phi1 , phimax , delta );

			if(horizons != null)
				PePrjStereographic.forward (sph , parm , horizons[0].size , horizons[0].coord , null , null) ;

			return (horizons);
		}

		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[1] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			// Slots are filled out of index order and slots 3 and 4 are skipped, so the returned 5
			// is a count, not a bound.
			parms[5] = PeParmList.getParameter(PeParameterDefs.PE_PAR_SCALE_FACTOR);
			parms[2] = PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			parms[6] = PeParmList.getParameter(PeParameterDefs.PE_PAR_LATITUDE_OF_ORIGIN);
			return 5;
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			double S1, phi, maxphi;

			pcsinfo.is_horizon_edge_duplicated = false;
			pcsinfo.is_horizon_convex_hull = true;

			phi = parm[6];
			S1 = parm[5];
			maxphi = Math.PI - (Math.PI / 4.0) * S1;
			double maxCV = Math.PI - Math.PI / 180.0;
			maxphi = (maxphi > maxCV) ? maxCV : maxphi ;
			maxphi = (maxphi < Math.PI / 180.0) ? Math.PI / 180.0 : maxphi ;
			// The clamp keeps the radius at or below 179°, so the circle never covers the whole
			// world.
			pcsinfo.is_entire_world = false;
			// Past π/2, maxphi becomes the excess over π/2, and the circle reaches both poles
			// exactly when |phi| is below that excess. For scale 1 and phi = 30° the excess is
			// 45°, so both poles get location 2.
			if(maxphi > Math.PI / 2.0) 
			{
				maxphi -= Math.PI / 2.0;
				if(PeMacros.PE_ABS (phi) < maxphi)
				{
					pcsinfo.north_pole_location = 2;
					pcsinfo.north_pole_geometry = 1;
					pcsinfo.south_pole_location = 2;
					pcsinfo.south_pole_geometry = 1;
				}
				else if(PeMacros.PE_EQ (PeMacros.PE_ABS(phi) , maxphi))
				{
					if(phi > 0) 
					{
						pcsinfo.north_pole_location = 2;
						pcsinfo.north_pole_geometry = 1;
						pcsinfo.south_pole_location = 1;
						pcsinfo.south_pole_geometry = 1;
					} 
					else 
					{
						pcsinfo.north_pole_location = 1;
						pcsinfo.north_pole_geometry = 1;
						pcsinfo.south_pole_location = 2;
						pcsinfo.south_pole_geometry = 1;
					}
				}
				else 
				{
					if(phi > 0) 
					{
						pcsinfo.north_pole_location = 2;
						pcsinfo.north_pole_geometry = 1;
						pcsinfo.south_pole_location = 0;
						pcsinfo.south_pole_geometry = 0;
					} 
					else 
					{
						pcsinfo.north_pole_location = 0;
						pcsinfo.north_pole_geometry = 0;
						pcsinfo.south_pole_location = 2;
						pcsinfo.south_pole_geometry = 1;
					}
				}
			} 
			else if(PeMacros.PE_EQ (maxphi , PeDefs.PE_PI2)) 
			{
				if(PeMacros.PE_ZERO (phi)) 
				{
					pcsinfo.north_pole_location = 1;
					pcsinfo.north_pole_geometry = 1;
					pcsinfo.south_pole_location = 1;
					pcsinfo.south_pole_geometry = 1;
				} 
				else if(phi > 0) 
				{
					pcsinfo.north_pole_location = 2;
					pcsinfo.north_pole_geometry = 1;
					pcsinfo.south_pole_location = 0;
					pcsinfo.south_pole_geometry = 0;
				} 
				else 
				{
					pcsinfo.north_pole_location = 0;
					pcsinfo.north_pole_geometry = 0;
					pcsinfo.south_pole_location = 2;
					pcsinfo.south_pole_geometry = 1;
				}
			} 
			else 
			{
				// For a smaller cap, the threshold is PE_PI2 − maxphi. Below it no pole is
				// reached, at it the near pole lies on the rim, and above it the near pole is
				// reached.
				maxphi = PeDefs.PE_PI2 - maxphi;
				if(PeMacros.PE_ABS (phi) < maxphi) 
				{
					pcsinfo.north_pole_location = 0;
					pcsinfo.north_pole_geometry = 0;
					pcsinfo.south_pole_location = 0;
					pcsinfo.south_pole_geometry = 0;
				}
				else if(PeMacros.PE_EQ (PeMacros.PE_ABS(phi), maxphi)) 
				{
					if(phi > 0) 
					{
						pcsinfo.north_pole_location = 1;
						pcsinfo.north_pole_geometry = 1;
						pcsinfo.south_pole_location = 0;
						pcsinfo.south_pole_geometry = 0;
					} 
					else 
					{
						pcsinfo.north_pole_location = 0;
						pcsinfo.north_pole_geometry = 0;
						pcsinfo.south_pole_location = 1;
						pcsinfo.south_pole_geometry = 1;
					}
				}
				else 
				{
					if(phi > 0) 
					{
						pcsinfo.north_pole_location = 2;
						pcsinfo.north_pole_geometry = 1;
						pcsinfo.south_pole_location = 0;
						pcsinfo.south_pole_geometry = 0;
					}
					else 
					{
						pcsinfo.north_pole_location = 0;
						pcsinfo.north_pole_geometry = 0;
						pcsinfo.south_pole_location = 2;
						pcsinfo.south_pole_geometry = 1;
					}
				}
			}
			
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[2] / ang ;
			return(0);
		}
	};
}
