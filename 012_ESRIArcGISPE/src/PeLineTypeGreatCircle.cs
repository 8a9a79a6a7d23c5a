/*
 * Great-circle geometry on a sphere of radius a, with all angles in radians. distance solves the
 * inverse problem (arc length and azimuths between two points). coordinate solves the direct
 * problem (endpoint from start, distance and azimuth). longitude_intersect and equator_intersect
 * find where a path from a start point meets a given meridian or the equator. Results go out
 * through PeDouble holders: a null holder is skipped, and the method returns at once if every
 * holder is null. Inputs are wrapped with PeMath.delta, and special geometries such as poles,
 * meridians, the equator and antipodes are settled by fixed answers before the general
 * trigonometry.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PeLineTypeGreatCircle
	{
		static internal void distance(double a, 
									  double lam1, 
									  double phi1, 
									  double lam2, 
									  double phi2,
									  PeDouble distance,
									  PeDouble az12,
									  PeDouble az21)
		{
			if(distance == null && az12 == null && az21 == null)
			{
				return;
			}

			lam2 = PeMath.delta(lam2);
			lam1 = PeMath.delta(lam1);
			phi1 = PeMath.delta(phi1);
			phi2 = PeMath.delta(phi2);

			// A latitude past PE_PI2 is folded back over the pole and its longitude moved half a
			// turn. For example, phi1 = 100 degrees becomes 80 degrees with lam1 shifted by 180
			// degrees.
			if(PeMacros.PE_ABS(phi1) > PeDefs.PE_PI2)
			{
				phi1 = PeMacros.PE_SGN(PeDefs.PE_PI, phi1) - phi1;
				lam1 = PeMath.delta(lam1 + PeDefs.PE_PI);
			}
			if(PeMacros.PE_ABS(phi2) > PeDefs.PE_PI2)
			{
				phi2 = PeMacros.PE_SGN(PeDefs.PE_PI, phi2) - phi2;
				lam2 = PeMath.delta(lam2 + PeDefs.PE_PI);
			}

			double dlam = PeMath.delta(lam2 - lam1);

			// Identical points, or two points at the same pole whatever their longitudes, give
			// zero distance and zero azimuths.
			if(PeMacros.PE_EQ(phi1, phi2))
			{
				if(PeMacros.PE_EQ(lam1, lam2) || PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
				{
					if(distance != null)
					{
						distance.val = 0.0;
					}
					if(az12 != null)
					{
						az12.val = 0.0;
					}
					if(az21 != null)
					{
						az21.val = 0.0;
					}
					return;
				}
			}
			// Opposite latitudes can be antipodal. If both are poles, the distance is half the
			// circumference and the azimuths are taken from lam2. If they are half a turn apart in
			// longitude, the distance is also a·PE_PI, and the azimuths are set to zero.
			if(PeMacros.PE_EQ(phi1, -phi2))
			{
				if(PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
				{
					if(distance != null)
					{
						distance.val = a * PeDefs.PE_PI;
					}
					if(az12 != null)
					{
						az12.val = phi1 > 0.0 ? PeMath.delta(PeDefs.PE_PI - PeMath.delta(lam2)) : PeMath.delta(lam2);
					}
					if(az21 != null)
					{
						az21.val = phi1 > 0.0 ? PeMath.delta(lam2) : PeMath.delta(PeDefs.PE_PI - PeMath.delta(lam2));
					}
					return;
				}
				else if(PeMacros.PE_EQ(PeMacros.PE_ABS(dlam), PeDefs.PE_PI))
				{
					if(distance != null)
					{
						distance.val = a * PeDefs.PE_PI;
					}
					if(az12 != null)
					{
						az12.val = 0.0;
					}
					if(az21 != null)
					{
						az21.val = 0.0;
					}
					return;
				}
			}
			// Cosines and sines are forced to exactly zero at PE_PI2 or PE_PI, because the library
			// gives tiny nonzero residues there. Those residues would bend the atan2 azimuths
			// below.
			double c1 = (PeMacros.PE_ABS(phi1) == PeDefs.PE_PI2) ? 0.0 : Math.Cos(phi1);
			double s1 = Math.Sin(phi1);
			double c2 = (PeMacros.PE_ABS(phi2) == PeDefs.PE_PI2) ? 0.0 : Math.Cos(phi2);
			double s2 = Math.Sin(phi2);
			double cd = (PeMacros.PE_ABS(dlam) == PeDefs.PE_PI2) ? 0.0 : Math.Cos(dlam);
			double sd = (PeMacros.PE_ABS(dlam) == PeDefs.PE_PI) ? 0.0 : Math.Sin(dlam);
			if(distance != null)
			{
				double sp = Math.Sin((phi2 - phi1)/2.0);
				double sl = Math.Sin(dlam/2.0);
				// This is the haversine form. Example: two equator points 90 degrees apart give sp
				// = 0 and sl = sin 45 degrees, so angle = 2·asin(sqrt(0.5)) = PE_PI2 and the
				// distance is a·PE_PI2.
				double angle = 2.0*Math.Asin(Math.Sqrt(sp*sp + c1*c2*sl*sl));
				distance.val = angle * a;
			}
			if(az12 != null)
			{
				// From a pole every direction is along a meridian, so the azimuth comes from the
				// destination longitude, not from atan2.
				if(PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
				{
					az12.val = phi1 < 0.0 ? lam2 : PeMath.delta(PeDefs.PE_PI - lam2);
				}
				else
				{
					az12.val = Math.Atan2(c2 * sd, c1 * s2 - s1 * c2 * cd);
				}
			}
			if(az21 != null)
			{
				if(PeMacros.PE_EQ(PeMacros.PE_ABS(phi2), PeDefs.PE_PI2))
				{
					az21.val = phi2 < 0.0 ? lam1 : PeMath.delta(PeDefs.PE_PI - lam1);
				}
				else
				{
					// The back azimuth is the bearing from point 2 toward point 1, turned half a
					// turn and wrapped.
					az21.val = Math.Atan2(c1 * sd, s2 * c1 * cd - c2 * s1);
					az21.val = PeMath.delta(az21.val + PeDefs.PE_PI);
				}
			}
		}
		static internal void coordinate(double a, 
										double lam1, 
										double phi1, 
										double distance, 
										double az12,
										PeDouble lam2,
										PeDouble phi2)
		{
			if(lam2 == null && phi2 == null)
			{
				return;
			}

			lam1 = PeMath.delta(lam1);
			phi1 = PeMath.delta(phi1);
			if(PeMacros.PE_ABS(phi1) > PeDefs.PE_PI2)
			{
				phi1 = PeMacros.PE_SGN(PeDefs.PE_PI, phi1) - phi1;
				lam1 = PeMath.delta(lam1 + PeDefs.PE_PI);
			}
			// At a pole the start longitude carries no information and is zeroed, so the azimuth
			// alone fixes the direction of travel.
			if(PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
			{
				lam1 = 0.0;
			}
			az12 = PeMath.delta(az12);

			double caz = (PeMacros.PE_EQ(PeMacros.PE_ABS(az12), PeDefs.PE_PI2)) ? 0.0 : Math.Cos(az12);
			double saz = (PeMacros.PE_EQ(PeMacros.PE_ABS(az12), PeDefs.PE_PI)) ? 0.0 : Math.Sin(az12);
			double cph1 = (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2)) ? 0.0 : Math.Cos(phi1);
			double sph1 = Math.Sin(phi1);
			double adist = distance/a;
			double cad = (PeMacros.PE_EQ(PeMacros.PE_ABS(adist), PeDefs.PE_PI2)) ? 0.0 : Math.Cos(adist);
			double sad = (PeMacros.PE_EQ(PeMacros.PE_ABS(adist), PeDefs.PE_PI)) ? 0.0 : Math.Sin(adist);

			// The endpoint latitude comes from the spherical law of cosines. Example: starting at
			// (0, 0) with az12 = 0 and distance a·PE_PI2 gives cad = 0 and sad = 1, so phic =
			// asin(1) = PE_PI2: the north pole.
			double phic = Math.Asin(sph1*cad + cph1*sad*caz);

			if(phi2 != null)
			{
				phi2.val = phic;
			}

			if(lam2 != null)
			{
				// When the endpoint is a pole its longitude is undefined. The code reuses lam1,
				// unless the start was the opposite pole, in which case the longitude follows the
				// azimuth.
				if(PeMacros.PE_EQ(PeMacros.PE_ABS(phic), PeDefs.PE_PI2))
				{
					lam2.val = (PeMacros.PE_EQ(phi1, -phic)) ? 
					((phic < 0.0) ? az12 : PeMath.delta(PeDefs.PE_PI - az12)) : lam1;
				}
				else
				{
					if(PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2) && PeMacros.PE_EQ(adist, PeDefs.PE_PI))
					{
						lam2.val = phi1 < 0.0 ? az12 : PeMath.delta(PeDefs.PE_PI - az12);
					}
					else
					{
						double theta = Math.Atan2(sad*saz, cph1*cad - sph1*sad*caz);
						lam2.val = PeMath.delta(lam1 + theta);
					}
				}
			}
		}
		static internal void longitude_intersect(double a, 
												 double lam1, 
												 double phi1, 
												 double az1, 
												 double lamx,
												 PeDouble phix,
												 PeDouble dist1x,
												 PeDouble az1x,
												 PeDouble azx1)
		{
			// Exactly two candidates are tried: the initial arc angle azx and its mirror PE_PI -
			// azx, one of which lies in the other hemisphere. tol is large, so the first candidate
			// always becomes the initial best.
			const int loop_max = 2;
			int i;
			double delta,azx,m,radius,c,d,e,s,r,n,dr,lam,diff,dlam,delta_m;

			// terminiation condition of the iteration
			const double tol = 1e+300;       // tolerence of delta

			double theta = 0.0,
				   t=tol;

			if(phix == null && dist1x == null && az1x == null && azx1 == null)
			{
				return;
			}

			dlam = PeMath.delta(lamx - lam1);
			radius = PeMath.delta(az1);
			// If the heading's sign disagrees with the side the target meridian is on, the heading
			// is reversed half a turn, so the path runs toward lamx and the arc found is the
			// forward one.
			delta = (int)PeMacros.PE_SGN(1.0, dlam)*(int)PeMacros.PE_SGN(1.0, radius);
			if(delta < 0)
			{
				radius = PeMath.delta(radius + PeDefs.PE_PI);
			}

			// A start on the target meridian, or at a pole where every meridian meets, is already
			// the intersection, so all outputs are zero except phix.
			if(PeMacros.PE_ZERO(dlam) || PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
			{
				if(phix != null)
				{
					phix.val = phi1;
				}
				if(dist1x != null)
				{
					dist1x.val = 0.0;
				}
				if(az1x != null)
				{
					az1x.val = 0.0;
				}
				if(azx1 != null)
				{
					azx1.val = 0.0;
				}
				return;
			}
			// A due north or south heading follows the start meridian. The reported crossing is
			// the pole on the start's hemisphere, at distance a·(PE_PI2 - |phi1|).
			if(PeMacros.PE_ZERO(radius) || PeMacros.PE_EQ(PeMacros.PE_ABS(radius), PeDefs.PE_PI))
			{
				if(phix != null)
				{
					phix.val = PeMacros.PE_SGN(PeDefs.PE_PI2, phi1);
				}
				if(dist1x != null)
				{
					dist1x.val = a * (PeDefs.PE_PI2 - PeMacros.PE_ABS(phi1));
				}
				if(az1x != null)
				{
					az1x.val = PeDefs.PE_PI2 - PeMacros.PE_SGN(PeDefs.PE_PI2, phi1);
				}
				if(azx1 != null)
				{
					azx1.val = PeMacros.PE_SGN(1.0, phi1) > 0.0 ? PeMath.delta(PeDefs.PE_PI - lam1) : PeMath.delta(lam1);
				}
				return;
			}
			// Heading due east or west from the equator stays on the equator, so the crossing is
			// at latitude zero, a·|dlam| away.
			if(PeMacros.PE_ZERO(phi1) && PeMacros.PE_EQ(PeMacros.PE_ABS(radius), PeDefs.PE_PI2))
			{
				if(phix != null)
				{
					phix.val = 0.0;
				}
				if(dist1x != null)
				{
					dist1x.val = a * PeMacros.PE_ABS(dlam);
				}
				if(az1x != null)
				{
					az1x.val = PeDefs.PE_PI2 * PeMacros.PE_SGN(1.0, dlam);
				}
				if(azx1 != null)
				{
					azx1.val = PeDefs.PE_PI2 * PeMacros.PE_SGN(1.0 , -dlam);
				}
				return;
			}

			/*
			 * iteration to compute longitude intersection
			 */
			s = Math.Sin(dlam);
			r = Math.Cos(dlam);
			c = Math.Sin(radius);
			d = Math.Cos(radius);
			e = Math.Sin(phi1);
			m = Math.Cos(phi1);
			delta_m = e*d;
			azx = Math.Atan2(PeMacros.PE_ABS(s*m),r*c+s*e*d);
			for(i=0; i < loop_max; i++)
			{
				n = Math.Sin(azx);
				dr= Math.Cos(azx);
				// For each candidate arc angle, the longitude change it would produce is computed
				// with the direct formula. An exact match with dlam ends the search. Otherwise the
				// candidate nearest dlam is kept in theta.
				lam = Math.Atan2(n*c, dr*m-n*delta_m);
				if(PeMacros.PE_EQ(dlam,lam))
				{
					theta = azx;
					break;
				}
				else
				{
					diff = PeMacros.PE_ABS((dlam - lam));
					if(diff < t)
					{
						t = diff;
						theta = azx;
					}
				}
				// jump to solution on another hemisphere
				azx= PeDefs.PE_PI - azx;
			}

			// The crossing latitude, distance a·theta and back azimuth all come from the chosen
			// arc theta. az1x reports the possibly reversed heading.
			double phi = Math.Asin(e*Math.Cos(theta) + m*Math.Sin(theta)*d);
			if(phix != null)
			{
				phix.val = phi;
			}
			if(dist1x != null)
			{
				dist1x.val = a * theta;
			}
			if(az1x != null)
			{
				az1x.val = radius;
			}
			if(azx1 != null)
			{
				azx1.val = PeMath.delta(Math.Atan2(m*s, Math.Sin(phi)*m*r-Math.Cos(phi)*e) + PeDefs.PE_PI);
			}
		}
		static internal void equator_intersect(double a, 
											   double lam1, 
											   double phi1, 
											   double az1, 
											   PeDouble lamx,
											   PeDouble dist1x,
											   PeDouble az1x,
											   PeDouble azx1)
		{
			if(lamx == null && dist1x == null && az1x == null && azx1 == null)
			{
				return;
			}

			lam1 = PeMath.delta(lam1);

			double c = PeMath.delta(az1);
			// A start on the equator is its own crossing, with zero distance and zero azimuths.
			if(PeMacros.PE_ZERO(phi1))
			{
				if(lamx != null)
				{
					lamx.val = lam1;
				}
				if(dist1x != null)
				{
					dist1x.val = 0.0;
				}
				if(az1x != null)
				{
					az1x.val = 0.0;
				}
				if(azx1 != null)
				{
					azx1.val = 0.0;
				}
				return;
			}
			// From a pole every great circle reaches the equator after a quarter turn. The
			// crossing longitude comes from the heading alone, and the arrival azimuth is PE_PI or
			// zero depending on which pole was left.
			if(PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
			{
				if(lamx != null)
				{
					lamx.val = (phi1 < 0.0) ? c : PeMath.delta(PeDefs.PE_PI - c);
				}
				if(dist1x != null)
				{
					dist1x.val = a * PeDefs.PE_PI2;
				}
				if(az1x != null)
				{
					az1x.val = c;
				}
				if(azx1 != null)
				{
					azx1.val = phi1 < 0.0 ? PeDefs.PE_PI : 0.0;
				}
				return;
			}
			// A meridian heading crosses at the start longitude after |phi1| of arc. The azimuths
			// are chosen so the reported heading points toward the equator.
			if(PeMacros.PE_ZERO(c) || PeMacros.PE_EQ(PeMacros.PE_ABS(c), PeDefs.PE_PI))
			{
				if(lamx != null)
				{
					lamx.val = lam1;
				}
				if(dist1x != null)
				{
					dist1x.val = a * PeMacros.PE_ABS(phi1);
				}
				if(az1x != null)
				{
					az1x.val = (phi1 < 0.0) ? 0.0 : PeDefs.PE_PI;
				}
				if(azx1 != null)
				{
					azx1.val = (phi1 < 0.0) ? PeDefs.PE_PI : 0.0;
				}
				return;
			}
			// Starting due east or west, a great circle reaches the equator a quarter turn along,
			// a quarter turn away in longitude.
			if(PeMacros.PE_EQ(PeMacros.PE_ABS(c), PeDefs.PE_PI2))
			{
				if(lamx != null)
				{
					lamx.val = PeMath.delta(lam1 + PeMacros.PE_SGN(PeDefs.PE_PI2, c));
				}
				if(dist1x != null)
				{
					dist1x.val = a * PeDefs.PE_PI2;
				}
				if(az1x != null)
				{
					az1x.val = c;
				}
				if(azx1 != null)
				{
					azx1.val = (PeDefs.PE_PI2 - phi1) * PeMacros.PE_SGN(1.0, -c);
				}
				return;
			}
			double delta;
			// The heading is reversed when it points away from the equator (northward from the
			// northern hemisphere, southward from the southern), so the crossing found is the one
			// ahead.
			if(phi1 > 0.0)
			{
				delta = PeMacros.PE_ABS(c) < PeDefs.PE_PI2 ? PeMath.delta(c + PeDefs.PE_PI) : c;
			}
			else
			{
				delta = PeMacros.PE_ABS(c) > PeDefs.PE_PI2 ? PeMath.delta(c + PeDefs.PE_PI) : c;
			}
			// Napier's rules give the longitude offset and the arc length. Example: phi1 = 45
			// degrees, az1 = 135 degrees gives lam = atan(0.7071) ≈ 35.26 degrees and an arc of
			// acos(0.7071·0.8165) ≈ 54.74 degrees.
			double lam = Math.Atan(Math.Tan(delta) * -Math.Sin(phi1));
			double araclon = Math.Acos(Math.Cos(phi1) * Math.Cos(lam));
			if(lamx != null)
			{
				lamx.val = PeMath.delta(lam1 + lam);
			}
			if(dist1x != null)
			{
				dist1x.val = a * araclon;
			}
			if(az1x != null)
			{
				az1x.val = delta;
			}
			if(azx1 != null)
			{
				double ss = -1.0 * Math.Sin(delta) * Math.Cos(phi1);
				// The arrival azimuth comes from asin of -sin(delta)·cos(phi1). For a southern
				// start it is reflected about PE_PI with the sign of ss. In the 45/135 degree
				// example, ss = -0.5, giving -30 degrees.
				azx1.val = phi1 > 0.0 ? Math.Asin(ss) : PeMacros.PE_SGN(PeDefs.PE_PI, ss) - Math.Asin(ss);
			}
		}
	}
}
