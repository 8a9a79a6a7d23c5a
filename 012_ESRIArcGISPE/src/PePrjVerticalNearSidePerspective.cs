using System;

namespace ESRI.ArcGIS.PE
{
	///
	/// <summary>* Vertical Near-Side Perspective Projection
	/// *
	/// * This module accepts a set of coordinates (given in radians) and
	/// * projects them as seen from a point at a given height above the
	/// * center of the projection.
	/// *
	/// * Spheroid - used
	/// *
	/// * Parameter Requirements
	/// *
	/// *   height &gt; 0
	/// *
	/// * Known Only For
	/// *
	/// *  Transforming a point on a known spheroid (no datum transformation).
	/// *
	/// * General Use
	/// *
	/// *  To aid in the visualization of the Earth sphere.
	/// *
	/// * References:  Snyder, John P., MAP PROJECTIONS: A WORKING MANUAL,
	/// *             U.S. Geological Survey Professional Paper 1395, 1987.
	/// *             Pearson, F., II, MAP PROJECTIONS THEORY AND APPLICATIONS,
	/// *             CRC Press, Inc., 1990.
	/// * </summary>
	internal class PePrjVerticalNearSidePerspective
	{
		/// <summary>
		/// Registers the projection code, the name and the three functions that the engine calls
		/// through this entry.
		/// </summary>
		internal  static PeProjListEntry vector = new PeProjListEntry(43049, // projection code
		                                                           "ESRI",     // authority name
		                                                           "10.1.0", // authority version
		                                                           "Vertical_Near_Side_Perspective", // Name 
		                                                           new PeProjectionFunction(PePrjVerticalNearSidePerspective.forward), // Forward prj 
		                                                           new PeProjectionFunction(PePrjVerticalNearSidePerspective.inverse), // Inverse prj
		                                                           new PePCSConstFunction(PePrjVerticalNearSidePerspective.constants)); // Constants 
		///
		/// <summary>* forward projection </summary>
		////
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[]dconst)
		{
			// Returns the number of points that are visible from the viewpoint. Hidden points and
			// all points with a bad height become NaN.
			PeConstants pc = null;
			double sphere, eccent2, lon_center, height, cos_lat_center, sin_lat_center, perspect, cosine, vert_dist, vert_angle, lon_diff, dat_y, dat_x;
			double a1 = 0, cos_c = 0, sin_c = 0, cos_cs = 0, v1 = 0, omega = 0, a31 = 0, a32 = 0, a32_h = 0;
			int n;
			
			sphere = sph[0];
			eccent2 = sph[1];
			// parm[10] is the central longitude and parm[15] is the viewing height above the
			// surface; both are in the same units as sph[0].
			lon_center = parm[10];
			height = parm[15];
			
			/* Check for some error conditions before calling constants. */
			if (height < 0.0 || (PeMacros.PE_ZERO(height)))
			{
				for (n = 0; n < n_in; n++)
				{
					coord[n, 0] = System.Double.NaN;
					coord[n, 1] = System.Double.NaN;
				}
				return 0;
			}
			// The constants are computed on the spot when the caller did not supply any
			// precomputed ones.
			if (dconst == null)
			{
				pc = PePrjVerticalNearSidePerspective.constants(sph, parm);
				if (pc == null)
					return 0;
				dconst = pc.getDvals();
				iconst = pc.getIvals();
			}
			
			cos_lat_center = dconst[0];
			sin_lat_center = dconst[1];
			// In the sphere layout, dconst[2] holds P = 1 + h/R and dconst[3] holds 1/P. With R =
			// 6371000 and h = 6371000, P = 2 and 1/P = 0.5.
			perspect = dconst[2];
			cosine = dconst[3];
			
			if (!(PeMacros.PE_SPHERE(eccent2)))
			{
				a31 = dconst[5];
				a32 = dconst[6];
			}
			
			int n_out = 0;
			
			/* -----------------------------------------------------------
			* Forward projection for the sphere.
			* --------------------------------------------------------- */
			if (PeMacros.PE_SPHERE(eccent2))
			{
				for (n = 0; n < n_in; n++)
				{
					// delta wraps the longitude difference into range, so points across the
					// antimeridian project correctly.
					lon_diff = PeMath.delta(coord[n, 0] - lon_center);
					
					cos_c = System.Math.Cos(coord[n, 1]);
					sin_c = System.Math.Sin(coord[n, 1]);
					cos_cs = System.Math.Cos(lon_diff);
					v1 = sin_lat_center * sin_c + cos_lat_center * cos_c * cos_cs;
					// v1 is the cosine of the angular distance from the center. The point can be
					// seen only while cos c >= 1/P; at P = 2 that is within 60 degrees of the
					// center.
					if (v1 >= cosine)
					{
						// This is the scale factor k = (P-1)/(P-cos c); it equals 1 at the center.
						vert_dist = (perspect - 1.0) / (perspect - v1);
						
						dat_x = sphere * vert_dist * cos_c * System.Math.Sin(lon_diff);
						dat_y = sphere * vert_dist * (cos_lat_center * sin_c - sin_lat_center * cos_c * cos_cs);
						n_out++;
					}
					else
					{
						dat_x = System.Double.NaN;
						dat_y = System.Double.NaN;
					}
					coord[n, 0] =  dat_x;
					coord[n, 1] =  dat_y;
				}
			}
			else
			{
				/* ----------------------------------------------------------
				* Forward projection for the spheroid.
				* --------------------------------------------------------- */
				for (n = 0; n < n_in; n++)
				{
					lon_diff = PeMath.delta(coord[n, 0] - lon_center);
					
					cos_c = System.Math.Cos(coord[n, 1]);
					sin_c = System.Math.Sin(coord[n, 1]);
					cos_cs = System.Math.Cos(lon_diff);
					
					// omega is 1/w(e2, lat) and scales the point onto the ellipsoid's surface
					// normal.
					omega = 1.0 / PeMath.w(eccent2, coord[n, 1]);
					a1 = omega * cos_c;
					a32_h = omega * (1.0 - eccent2) * sin_c;
					
					v1 = sin_lat_center * sin_c + cos_lat_center * cos_c * cos_cs;
					// Visibility is still tested with the spherical angle; the projection itself
					// then uses the ellipsoidal terms.
					if (v1 >= cosine)
					{
						v1 = a32_h * sin_lat_center + a1 * cos_lat_center * cos_cs;
						// a31 and a32 come from dconst[5] and dconst[6], which are s1 and s2 from
						// constants.
						vert_angle = height / (a31 - v1);
						
						dat_x = vert_angle * a1 * System.Math.Sin(lon_diff);
						dat_y = vert_angle * (a32 + a32_h * cos_lat_center - a1 * sin_lat_center * cos_cs);
						n_out++;
					}
					else
					{
						dat_x = System.Double.NaN;
						dat_y = System.Double.NaN;
					}
					coord[n, 0] =  dat_x;
					coord[n, 1] =  dat_y;
				}
			}
			
			return (n_out);
		}
		
		/* End of forward projection function */
		/* ----------------------------------------------------------------- */
		
		/// <summary>* inverse projection
		/// *
		/// * Input:
		/// *     sph    - Spheroid parameters, a and e2, of the input data.
		/// *     parm   - Projection parameters array
		/// *     n_in   - Number of points to be transformed
		/// *     coord  - Pairs of projected coordinates to transform
		/// * Return:
		/// *     number of points successfully transformed (may not equal n_in)
		/// 
		/// </summary>
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[]dconst)
		{
			PeConstants pc = null;
			double a, eccent2, lon_center, latitude_center, height, it1, it2, it4, it5, it6, it9, it11, yt, xt, rho, c2;
			double it12;
			double lambda_c = 0;
			double cos_lat_center = 0, sin_lat_center = 0, perspect = 0, a1 = 0;
			double a32 = 0, u1 = 0, u2 = 0, v1 = 0, v2 = 0;
			int n;
			
			a = sph[0];
			eccent2 = sph[1];
			lon_center = parm[10];
			// parm[11] is the central latitude; it is also returned for a point at the origin.
			latitude_center = parm[11];
			height = parm[15];
			
			/* Check for some error conditions before calling constants. */
			if (height < 0.0 || (PeMacros.PE_ZERO(height)))
			{
				for (n = 0; n < n_in; n++)
				{
					coord[n, 0] = System.Double.NaN;
					coord[n, 1] = System.Double.NaN;
				}
				return 0;
			}
			if (dconst == null)
			{
				pc = PePrjVerticalNearSidePerspective.constants(sph, parm);
				if (pc == null)
					return 0;
				dconst = pc.getDvals();
				iconst = pc.getIvals();
			}
			
			cos_lat_center = dconst[0];
			sin_lat_center = dconst[1];
			perspect = dconst[2];
			
			if (PeMacros.PE_SPHERE(eccent2))
			{
				// In the sphere layout, dconst[4] is the largest radius that can be seen on the
				// plane. Points farther out than that become NaN.
				lambda_c = dconst[4];
			}
			else
			{
				a1 = dconst[5];
				a32 = dconst[6];
				u1 = dconst[7];
				u2 = dconst[8];
				v1 = dconst[9];
				v2 = dconst[10];
			}
			
			int n_out = 0;
			
			/* ------------------------------------------------------------
			* Inverse projection for spherical coordinates.
			* ------------------------------------------------------------ */
			if (PeMacros.PE_SPHERE(eccent2))
			{
				for (n = 0; n < n_in; n++)
				{
					xt = coord[n, 0];
					yt = coord[n, 1];
					rho = System.Math.Sqrt(xt * xt + yt * yt);
					// At rho = 0 the direction is undefined, so the center point is returned
					// directly.
					if (PeMacros.PE_ZERO(rho))
					{
						it1 = 0.0;
						it2 = latitude_center;
						n_out++;
					}
					else if (rho <= lambda_c)
					{
						// it11 is sin c, the sine of the angular distance from the center that
						// gives this plane radius.
						it11 = (perspect - System.Math.Sqrt(1.0 - (rho * rho) * (perspect + 1.0) / ((a * a) * (perspect - 1.0)))) / (a * (perspect - 1.0) / rho + rho / (a * (perspect - 1.0)));
						it12 = System.Math.Cos(System.Math.Asin(it11));
						it1 = System.Math.Atan2(xt * it11, rho * cos_lat_center * it12 - yt * sin_lat_center * it11);
						it2 = System.Math.Asin(it12 * sin_lat_center + yt * it11 * cos_lat_center / rho);
						n_out++;
					}
					else
					{
						it1 = System.Double.NaN;
						it2 = System.Double.NaN;
					}
					
					coord[n, 0] = (PeMath.delta(it1 + lon_center));
					coord[n, 1] = it2;
				}
			}
			else
			{
				/* ----------------------------------------------------------
				* Inverse projection for spheroidal coordinates.
				* ---------------------------------------------------------- */
				for (n = 0; n < n_in; n++)
				{
					{
						xt = coord[n, 0];
						yt = coord[n, 1];
						
						// This solves a quadratic for c2 using the precomputed terms u1, u2, v1
						// and v2. There is no visibility test, so every point counts as
						// transformed.
						it12 = - 2.0 * a1 * u1 * height - 2.0 * a32 * u2 * yt + a1 * v1 * yt + a32 * v1 * height;
						it6 = u1 * height * height + u2 * yt * yt - height * v1 * yt + (1.0 - eccent2) * xt * xt;
						c2 = (- it12 + System.Math.Sqrt(it12 * it12 - 4.0 * v2 * it6)) / (2 * v2);
						it9 = a * (cos_lat_center * (a1 - height / c2) - sin_lat_center * (yt / c2 - a32));
						it4 = a * xt / c2;
						it5 = cos_lat_center * (yt / c2 - a32) + sin_lat_center * (a1 - height / c2);
						
						it1 = System.Math.Atan2(it4, it9);
						// Converts the auxiliary value it5 to geodetic latitude with the factor (1
						// - e2).
						it2 = System.Math.Atan(it5 / System.Math.Sqrt((1.0 - eccent2) * (1.0 - eccent2 - it5 * it5)));
						n_out++;
						coord[n, 0] = (PeMath.delta(it1 + lon_center));
						coord[n, 1] = it2;
					}
				}
			}
			
			/* End of inverse projection for spheroid.
			* --------------------------------------------------------
			*/
			return (n_out);
		}
		
		/// <summary>* constants </summary>
		///
		internal static PeConstants constants(double[] sph, double[] parm)
		{
			PeConstants pc = new PeConstants();
			double semiMajor, eccent2, lon_center, latitude_center, height, cos_lat_center, sin_lat_center, perspect, denom, vert_dist, temp, s1, s2, psi, pole_y, omega, it1, it2, c2;
			int p1_size, p2_size;
			
			semiMajor = sph[0];
			eccent2 = sph[1];
			lon_center = parm[10];
			latitude_center = parm[11];
			height = parm[15];
			
			/* Check for some error conditions before calling constants. */
			if (height < 0.0 || (PeMacros.PE_ZERO(height)))
			{
				pc.ivals = null;
				pc.dvals = null;
				return null;
			}
			
			p1_size = 2;
			// The sphere layout has 5 doubles and the spheroid layout has 11; slot 4 is used only
			// by the sphere layout. ivals records both sizes.
			p2_size = (PeMacros.PE_SPHERE(eccent2))?5:11;
			pc.ivals = new int[p1_size];
			pc.dvals = new double[p2_size];
			
			pc.ivals[0] = p1_size;
			pc.ivals[1] = p2_size;
			
			if (PeMacros.PE_SPHERE(eccent2))
			{
				/* -------------------------------------------------------------
				* Vertical Perspective special case for a sphere.
				* ------------------------------------------------------------- */
				cos_lat_center = System.Math.Cos(latitude_center);
				sin_lat_center = System.Math.Sin(latitude_center);
				
				/* Modify the height to include the radius of the sphere */
				denom = height / semiMajor + 1.0;
				perspect = 1.0 / denom;
				// This is the largest plane radius of a visible point: R*sqrt((P-1)/(P+1)).
				vert_dist = semiMajor * System.Math.Sqrt((denom - 1.0) / (denom + 1.0));
				
				pc.dvals[0] = cos_lat_center;
				pc.dvals[1] = sin_lat_center;
				pc.dvals[2] = denom;
				pc.dvals[3] = perspect;
				pc.dvals[4] = vert_dist;
			}
			else
			{
				cos_lat_center = System.Math.Cos(latitude_center);
				sin_lat_center = System.Math.Sin(latitude_center);
				
				omega = (semiMajor) / PeMath.w(eccent2, latitude_center);
				temp = 9999.0;
				pole_y = latitude_center;
				// Fixed-point iteration for the latitude of the foot of the viewpoint on the axis.
				// It stops when a step changes it by 1e-15 radians or less, and it has no
				// iteration cap.
				while (temp > 1e-15)
				{
					it1 = pole_y;
					
					it2 = cos_lat_center / System.Math.Cos(it1) * (omega + height) / semiMajor;
					pole_y = latitude_center - System.Math.Asin(omega * eccent2 * sin_lat_center * cos_lat_center / (it2 * semiMajor));
					temp = PeMacros.PE_ABS(pole_y - it1);
				}
				
				// psi is the angle between the central latitude and that foot latitude; for a
				// sphere it would be zero.
				psi = latitude_center - pole_y;
				
				it2 = cos_lat_center / System.Math.Cos(pole_y) * (omega + height) / semiMajor;
				perspect = 1.0 / it2;
				s1 = it2 * System.Math.Cos(psi);
				s2 = it2 * System.Math.Sin(psi);
				
				c2 = it2 * it2 * (1 - eccent2 * System.Math.Cos(pole_y) * System.Math.Cos(pole_y)) - (1 - eccent2);
				
				pc.dvals[0] = cos_lat_center;
				pc.dvals[1] = sin_lat_center;
				pc.dvals[2] = it2;
				pc.dvals[3] = perspect;
				pc.dvals[5] = s1;
				pc.dvals[6] = s2;
				// dvals[7] to dvals[10] are the coefficients of the quadratic that inverse solves.
				pc.dvals[7] = 1.0 - eccent2 * cos_lat_center * cos_lat_center;
				pc.dvals[8] = 1.0 - eccent2 * sin_lat_center * sin_lat_center;
				pc.dvals[9] = 2 * eccent2 * sin_lat_center * cos_lat_center;
				pc.dvals[10] = c2;
			}
			return pc;
		}
	}
}
