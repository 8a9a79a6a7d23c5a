using System;

namespace ESRI.ArcGIS.PE 
{
	/// <summary>
	/// Great-elliptic line routines: distance and azimuths between two points, destination from a
	/// start, distance and azimuth, and densification. Falls back to great-circle formulas when the
	/// ellipsoid is effectively a sphere.
	/// </summary>
	class PeLineTypeGreatElliptic
	{
		internal static void distance (
			double a , 
			double e2 , 
			double lam1 , 
			double phi1 , 
			double lam2 , 
			double phi2 , 
			PeDouble distance , 
			PeDouble az12 , 
			PeDouble az21 ) 
		{
			bool reversed;
			double      theta , eta1 , eta2 , phig1 , phig2;
			PeDouble    direc1 = new PeDouble () , direc2 = new PeDouble ();
			double[]	vect1 = new double[3] , vect2 = new double[3] , vect3 = new double[3] ;
			double      mag , angl , phigc , w , w2 ;
			double      j1 , j2 , j3 , j4 , colatlam , lam ;
			PeDouble    dist1 = new PeDouble () , dist1p = new PeDouble ();
			PeDouble    vi = new PeDouble () , vj = new PeDouble () , vk = new PeDouble () ;

			// Nothing is computed when no output is requested; each output may be null
			// independently.
			if ( distance == null && az12 == null && az21 == null )
				return ;

			// If the eccentricity is small, do great circle instead
			if (PeMacros. PE_SPHERE ( e2 )) 
			{
				PeLineTypeGreatCircle.distance ( a , lam1 , phi1 , lam2 , phi2 , distance , az12 , az21 ) ;
				return ;
			}

			// make lambda a signed value between -PI and PI
			lam2 = PeMath.delta (lam2);
			// Both longitudes are normalized to [-PI, PI] so the difference and equality tests
			// below compare like with like.
			lam1 = PeMath.delta (lam1);

			// delta lambda
			theta = PeMath.delta(lam2 - lam1);

			// check for special cases
			if(PeMacros. PE_EQ (phi1 , phi2 ))
			{
				// if latitudes are the same, and longitudes are the same, or lat. is 90,
				if(PeMacros. PE_EQ (lam1 , lam2 ) || PeMacros. PE_EQ (PeMacros.PE_ABS(phi1) , Math.PI / 2.0))
				{
					// Coincident points, or two points at the same pole, give zero distance and
					// zero azimuths.
					if(distance != null) 
						distance.val = 0.0 ;
					if(az12 != null)
						az12.val = 0.0;
					if(az21 != null)
						az21.val = 0.0;
					return ;
				}
			}

			// if the two latitudes are supplements of each other
			if(PeMacros. PE_EQ (phi1 , -phi2 ))
			{
				// if latitudes are both 90
				if(PeMacros. PE_EQ (PeMacros.PE_ABS(phi1) , Math.PI / 2.0)) 
				{
					// Opposite poles: the distance is twice the quarter-meridian from q90, and the
					// azimuths follow lam2 so the path runs down that meridian.
					if(distance != null) 
						distance.val = 2.0 * PeMath.q90 ( a , e2 );
					if(az12 != null)
						az12.val = phi1 > 0 ? PeMath.delta (Math.PI - PeMath.delta (lam2)) : PeMath.delta (lam2);
					if(az21 != null)
						az21.val = phi1 > 0 ? PeMath.delta (lam2) : PeMath.delta (Math.PI - PeMath.delta (lam2));
					return ;
				}
				// if delta lambda is 180
				if(PeMacros. PE_EQ (PeMacros.PE_ABS(theta) , PeDefs.PE_PI )) 
				{
					// Antipodal points across 180 degrees of longitude: the distance is again
					// twice the quarter-meridian. The azimuths are fixed at zero because the line
					// is not unique.
					if(distance != null)
						distance.val = 2.0 * PeMath.q90 ( a , e2 );
					if(az12 != null) az12.val = 0.0 ;
					if(az21 != null) az21.val = 0.0 ;
					return ;
				}
			}
			// if one latitude is +/- 90
			else if(PeMacros. PE_EQ (PeMacros.PE_ABS(phi1) , Math.PI / 2.0) || PeMacros. PE_EQ (PeMacros.PE_ABS(phi2) , Math.PI / 2.0)) 
			{
				// Longitude is meaningless at a pole, so the polar point takes the other point's
				// longitude and the line becomes a meridian.
				if(PeMacros. PE_EQ (PeMacros.PE_ABS(phi1) , Math.PI / 2.0))
					lam1 = lam2;
				else
					lam2 = lam1;
			}

			// convert elliptic latitudes to geocentric latitudes
			reversed = false;
			// Swapping makes delta lambda positive for the rest of the computation. The reversed
			// flag swaps the azimuths back afterwards.
			if(theta < 0.0) 
			{ // swap points to get positive delta lambda
				reversed = true;
				// phig1 is borrowed here as swap scratch before it gets its real value.
				phig1 = lam1;
				lam1 = lam2 ;
				lam2 = phig1 ;
				phig1 = phi1 ;
				phi1 = phi2 ;
				phi2 = phig1 ;
				theta = PeMath.delta (lam2 - lam1);
			}
			eta1 = PeMath.phi_to_phig (e2, phi1);
			eta2 = PeMath.phi_to_phig (e2, phi2);

			// compute the azimuths if requested
			if(az12 != null || az21 != null) 
			{
				PeLineTypeGreatCircle.distance (a , lam1 , eta1 , lam2 , eta2 , null , direc1 , direc2 ) ;
				// The great-circle azimuth on geocentric latitudes is corrected by cos(phi - eta).
				// The difference between geodetic and geocentric latitude tilts the local
				// direction.
				phig1 = Math.Atan2 (Math.Sin (direc1.val) * Math.Cos (phi1 - eta1) , Math.Cos (direc1.val)) ;
				phig2 = Math.Atan2 (Math.Sin (direc2.val) * Math.Cos (phi2 - eta2) , Math.Cos (direc2.val)) ;
				if(reversed) 
				{
					angl = phig1 ;
					phig1 = phig2 ;
					phig2 = angl ;
				}
				if(az12 != null)
					az12.val = phig1 ;
				if(az21 != null)
					az21.val = phig2;
			}

			if(distance != null)
			{
				// compute centerline of polar lune
				PeMath.curv_to_cart (1.0 , e2 , phi1 , lam1 , 0.0 , vi , vj , vk ) ;
				vect1[0] = vi.val;
				vect1[1] = vj.val;
				vect1[2] = vk.val;
				PeMath.curv_to_cart (1.0 , e2 , phi2 , lam2 , 0.0 , vi , vj , vk ) ;
				vect2[0] = vi.val;
				vect2[1] = vj.val;
				vect2[2] = vk.val;

				// Cross product of the two position vectors. It is the normal of the plane holding
				// the great ellipse, and it is zero if the points are collinear with the center.
				vect3 [0] = vect1[1] * vect2[2] - vect2[1] * vect1[2] ;
				vect3 [1] = -(vect1[0] * vect2[2] - vect2[0] * vect1[2]) ;
				vect3 [2] = vect1[0] * vect2[1] - vect2[0] * vect1[1] ;

				mag = Math.Sqrt (vect3[0] * vect3[0] + vect3[1] * vect3[1] + vect3[2] * vect3[2]);
				// The normal's angle from the z axis gives the ellipse's greatest geocentric
				// latitude. That latitude sets the flattening w2 of the section ellipse.
				phigc = Math.Acos (vect3[2] / mag);
				phig1 = PeMath.phig_to_phi (e2, phigc);
				w = 1.0 - PeMath.w (e2 , PeMath.phi_to_eta (e2 , phig1));
				w2 = w * (2.0 - w);
				lam = Math.Atan2 (-vect3[1] , -vect3[0]);

				// find the two polar lunes that could contain our coordinates
				j1 = PeMath.delta (lam - PeDefs.PE_PI2) ;
				j2 = PeMath.delta (lam + PeDefs.PE_PI2) ;
				j3 = PeMacros.PE_ABS (PeMath.delta (lam1 - j1));
				j4 = PeMacros.PE_ABS (PeMath.delta (lam1 - j2));
				// find the polar lune nearest to the first coord
				colatlam = (j3 <= j4) ? j1 : j2 ;

				// get the distance to each end point from the centerline of the nearest polar lune
				PeLineTypeGreatCircle.distance (1.0, colatlam , 0.0, lam1, eta1 , dist1 , null, null);
				PeLineTypeGreatCircle.distance (1.0 , colatlam , 0.0, lam2 , eta2 , dist1p , null, null);
				// A summed distance above PI means the points lie on opposite sides of this lune
				// centerline, so the opposite centerline is used.
				if(dist1.val + dist1p.val > Math.PI) 
				{
					// get the distance to each end point from the other polar lune
					colatlam = PeMath.delta (colatlam + Math.PI) ;
					PeLineTypeGreatCircle.distance (1.0, colatlam , 0.0, lam1, eta1, dist1, null, null);
					PeLineTypeGreatCircle.distance (1.0, colatlam , 0.0, lam2, eta2, dist1p, null, null);
				}

				// siphon off sign
				dist1.val *= PeMacros. PE_SGN ( 1.0 , phi1 ) ;
				dist1p.val *= PeMacros. PE_SGN ( 1.0 , phi2 ) ;

				// convert chord measurements to angles
				dist1.val = PeMath.phig_to_phi (w2 , dist1.val);
				dist1p.val = PeMath.phig_to_phi (w2 , dist1p.val);

				// compute the meridional distances
				phi1 = PeMath.q (a , w2, dist1.val);
				phi2 = PeMath.q (a , w2, dist1p.val);

				// compute the total meridional distance
				distance.val = PeMacros.PE_ABS (phi2 - phi1) ;
			}
		}

		/// <summary>
		/// Destination point from a start, a distance and an azimuth along a great ellipse.
		/// Negative distances travel the reverse heading.
		/// </summary>
		internal static void coordinate (
			double a , 
			double e2 , 
			double lam1 , 
			double phi1 , 
			double distance , 
			double az12 , 
			PeDouble lam2 , 
			PeDouble phi2 ) 
		{
			int		sign;
			double		theta , d , eta1;
			double		cpsi , psi , phig;
			double		w , w2 , mu;
			PeDouble	lam2p = new PeDouble ();
			PeDouble	phigp = new PeDouble ();
			PeDouble	idist1 = new PeDouble ();
			PeDouble    vi = new PeDouble () , vj = new PeDouble () , vk = new PeDouble ();
			double[]	vect1 = new double[3] , vect2 = new double[3];

			if(lam2 == null && phi2 == null)
				return ;

			if (PeMacros. PE_SPHERE ( e2 )) 
			{
				PeLineTypeGreatCircle.coordinate ( a , lam1 , phi1 , distance , az12 , lam2 , phi2 ) ;
				return ;
			}

			if(PeMacros. PE_ZERO (distance)) 
			{
				if(lam2 != null)
					lam2.val = lam1;
				if(phi2 != null)
					phi2.val = phi1 ;
				return ;
			}

			// normalize input azimuth
			az12 = PeMath.delta (az12);

			// if a negative distance, make a positive one and compute the reverse heading
			if(distance < 0.0) 
			{
				distance = PeMacros.PE_ABS (distance);
				az12 = PeMath.delta (az12 + PeDefs.PE_PI );
			}

			// check for back side of the world
			lam1 = PeMath.delta (lam1);
			phi1 = PeMath.delta (phi1);
			if(PeMacros.PE_ABS (phi1) > PeDefs.PE_PI2) 
			{
				lam1 = PeMath.delta (lam1 + PeDefs.PE_PI);
				// A latitude past a pole is folded back: the longitude moves 180 degrees and the
				// latitude mirrors about the pole.
				phi1 = PeMacros.PE_SGN ( PeDefs.PE_PI , phi1 ) - phi1 ;
			}
			if (PeMacros. PE_EQ (PeMacros.PE_ABS (phi1) , PeDefs.PE_PI2 )) 
			{
				// At a pole the longitude is arbitrary, so it is pinned to 0 to make the pole
				// branch deterministic.
				lam1 = 0.0;
			}

			// check for the special case of starting at the origin
			if(PeMacros. PE_ZERO ( phi1 )) 
			{
				// From the equator, the ellipse's greatest latitude is the complement of the
				// azimuth. For example, an azimuth of 30 degrees gives 60 degrees.
				cpsi = PeMacros.PE_ABS (PeDefs.PE_PI2 - PeMacros.PE_ABS (az12));
				psi = PeMath.phig_to_phi (e2 , cpsi);
				w = 1.0 - PeMath.w(e2 , PeMath.phi_to_eta (e2 , psi));
				w2 = w * (2.0 - w);
				mu = distance / PeMath.q90 (a , w2) * (PeDefs.PE_PI2);
				psi = PeMath.mu_to_phi (w2 , mu);
				phig = PeMath.phi_to_phig (w2 , psi);

				// leg is along meridian
				PeLineTypeGreatCircle.coordinate ( 1.0 , lam1 , phi1 , phig , az12 , lam2 , lam2p ) ;
				if(phi2 != null)
					phigp.val = lam2p.val ;
				if(phi2 != null)
					phi2.val = PeMath.phig_to_phi (e2 , phigp.val) ;
			}

			// check for sitting on North or South pole
			else if(PeMacros. PE_EQ (PeMacros.PE_ABS (phi1) , PeDefs.PE_PI2 )) 
			{
				d = PeMath.q90 (a , e2) ;
				theta = 2.0 * d;
				if(PeMacros. PE_SGN ( PeDefs.PE_PI2 , phi1 ) > 0.0)
					cpsi = PeMath.delta (PeDefs.PE_PI - az12);
				else
					cpsi = az12;
				mu = d - distance;
				// Distances past the equator-crossing span (more than 2*q90 beyond the start) wrap
				// over the far pole. An odd wrap count reverses the longitude by 180 degrees.
				sign = (PeMacros.PE_ABS (mu) <= d) ? 1 : -1;
				if(sign > 0) 
				{
					if(lam2 != null)
						lam2.val = cpsi ;
					psi = PeMath.mu_to_phi (e2 , mu / d * PeMacros. PE_SGN ( PeDefs.PE_PI2 , phi1 ) ) ;
					if(phi2 != null)
						phi2.val = psi ;
				} 
				else 
				{
					sign = (int)(distance / theta);
					if(sign % 2 == 0) 
					{
						if(lam2 != null)
							lam2.val = cpsi ;
						distance -= sign * theta;
						mu = d - distance ;
						if(phi2 != null)
							phi2.val = PeMath.mu_to_phi (e2 , mu / d * PeMacros. PE_SGN ( PeDefs.PE_PI2 , phi1 ) ) ;
					} 
					else 
					{
						if(lam2 != null)
							lam2.val = PeMath.delta (cpsi + PeDefs.PE_PI);
						distance = (sign + 1) * theta - distance;
						mu = d - distance;
						if(phi2 != null)
							phi2.val = PeMath.mu_to_phi (e2 , mu / d * PeMacros. PE_SGN ( PeDefs.PE_PI2 , phi1 ) ) ;
					}
				}
			} 
			else 
			{
				// Leg does not originate at North or South pole, calculate
				// the beginning point on the nearest polar lune centerline.

				// convert the latitude to a geocentric latitude
				eta1 = PeMath.phi_to_phig (e2, phi1) ;

				// compute the azimuth of the optimum line through the centerline
				theta = Math.Atan2 (Math.Sin (az12) , Math.Cos (az12) * Math.Cos (phi1 - eta1));

				// select the nearest lune centerline
				sign = (int)(PeMacros. PE_SGN (1 , eta1));
				// d selects the direction (+1/-1) along the lune centerline, from whether the
				// heading points poleward in the start's hemisphere.
				if(PeMacros.PE_ABS (theta) <= PeDefs.PE_PI2)
					d = 1;
				else
					d = -1;
				d *= sign;

				if(d > 0) 
				{
					PeMath.delta (theta + PeDefs.PE_PI) ;
				}

				// Compute the longitude of the leg start on that centerline
				theta = Math.Atan (Math.Tan (theta) * -Math.Sin (eta1));
				lam2p.val = PeMath.delta (lam1 + theta);

				// compute the geocentric latitude from the north or south
				PeLineTypeGreatCircle.distance (a , lam2p.val , 0.0, lam1 , eta1 , null, idist1 , null);
				psi = PeMacros.PE_ABS ((PeDefs.PE_PI2) - PeMacros.PE_ABS (idist1.val));
				cpsi = PeMath.phig_to_phi (e2 , psi) ;
				w = 1.0 - PeMath.w (e2 , PeMath.phi_to_eta (e2 , cpsi));
				w2 = w * (2.0 - w);

				// convert the geocentric latitude and longitude into a Cartesian position on the ellipsoid
				PeMath.curv_to_cart (1.0 , e2 , 0.0, lam2p.val , 0.0, vi , vj , vk ) ;
				vect1[0] = vi.val;
				vect1[1] = vj.val;                
				vect1[2] = vk.val; 
				PeMath.curv_to_cart (1.0 , e2 , phi1 , lam1 , 0.0 , vi , vj , vk) ;
				vect2[0] = vi.val;
				vect2[1] = vj.val;
				vect2[2] = vk.val;

				double v1Length = Math.Sqrt (vect2[0] * vect2[0] + vect2[1] * vect2[1] + vect2[2] * vect2[2]);
				double dotProduct = vect1[0] * vect2[0] + vect1[1] * vect2[1] + vect1[2] * vect2[2] ;
				theta = Math.Acos (dotProduct / v1Length) ;
				theta = PeMath.phig_to_phi (w2 , theta);

				// compute the distance to the center of the characteristic triangle
				mu = PeMath.q (a , w2, theta);

				// subtract the distance from the distance to the equator
				mu += distance * d ;

				// if the destination is on the same side as the origin, return the same hemisphere azimuth; otherwise, flip it
				theta = (mu > 0) ? idist1.val : PeMath.delta (idist1.val + PeDefs.PE_PI) ;

				// convert the Cartesian distance to mu
				d = PeMacros.PE_ABS (mu) / PeMath.q90 (a , w2) * PeDefs.PE_PI2 ;

				// convert mu to psi
				psi = PeMath.mu_to_phi (w2 , d) ;

				// convert psi to phig
				phig = PeMath.phi_to_phig (w2 , psi) ;

				// compute a great circle line starting at the lune centerline
				PeLineTypeGreatCircle.coordinate ( 1.0 , lam2p.val , 0.0 , phig , theta , lam2 , lam2p ) ;

				if(phi2 != null)
					phigp.val = lam2p.val ;

				if(phi2 != null)
					phi2.val = PeMath.phig_to_phi (e2 , phigp.val) ;
			}
		}

		internal static int densify_segment (
			double a , 
			double e2 , 
			double lam1 , 
			double phi1 , 
			double lam2 , 
			double phi2 , 
			double[,] coord , 
			double interval , 
			int numpts )
		{
			// The trailing 2 selects the great-elliptic line type in the shared geodetic
			// densifier.
			return PeLineType.geodetic_densify_segment (a, e2, lam1, phi1, lam2, phi2, coord, interval, numpts, 2);
		}
	}
}
