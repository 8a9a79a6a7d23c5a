/*
 * Supplies the Bonne entry of a horizon list, where vector pairs a numeric code with delegates for
 * the geographic horizon, projected horizon, default parameters and coordinate-system info. The
 * projected horizon is a closed ring of points along longitudes ±180°, projected in place by
 * PePrjBonne.forward. Slot 3 of parm holds the standard parallel in both defaults and the horizon
 * code.
 */
using System;

namespace ESRI.ArcGIS.PE 
{
	class PeHznBonne 
	{
		internal static PeHorzListEntry vector = new PeHorzListEntry (43024 , 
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
			return (PeHorizonGCSrtns.normalCylindrical (sph , parm));
		}

		internal static PeHorizon[] horizonPCS      /*return the horizon of the pcs*/
			(
			double[]	sph ,
			double[]	parm ) 
		{ 
			PeHorizon[]     horizons = null;
			double				phi1;
			double				phi;
			double				h = 0.0 , del , suby;
			double				anglestep = PeDefs.PE_PI / 180.0;
			double				steps = 0.05 ;
			double               phifinal, sinphi1;
			int                 isign, isub, i, pos;

			// A zero or polar standard parallel sets phi to 0, so the ring touches both poles
			// exactly. phifinal then lies just past 90°, no sampled latitude reaches it, and every
			// edge offset stays at 2e-12.
			phi1 = parm[3];
			if(phi1 == 0.0 ||  PeMacros.PE_EQ (PeMacros.PE_ABS (phi1) , Math.PI / 2.0)) 
			{
				isign = 1;
				phifinal = Math.PI / 2.0 + 2.0e-7;
				phi = 0.0;
				sinphi1 = 1.0;
				suby = Math.PI / 2.0 + 2.0e-7;
			} 
			else 
			{
				isign = (int)PeMacros.PE_SGN ( 1 , phi1 );
				// Otherwise phifinal is halfway from |phi1| to the pole, and the pole inset phi
				// scales with |phi1|: for phi1 = 45°, phifinal is 67.5° and phi is 0.0004. sinphi1
				// is then overwritten with 90° minus phifinal, which is the divisor that widens
				// the offset.
				phifinal = (Math.PI / 2.0 + PeMacros.PE_ABS (phi1)) / 2.0;
				phi = .0004;
				phi *= PeMacros.PE_ABS (phi1) / (Math.PI / 4.0);
				sinphi1 = Math.Sin (phifinal);

				suby = Math.PI / 2.0 - (Math.PI / 2.0) * (1.0 - sinphi1) / 4.0 * sinphi1 
					- anglestep * sinphi1;

				sinphi1 = Math.PI / 2.0 - phifinal;
			}

			// With 0.05° steps isub is 3600, so size is 7201: a start point, 3599 west-edge
			// points, a top point, 3599 east-edge points and a closing point.
			isub = (int)(180.0 / steps + 0.5);

			del = anglestep * steps;

			horizons = new PeHorizon[1] ;
			if(horizons != null) 
			{
				horizons[0] = new PeHorizon () ;
				horizons[0].nump = 1;
				horizons[0].kind = 1;
				horizons[0].inclusive = 1;
				horizons[0].replicate = 0;
				horizons[0].size = isub * 2 + 1;
				horizons[0].coord = new double[horizons[0].size,2] ;
			}
			if(horizons[0].coord != null) 
			{
				horizons[0].coord[0,0] = 0.0;
				horizons[0].coord[0,1] = (isign == -1) ? -Math.PI / 2.0 + phi : -Math.PI / 2.0;
				i = 1; pos = 1;
				while(i < isub) 
				{
					phi1 = -Math.PI / 2.0 + i * del;
					// Past phifinal on the standard parallel's side, the offset grows linearly
					// from phi, and beyond suby it is also multiplied by tan|lat|.
					if(phi1 * isign >= phifinal) 
					{
						h = PeMacros.PE_ABS (phi1 * isign - phifinal);
						h = phi * (1.0 + h / (sinphi1));
						if (phi1 * isign >= suby)
							h *= Math.Tan (PeMacros.PE_ABS (phi1));
					} 
					else 
						h = 2.0e-12;   
					horizons[0].coord[pos,0] = -Math.PI + h;
					horizons[0].coord[pos,1] = phi1;
					++i; ++pos;
				}

				horizons[0].coord[pos,0] = 0.0;
				horizons[0].coord[pos,1] = (isign == 1) ? Math.PI / 2.0 - phi : Math.PI / 2.0;
				i = 1; ++pos;
				while(i < isub) 
				{
					phi1 = Math.PI / 2.0 - i * del;
					if(phi1 * isign >= phifinal) 
					{
						h = PeMacros.PE_ABS (phi1 * isign - phifinal);
						h = phi * (1.0 + h / (sinphi1));
						if (phi1 * isign >= suby)
							h *= Math.Tan (PeMacros.PE_ABS (phi1));
					} 
					else 
						h = 2.0e-12;
					horizons[0].coord[pos,0] = Math.PI - h;      

					horizons[0].coord[pos,1] = phi1;          
					++i; ++pos;
				}
				horizons[0].coord[pos,0] = 0.0;
				horizons[0].coord[pos,1] = (isign == -1) ? -Math.PI / 2.0 + phi : -Math.PI / 2.0;

			}
			// This changes the caller's parm array, so the ring is projected about a zero central
			// meridian.
			parm[2] = 0.0;

			if(horizons[0] != null)
				PePrjBonne.forward (sph , parm , horizons[0].size , horizons[0].coord , null , null) ;

			return (horizons);
		}

		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[1] = PeParmList.getParameter(PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[2] = PeParmList.getParameter(PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			parms[3] = PeParmList.getParameter(PeParameterDefs.PE_PAR_STANDARD_PARALLEL_1);
			return 4;
		}

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
		{
			pcsinfo.north_pole_location = 1;
			pcsinfo.north_pole_geometry = 1;
			pcsinfo.south_pole_location = 1;
			pcsinfo.south_pole_geometry = 1;
			// The horizon is flagged as a convex hull only for a zero standard parallel.
			pcsinfo.is_horizon_convex_hull = (PeMacros.PE_ZERO (parm[3])) ? true : false;
			pcsinfo.is_entire_world = true;
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.central_meridian = parm[2] / ang ;
			return(0);
		}
	};
}
