/*
 * Supplies the equidistant conic entry of a horizon list. The geographic horizon reuses the Albers
 * one. The projected horizon comes from the shared conic1 ring and is projected in place by
 * PePrjEquidistantConic.forward after the central meridian slot is zeroed. pcsinfo sorts the
 * standard parallels in slots 3 and 4 into cases that set the pole codes, hull and densification
 * flags.
 */
using System;

namespace ESRI.ArcGIS.PE 
{
	class PeHznEquidistantConic 
	{
		internal static PeHorzListEntry vector = new PeHorzListEntry (43027 , 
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
			return (PeHznAlbers.horizonGCS (sph , parm));
		}


		internal static PeHorizon[] horizonPCS      /*return the horizon of the pcs*/
			(
			double[]	sph ,
			double[]	parm )
		{ 
			PeHorizon[]     horizons = null;

			// Writing here changes the caller's parm array.
			parm[2] = 0.0;
			horizons = PeHorizonPCSrtns.conic1 (sph , parm);

			if(horizons != null)
				PePrjEquidistantConic.forward (sph , parm , horizons[0].size , horizons[0].coord , null , null);

			return (horizons);
		}

		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[1] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[2] = PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			parms[6] = PeParmList.getParameter(PeParameterDefs.PE_PAR_LATITUDE_OF_ORIGIN);
			parms[3] = PeParmList.getParameter(PeParameterDefs.PE_PAR_STANDARD_PARALLEL_1);
			parms[4] = PeParmList.getParameter(PeParameterDefs.PE_PAR_STANDARD_PARALLEL_2);
			// The return value counts the slots filled, not the highest index: slot 5 is left
			// untouched.
			return 6;
		}
		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			double phi1, phi2;

			phi1 = parm[3];
			phi2 = parm[4];

			pcsinfo.is_horizon_edge_duplicated = false;
			pcsinfo.is_entire_world = true;
			// Parallels at opposite poles return -1 before the central meridian is set. Every
			// later branch returns 0.
			if( PeMacros.PE_EQ (phi1 , -phi2) && PeMacros.PE_EQ (PeMacros.PE_ABS (phi1) , Math.PI / 2.0)) 
			{
				return -1;
			} 
			else if(PeMacros.PE_EQ (phi1 , -phi2)) 
			{
				pcsinfo.north_pole_location = 1;
				pcsinfo.north_pole_geometry= 2;
				pcsinfo.south_pole_location = 1;
				pcsinfo.south_pole_geometry= 2;
				pcsinfo.is_horizon_convex_hull = true;
			}
			else if (PeMacros.PE_EQ (phi1 , phi2) && PeMacros.PE_EQ (PeMacros.PE_ABS (phi1) , Math.PI / 2.0))
			{
				pcsinfo.is_horizon_convex_hull = true;
				if(phi1 > 0) 
				{
					pcsinfo.north_pole_location = 2;
					pcsinfo.north_pole_geometry= 1;
					pcsinfo.south_pole_location = 1;
					pcsinfo.south_pole_geometry= 3;
				} 
				else 
				{
					pcsinfo.north_pole_location = 1;
					pcsinfo.north_pole_geometry= 3;
					pcsinfo.south_pole_location = 2;
					pcsinfo.south_pole_geometry= 1;
				}
			}
			else if(PeMacros.PE_EQ (PeMacros.PE_ABS (phi1) , Math.PI / 2.0) || PeMacros.PE_EQ (PeMacros.PE_ABS (phi2) , Math.PI / 2.0)) 
			{
				pcsinfo.is_horizon_convex_hull = true;
				double k0, e2, sphi1, sphi2 , qphi1 , qphi2;

				int sign = (PeMacros.PE_EQ (PeMacros.PE_ABS (phi1) , Math.PI / 2.0)) ? (int)PeMacros.PE_SGN (1.0 , phi1) : (int)PeMacros.PE_SGN (1.0 , phi2);
				if(sign > 0) 
				{
					pcsinfo.north_pole_location = 1;
					pcsinfo.north_pole_geometry= 1;
					pcsinfo.south_pole_location = 1;
					pcsinfo.south_pole_geometry= 3;
				}
				else 
				{
					pcsinfo.north_pole_location = 1;
					pcsinfo.north_pole_geometry= 3;
					pcsinfo.south_pole_location = 1;
					pcsinfo.south_pole_geometry= 1;
				}
				e2 = sph[1];
				if(PeMacros.PE_SPHERE (e2)) 
				{
					k0 = (PeMacros.PE_EQ (phi1 , phi2)) ?
						(Math.Sin (phi1)) : (Math.Cos (phi1) - Math.Cos (phi2)) / (phi2 - phi1);
				} 
				else 
				{
					// On an ellipsoid the same ratio is built from PeMath.q and PeMath.w values
					// and scaled by sph[0].
					k0 = sph[0];
					qphi1 = PeMath.q (k0 , e2 , phi1);
					qphi2 = PeMath.q (k0 , e2 , phi2);
					sphi1 = Math.Cos (phi1) / PeMath.w (e2 , phi1);
					sphi2 = Math.Cos (phi2) / PeMath.w (e2 , phi2);
					k0 = (PeMacros.PE_EQ (qphi1 , qphi2)) ?
						(Math.Sin (phi1)) : k0 * (sphi1 - sphi2) / (qphi2 - qphi1);
				}
				pcsinfo.is_horizon_convex_hull = (PeMacros.PE_ABS (k0) > 0.5) ? false : true ;
				pcsinfo.is_densification_needed = true;

			}
			else 
			{
				// Any other pair of parallels gives both poles geometry code 3, a non-convex hull
				// and densification.
				pcsinfo.north_pole_location = 1;
				pcsinfo.north_pole_geometry= 3;
				pcsinfo.south_pole_location = 1;
				pcsinfo.south_pole_geometry= 3;
				pcsinfo.is_horizon_convex_hull = false ;
				pcsinfo.is_densification_needed = true;
			}
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[2] / ang ;
			return(0);
		}
	};
}
