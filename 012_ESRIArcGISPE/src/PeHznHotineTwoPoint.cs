/*
 * Finds the horizon of a two-point Hotine projection by converting its parameters into the azimuth
 * form used by PeHznHotineAzimuth.horizonGCS and returning that call's result. The spheroid values
 * come from sph, and the two points and alpha_c come from parm; degenerate input returns null.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PeHznHotineTwoPoint
	{
		 internal static PeHorizon[] horizonGCS( double[] sph, double[] parm )
		{
			PeHorizon[] hznArray = null;
			double semimajor, ecc;
			double alpha_c, lam1, phi1, lam2, phi2;
			double cos_phi1, sin_phi1, w1;
			double gamma, gammac, alphac;
			double A, C, D, E, deltaLam;

			double [] rev = new double[16];

			double m_azimuth = 0;

			semimajor = sph[0];
			ecc = sph[1];
			alpha_c = parm[11];
			lam1 = parm[8];
			phi1 = parm[3];
			lam2 = parm[9];
			phi2 = parm[4];
			/*
			* check for stupid user input
			*/
			if ( ( PeMacros.PE_EQ(lam1,lam2)) &&
				(PeMacros.PE_EQ(phi1,phi2)) )
			{
				// Returns null when both points coincide, or (in the next test) when both sit on
				// the same pole.
				return hznArray;
			}
			if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1),PeDefs.PE_PI2)
				&& PeMacros.PE_EQ(PeMacros.PE_ABS(phi2),PeDefs.PE_PI2) &&
				PeMacros.PE_EQ(phi1,phi2))
			{
				return hznArray;
			}

			// Pole values are replaced by a fixed constant that keeps their sign, so the later Tan
			// and Log terms stay finite; a point moved this way takes the other point's longitude.
			if (PeMacros.PE_EQ(PeMacros.PE_ABS(alpha_c),PeDefs.PE_PI2))
			{
				alpha_c = PeMacros.PE_SGN( 1.5707961267948967, 
					alpha_c);
			}
			if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1),PeDefs.PE_PI2) )
			{
				phi1 = PeMacros.PE_SGN( 1.5707961267948967, 
					phi1);
				lam1 = lam2;
			}
			if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi2),PeDefs.PE_PI2) )
			{
				phi2 = PeMacros.PE_SGN( 1.5707961267948967, 
					phi2);
				lam2 = lam1;
			}
			/*
			*  get radius  and curv1
			*/
			cos_phi1 = Math.Cos(alpha_c);
			sin_phi1 = Math.Sin(alpha_c);

			w1 = Math.Sqrt( 1.0 + (ecc * cos_phi1 * cos_phi1 * cos_phi1 * cos_phi1) / (1.0 - ecc) );
			gamma = w1 * semimajor * Math.Sqrt( 1.0 - ecc) / ( 1.0 - ecc * sin_phi1 * sin_phi1);
			/*
			* compute gamma0 (formula 20)
			*/
			gammac = alpha_c == 0.0 ? 0.0 : Math.Log( 
				Math.Tan(PeDefs.PE_PI4 + PeMath.phi_to_chi( ecc, alpha_c)/2.0) );
			alphac = w1 * gammac;

			double asterm;
			asterm = gamma / ( semimajor * cos_phi1 / PeMath.w( ecc, alpha_c ));
			// asterm is clamped to at least 1 so the square root stays real; for 0.999 it becomes
			// 1, the log term is 0, and C equals -alphac.
			asterm = ( asterm < 1.0 ) ? 1.0 : asterm;
			C = Math.Log(asterm + Math.Sqrt( asterm * asterm - 1.0) ) * PeMacros.PE_SGN( 1.0, alpha_c ) - alphac;

			/*
			* compute gamma1, gamma2 and alpha1, alpha2 (formula 22,24)
			*/
			D = (phi1 == 0.0) ? 0.0 : Math.Log( Math.Tan(
				PeDefs.PE_PI4 + PeMath.phi_to_chi(ecc,phi1) / 2.0) );
			E = (phi2 == 0.0) ? 0.0 : Math.Log( Math.Tan(
				PeDefs.PE_PI4 + PeMath.phi_to_chi(ecc,phi2) / 2.0) );
			/*
			*  compute A and lam_c
			*/
			A = w1 / 2.0;
			deltaLam = lam1 -lam2;
			// Longitudes more than half a turn apart are joined the short way: with lam1 3.0 and
			// lam2 -3.0, deltaLam is 6.0, so lam2 becomes about 3.283.
			if ( Math.Abs(deltaLam) > PeDefs.PE_PI )
			{
				lam2 += PeMacros.PE_SGN(PeDefs.PE_2PI,deltaLam);
			}
			double lam_c = PeMath.delta( ((lam1 + lam2) / 2.0) - ( Math.Atan(
				Math.Tan(A*(lam1 - lam2)) * Math.Tanh(A * (D + E) + C) / 
				Math.Tanh(A*(D - E)) ) / w1 ) );

			/*
			* compute alpha (paragraph just below formula 25)
			*/
			double alpha;
			// On a sphere with phi1 at zero, alpha is instead the start azimuth of the geodesic
			// between the points, folded into plus or minus half pi; for example, 2.0 becomes
			// about -1.142.
			if ( PeMacros.PE_SPHERE(ecc) && phi1 == 0.0 )
			{
				// Special Case must solve this by using spherical distance
				lam2 = PeMath.delta(lam2);
				PeDouble dist = new PeDouble();
				PeDouble pAz12 = new PeDouble(m_azimuth);
				PeDouble pAz21 = new PeDouble();
				PeLineType.geodesic_distance(semimajor, 0.0, lam1, 0.0, lam2, phi2, dist, pAz12, pAz21 );
				alpha = pAz12.val;
				
				if ( Math.Abs( alpha ) > PeDefs.PE_PI2 )
				{
					alpha = ( Math.Abs( alpha ) - PeDefs.PE_PI ) * PeMacros.PE_SGN( 1.0, alpha );
				}
			}
			else
			{
				alpha = Math.Atan( Math.Sin( w1*PeMath.delta( lam1-lam_c ) ) / Math.Sinh( w1*D + C ));
			}

			/*
			* peice things back together and return
			*/
			double sinalpha = Math.Sin( alpha );
			double alpha_tc = Math.Asin( asterm *  sinalpha );

			double atexp = Math.Sinh(alphac+C) * Math.Tan(alpha);
			// atexp is clamped to [-1, 1] so that Asin is defined; 1.2 becomes 1.0.
			atexp = ( Math.Abs( atexp ) > 1.0 ) ? (( atexp < 0.0 ) ? -1.0 : 1.0) : atexp;
			double lat_c = PeMath.delta( lam_c + Math.Asin( atexp ) / w1 );

			// Only slots 10, 11 and 7 of rev are set; the rest keep the zero that a new array
			// holds.
			rev[10] = lat_c;
			rev[11] = alpha_c;
			rev[7] = alpha_tc;

			hznArray = PeHznHotineAzimuth.horizonGCS( sph, rev );

			return hznArray;
		}
	}
}
