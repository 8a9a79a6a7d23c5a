/*
 * Projects longitude and latitude in radians to stereographic x and y and back, overwriting the
 * coord array, for a sphere or an ellipsoid. constants builds a PeConstants block from the
 * semimajor axis, squared eccentricity, scale factor and origin latitude. forward and inverse take
 * that block through dconst, or build one themselves when dconst is null, and read it by the
 * PeConstants_Peppm indices. The ellipsoidal path converts geodetic latitude to conformal latitude
 * with a series stored at the tail of dconst. The Loximuthal class alongside works on a sphere of
 * radius a and needs no constant block.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	internal class PePrjStereographic
	{
		/// <summary>
		/// Registers forward, inverse and constants under the stereographic projection code, so
		/// callers reach all three through this entry.
		/// </summary>
		internal static PeProjListEntry vector = new PeProjListEntry
		(
		PeProjectionDefs.PE_PRJ_STEREOGRAPHIC,
		"ESRI","10.1.0","Stereographic",
		new PeProjectionFunction(forward),
		new PeProjectionFunction(inverse),
		new PePCSConstFunction(constants)
		);

		/// <summary>
		/// Each of the first n_in rows holds longitude in column 0 and latitude in column 1, which
		/// are overwritten with x and y; returns the number of rows done, or 0 if constants yields
		/// null.
		/// </summary>
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants newConst = null;
			
			double band;
			double clat;
			double clon;
			double 	k;
			double	x;
			double	y;
			double	z;
			double	a;
			double	rho;
			double	sinphi;
			double	cosphi;
			double	sindel;
			double	cosdel;
			double	denom;
			double	p;
			double	q;
			double	es;
			double	m = 0;
			double	a2;
			double	a3;
			double	k2 = 0;
			double	chi;
			double	sinchi;
			double	coschi;
			double	chi1;
			double	sinchi1 = 0;
			double	coschi1 = 0;
			double	sinphi0 = 0;
			double	cosphi0 = 0;
			double[]	mu3=null;
			int	j;
			int cnt = 0;

			a = sph[PeDefs.PE_SPH_A];
			band = sph[PeDefs.PE_SPH_E2];
			
			k = parm[PeDefs.PE_PARM_K0];
			clat =  parm[PeDefs.PE_PARM_PHI0];
			clon = parm[PeDefs.PE_PARM_LAM0];

			// A null dconst means no cached block was passed, so one is built for this call; the
			// layout read below must match what constants wrote for the same band.
			if(dconst == null)
			{
				newConst = constants(sph, parm);
				if(newConst == null)
					return 0;
				dconst = newConst.getDvals();
				iconst = newConst.getIvals();
			}

			// PE_SPHERE on the squared eccentricity selects the layout: the sphere block holds 2ak
			// and the sine and cosine of the origin latitude, while the ellipsoid block holds
			// eccentricity, m, k2 and the conformal origin values.
			if (PeMacros.PE_SPHERE(band))
			{
				rho = dconst[PeConstants_Peppm.PE_ITH_CONST1];
				sinphi0 = dconst[PeConstants_Peppm.PE_ITH_CONST2];
				cosphi0 = dconst[PeConstants_Peppm.PE_ITH_CONST3];
			}
			else
			{
				rho = dconst[PeConstants_Peppm.PE_ITH_CONST1];
				es = dconst[PeConstants_Peppm.PE_ITH_CONST2];
				m = dconst[PeConstants_Peppm.PE_ITH_CONST3];
				k2 = dconst[PeConstants_Peppm.PE_ITH_CONST4];
				chi1 = dconst[PeConstants_Peppm.PE_ITH_CONST5];
				sinchi1 = dconst[PeConstants_Peppm.PE_ITH_CONST6];
				coschi1 = dconst[PeConstants_Peppm.PE_ITH_CONST7];
				// Everything from PE_ITH_CONST_MU3 to the end of dconst is the conformal-latitude
				// series that phi_to_chi_wconst takes, so it is copied into its own array.
				mu3 = new double[(dconst.Length-PeConstants_Peppm.PE_ITH_CONST_MU3)];
				Array.Copy(dconst, PeConstants_Peppm.PE_ITH_CONST_MU3, mu3, 0, dconst.Length-PeConstants_Peppm.PE_ITH_CONST_MU3);
			}
			for(j = 0; j < n_in; j++) 
			{
				y = coord[j,1];
				// Longitude is made relative to the central meridian and passed through
				// PeMath.delta before any trigonometry.
				x = PeMath.delta(coord[j,0] - clon);
				if (PeMacros.PE_SPHERE(band))
				{
					// Equatorial aspect. Example: a point on the equator 90 degrees east of clon
					// gives cosphi 1 and cos x 0, so denom = rho = 2ak, z = 2ak and p = 0; the
					// origin itself gives z = p = 0.
					if (PeMacros.PE_EQ(clat, 0.0))
					{
						cosphi = Math.Cos(y);
						denom = rho / (1.0 + cosphi * Math.Cos(x));
						z = denom * cosphi * Math.Sin(x);
						p = denom * Math.Sin(y);
					}
					else if (PeMacros.PE_EQ(clat, PeDefs.PE_PI2))
					{
						q = rho * Math.Tan(PeDefs.PE_PI4 - y/2.0);
						z = q * Math.Sin(x);
						p = -q * Math.Cos(x);
					}
					else if (PeMacros.PE_EQ(clat, -PeDefs.PE_PI2))
					{
						q = rho * Math.Tan(PeDefs.PE_PI4 + y/2.0);
						z = q * Math.Sin(x);
						p = q * Math.Cos(x);
					}
					else
					{
						sinphi = Math.Sin(y);
						cosphi = Math.Cos(y);
						sindel = Math.Sin(x);
						cosdel = Math.Cos(x);
						denom = rho / (1.0 + sinphi0 * sinphi + cosphi0 * cosphi * cosdel);
						z = denom * cosphi * sindel;
						p = denom * (cosphi0 * sinphi - sinphi0 * cosphi * cosdel);							
					}
				}
				else
				{
					// On the ellipsoid the geodetic latitude is replaced by conformal latitude
					// chi, and the spherical formulas are then applied to chi.
					chi = PeMath3.phi_to_chi_wconst(band, y, mu3);
					sinchi = Math.Sin(chi);
					coschi = Math.Cos(chi);
					if (PeMacros.PE_EQ(clat, 0.0))
					{
						a2 = rho / (1.0 + coschi * Math.Cos(x));
						z = a2 * coschi * Math.Sin(x);
						p = a2 * sinchi;					
					}
					else if (PeMacros.PE_EQ(clat, PeDefs.PE_PI2))
					{
						q = Math.Tan(PeDefs.PE_PI4 - chi/2.0);
						// Dividing by k2 scales the polar radius for the ellipsoid.
						a3 = rho * q/k2;
						z = a3 * Math.Sin(x);
						p = -a3 * Math.Cos(x);
					}
					else if (PeMacros.PE_EQ(clat, -PeDefs.PE_PI2))
					{
						q = Math.Tan(PeDefs.PE_PI4 + chi/2.0);
						a3 = rho * q/k2;
						z = a3 * Math.Sin(x);
						p = a3 * Math.Cos(x);
					}
					else
					{
						sindel = Math.Sin(x);
						cosdel = Math.Cos(x);
						// The factor m / coschi1 rescales rho for the oblique ellipsoid case,
						// using m = cos(phi0)/w built in constants.
						a2 = rho * m / (coschi1 * (1.0 + sinchi1 * sinchi + coschi1 * coschi * cosdel));
						z = a2 * coschi * sindel;
						p = a2 * (coschi1 * sinchi - sinchi1 * coschi * cosdel);							
					}
				}
				coord[j,0] = z;
				coord[j,1] = p;
				cnt++;
			} //end for
			return cnt;
		}

		/// <summary>
		/// Reverses forward on the same row layout: x in column 0 and y in column 1 are replaced by
		/// longitude and latitude, with the same constant handling and return count.
		/// </summary>
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants newConst = null;
			
			double	band;
			double	clat;
			double	clon;
			double	k;
			double	x;
			double	y;
			double	lat;
			double	lon;
			double	a;
			double	rho;
			double	rh;
			double	c;
			double	sinc;
			double	cosc;
			double	es;
			double	m = 0;
			double	k2 = 0;
			double	chi1;
			double	sinchi1 = 0;
			double	coschi1 = 0;
			double  sinphi0=0;
			double  cosphi0=0;
			double	tphi;
			double[]	mu4=null;
			int	j;
			int cnt = 0;

			a = sph[PeDefs.PE_SPH_A];
			band = sph[PeDefs.PE_SPH_E2];
			
			k = parm[PeDefs.PE_PARM_K0];
			clat =  parm[PeDefs.PE_PARM_PHI0];
			clon = parm[PeDefs.PE_PARM_LAM0];

			if(dconst == null)
			{
				newConst = constants(sph, parm);
				if(newConst == null)
					return 0;
				dconst = newConst.getDvals();
				iconst = newConst.getIvals();
			}

			if (PeMacros.PE_SPHERE(band))
			{
				rho = dconst[PeConstants_Peppm.PE_ITH_CONST1];
				sinphi0 = dconst[PeConstants_Peppm.PE_ITH_CONST2];
				cosphi0 = dconst[PeConstants_Peppm.PE_ITH_CONST3];
			}
			else
			{
				rho = dconst[PeConstants_Peppm.PE_ITH_CONST1];
				es = dconst[PeConstants_Peppm.PE_ITH_CONST2];
				m = dconst[PeConstants_Peppm.PE_ITH_CONST3];
				k2 = dconst[PeConstants_Peppm.PE_ITH_CONST4];
				chi1 = dconst[PeConstants_Peppm.PE_ITH_CONST5];
				sinchi1 = dconst[PeConstants_Peppm.PE_ITH_CONST6];
				coschi1 = dconst[PeConstants_Peppm.PE_ITH_CONST7];
				mu4 = new double[(dconst.Length-PeConstants_Peppm.PE_ITH_CONST_MU3)];
				Array.Copy(dconst, PeConstants_Peppm.PE_ITH_CONST_MU3, mu4, 0, dconst.Length-PeConstants_Peppm.PE_ITH_CONST_MU3);
			}
			for (j=0; j<n_in; j++) 
			{
				x = coord[j,0];
				y = coord[j,1];
				// rh from PeMath2.zabs is used as the distance from the projection origin, and c =
				// 2 atan(rh/rho) as the angular distance from the centre.
				rh = PeMath2.zabs(x,y);
				if (PeMacros.PE_SPHERE(band))
				{
					c = 2 * Math.Atan(rh/rho);
					sinc = Math.Sin(c);
					cosc = Math.Cos(c);
					// At the origin the direction is undefined, so latitude is the origin latitude
					// and relative longitude 0. Example: x = y = 0 with clat 0.5 gives lat 0.5
					// and, after the shift below, lon clon.
					if (PeMacros.PE_EQ(rh,0.0))
					{
						lat = clat;
						lon = 0;
					}
					else if (PeMacros.PE_EQ(clat,0.0))
					{
						lat = Math.Asin(y/rh * sinc);
						lon = Math.Atan2(x*sinc, rh*cosc);
					}
					else if (PeMacros.PE_EQ(clat, PeDefs.PE_PI2))
					{
						lat = Math.Asin(cosc);
						// Atan2(x, -y) undoes forward's p = -q cos x, so a point on the negative y
						// axis maps back to the central meridian.
						lon = Math.Atan2(x, -y);
					}					
					else if (PeMacros.PE_EQ(clat, -PeDefs.PE_PI2))
					{
						lat = -Math.Asin(cosc);
						lon = Math.Atan2(x,y);
					}					
					else
					{
						lat = Math.Asin(cosc * sinphi0 + y/rh * sinc * cosphi0);
						lon = Math.Atan2(x*sinc, rh*cosc*cosphi0 - y*sinc*sinphi0);
					}
				}
				else
				{
					// The ellipsoidal cases first recover conformal latitude and then turn it into
					// geodetic latitude with chi_to_phi_wconst and the same series.
					if (PeMacros.PE_EQ(rh, 0.0))
					{
						lat = clat;
						lon = 0;
					}
					else if (PeMacros.PE_EQ(clat,0.0))
					{
						c = 2 * Math.Atan(rh/rho);
						sinc = Math.Sin(c);
						cosc = Math.Cos(c);
						lat = PeMath3.chi_to_phi_wconst(band, Math.Asin(y/rh * sinc), mu4);
						lon = Math.Atan2(x*sinc, rh*cosc);
					}
					else if (PeMacros.PE_EQ(clat, PeDefs.PE_PI2))
					{
						// tphi undoes forward's a3 = rho q / k2, giving q = tan(pi/4 - chi/2), so
						// chi = pi/2 - 2 atan(tphi).
						tphi = rh/rho * k2;
						lat = PeMath3.chi_to_phi_wconst(band, PeDefs.PE_PI2 - 2 * Math.Atan(tphi), mu4);
						lon = Math.Atan2(x, -y);
					}					
					else if (PeMacros.PE_EQ(clat, -PeDefs.PE_PI2))
					{
						tphi = rh/rho * k2;
						// Forward used tan(pi/4 + chi/2) here, so the north expression is
						// evaluated for the mirrored latitude and the converted result is negated.
						lat = -PeMath3.chi_to_phi_wconst(band, PeDefs.PE_PI2 - 2 * Math.Atan(tphi), mu4);
						lon = Math.Atan2(x,y);
					}										
					else
					{
						// Oblique ellipsoid: the angular distance uses rho m / coschi1, the same
						// factor forward applied, in place of rho.
						c = 2 * Math.Atan(rh*coschi1/ (rho * m));
						sinc = Math.Sin(c);
						cosc = Math.Cos(c);
						lat = PeMath3.chi_to_phi_wconst(band, Math.Asin(cosc * sinchi1 + y/rh * sinc * coschi1) , mu4);
						lon = Math.Atan2(x * sinc, rh * cosc * coschi1 - y * sinc * sinchi1);
					}
				}
				coord[j,1] = lat;
				// Longitude is shifted back by clon and normalized by PeMath.delta.
				coord[j,0] = PeMath.delta(lon+ clon);
				cnt++;
			}		
			return cnt;
		}

		/// <summary>
		/// Builds the constant block: ivals records its own length and the dvals length, and the
		/// dvals length depends on whether band marks a sphere.
		/// </summary>
		internal static PeConstants constants(double[] sph, double[] parm)
		{
			PeConstants sterp = new PeConstants();
			double	band;
			double	clat;
			double k;
			double a;
			double ts;
			double m;
			double[]	mu3;
			double  chi1;
			int	ci_len;
			int	cd_len;
            double es;

			a = sph[PeDefs.PE_SPH_A];
			band = sph[PeDefs.PE_SPH_E2];
			k = parm[PeDefs.PE_PARM_K0];
			clat =  parm[PeDefs.PE_PARM_PHI0];
			
			ci_len = PeConstants_Peppm.PE_CONST_STEREO_IVALS;
			if (PeMacros.PE_SPHERE(band))
			{
				cd_len = PeConstants_Peppm.PE_CONST_STEREO_DVALS_SPH;
			}
			else
			{
				cd_len = PeConstants_Peppm.PE_CONST_STEREO_DVALS_ELL;
			}
			
			sterp.ivals = new int[ci_len];
			sterp.dvals = new double[cd_len];

			sterp.ivals[PeConstants_Peppm.PE_ITH_CI_LEN] = ci_len;
			sterp.ivals[PeConstants_Peppm.PE_ITH_CD_LEN] = cd_len;

			// ts = 2ak is the base radius factor in both layouts; for example a = 6371000 and k =
			// 1 give 12742000.
			ts = 2 * a * k;

			if (PeMacros.PE_SPHERE(band))
			{
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST1] = ts;
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST2] = Math.Sin(clat);
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST3] = Math.Cos(clat);
			}
			else
			{
				double k2;
				double	sinchi;
				double	coschi;
				// es is the first eccentricity, the square root of the squared eccentricity in
				// band.
				es = Math.Sqrt(band);
				// k2 = sqrt((1+e)^(1+e)(1-e)^(1-e)); with e = 0 it is 1, so the polar ellipsoid
				// formulas reduce to the spherical ones.
				k2 = Math.Sqrt( Math.Pow(1.0+es,1.0+es) * Math.Pow(1.0-es,1.0-es) );
				// m is read back only by the oblique cases of forward and inverse.
				m = Math.Cos(clat)/ PeMath.w(band, clat);
				// The series gets whatever length remains of dvals after PE_ITH_CONST_MU3, so the
				// tail that forward and inverse copy out has exactly this size.
				mu3 = new double[(cd_len-PeConstants_Peppm.PE_ITH_CONST_MU3)];
				// The series is filled before phi_to_chi_wconst is called, because that call needs
				// it to get the origin's conformal latitude chi1.
				PeMath3.chi_conformal_constants(band, mu3, 0);
				Array.Copy(mu3, 0, sterp.dvals, PeConstants_Peppm.PE_ITH_CONST_MU3, mu3.Length);
				chi1 = PeMath3.phi_to_chi_wconst(band, clat, mu3);
				sinchi = Math.Sin(chi1);
				coschi = Math.Cos(chi1);
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST1] = ts;
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST2] = es;
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST3] = m;
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST4] = k2;
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST5] = chi1;
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST6] = sinchi;
				sterp.dvals[PeConstants_Peppm.PE_ITH_CONST7] = coschi;
			}
			return sterp;
		}
	}

	#region LOXIMUTHAL
	
	/// <summary>
	/// Loximuthal projection on a sphere of radius a; only forward and inverse are registered, with
	/// no constants function.
	/// </summary>
	class PePrjLoximuthal
	{
		internal static PeProjListEntry vector = new PeProjListEntry
		(
		43023,
		"ESRI","10.1.0","Loximuthal",
		new PeProjectionFunction(forward),
		new PeProjectionFunction(inverse),
		null
		);

		/// <summary>
		/// Converts rows of longitude and latitude in radians to x and y in place and returns the
		/// row count.
		/// </summary>
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double a = sph[PeDefs.PE_SPH_A];
			double clon = parm[PeDefs.PE_PARM_LAM0];
			double clat = parm[PeDefs.PE_PARM_PHI0];
			double y;
			double x;
			double lon;
			double zs;
			int j;
			int cnt = 0;
			
			for(j = 0; j < n_in; j++) 
			{
				y = coord[j,1];
				lon = PeMath.delta(coord[j,0]-clon);
				// At y == clat the ratio (y - clat)/ln(...) would be 0/0, so its limit a lon
				// cos(clat) is used; northing is a(y - clat), so the origin latitude maps to 0.
				if( PeMacros.PE_EQ(y, clat))
				{
				  x = a * lon * Math.Cos(clat);
				  zs = 0.0;
				}
				else 
				{
				  // At a pole within tolerance, y is replaced by the fixed constant carrying y's
				  // sign before the tangent and log are taken.
				  if (PeMacros.PE_EQ(PeMacros.PE_ABS(y), PeDefs.PE_PI2))
				  {
					y = PeMacros.PE_SGN(1.570796326794891, y);
				  }
				  x = a * lon * (y - clat) / (Math.Log(Math.Tan((PeDefs.PE_PI * 0.25) + (y * 0.5)) / 
					Math.Tan((PeDefs.PE_PI * 0.25) + (clat * 0.5))));
				  zs = a * (y - clat);
				}
				coord[j,0] = x;
				coord[j,1] = zs;
				cnt++;
			} 
			return cnt;
		}

		/// <summary>
		/// Latitude comes straight from northing as y/a + clat; longitude then inverts the forward
		/// ratio.
		/// </summary>
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			double	a = sph[PeDefs.PE_SPH_A];
			double clon = parm[PeDefs.PE_PARM_LAM0];
			double clat = parm[PeDefs.PE_PARM_PHI0];
			double x;
			double y;
			double lon;
			double lat;
			int	j;
			int cnt = 0;

			for (j=0; j <n_in; j++) 
			{
				x = coord[j,0];
				y = coord[j,1];
				// y == 0 is the origin-parallel case where forward used the cos(clat) limit, so it
				// is inverted the same way.
				if (PeMacros.PE_EQ(y, 0.0))
				{
				  lat = clat;
				  lon = x / (Math.Cos(clat) * a);
				}
				else 
				{
				  lat = (y /a) + clat;
				  lon = x / ((lat - clat) * a) * Math.Log(Math.Tan((PeDefs.PE_PI * 0.25) + (lat * 0.5)) / 
					Math.Tan((PeDefs.PE_PI * 0.25) + (clat * 0.5)));
				  // Longitude just beyond pi but within PE_EQ tolerance of it is clamped to pi
				  // with its sign before the shift by clon.
				  if(Math.Abs(lon) > PeDefs.PE_PI && PeMacros.PE_EQ(Math.Abs(lon), PeDefs.PE_PI))
				  {
					lon = PeMacros.PE_SGN(PeDefs.PE_PI, lon);
				  }
				}
				coord[j,1] = lat;
				coord[j,0] = PeMath.delta(lon + clon);
				cnt++;
			} 
			return cnt;
		}
	}
	#endregion LOXIMUTHAL
}
