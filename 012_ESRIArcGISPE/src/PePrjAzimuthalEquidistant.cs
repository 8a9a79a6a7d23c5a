/*
 * Forward, inverse and constants routines for the azimuthal equidistant projection (43032). Angles
 * are in radians, with longitude measured from parm[2] and latitude of origin parm[6]. constants
 * stores sin and cos of lat0 for a sphere. For an ellipsoid it stores 20 values: the quarter
 * rectifying meridian, the rectifying radius, then 18 rectifying-latitude coefficients. Either
 * transform computes these itself when dconst is null. Polar origins use closed forms. Oblique
 * origins use spherical trigonometry on a sphere and PeLineType geodesic routines on an ellipsoid.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Azimuthal Equidistant
	/// </summary>
	internal class PePrjAzimuthalEquidistant
	{
		//	EPSG:43032
		//	name: Azimuthal_Equidistant
		//	xypart: 430320
		//	zpart: 430321
		//	mpart: 430322
		//	unit: -1
		//	period: 1
		//
		//

		internal static PeProjListEntry vector=new PeProjListEntry(43032,"ESRI","10.1.0","Azimuthal_Equidistant",new PeProjectionFunction(forward),new PeProjectionFunction(inverse),new PePCSConstFunction(constants));

		internal static int
		forward(double[] sph,double[] parm,int n_in,double[,] coord,int[] iconst,double[] dconst)
		{
			PeConstants r=null;
			double a, e, lat0, cos_angle, sin_lat, cos_lat;
			double sin_lat0 = 0, cos_lat0 = 0;
			double angle, sin_angle, k, mu;
			double sin_diff, cos_diff;
			double lat, lon, x, y, d;
			PeDouble sinlat,coslat;
			double lat_m = 0;
			double[] parm2 = null;

			a = sph[0];
			e = sph[1];
			lat0 = parm[6];
			lon = parm[2];
			if(dconst==null)
			{
				r=constants(sph,parm);
				if(r==null)
					return 0;
				dconst=r.getDvals();
				iconst=r.getIvals();
			}
			sinlat=new PeDouble();
			coslat=new PeDouble();
			if(PeMacros.PE_SPHERE(e))
			{
				sin_lat0 =dconst[0];
				cos_lat0 =dconst[1];
			}
			else 
			{
				// Going by the code, lat_m here holds dvals[1], the rectifying radius from
				// PeMath.rect_r. parm2 receives the 18 coefficients stored from index 2 onward.
				lat_m =dconst[1];
				parm2 = new double[dconst.Length-2];
				for(int l = 0; l < dconst.Length-2; l++)
					parm2[l] = dconst[2+l];
			}

			int i, count=0;
			for(i=0;i<n_in;i++)
			{
				lat = coord[i,1];
				// d is the longitude difference from parm[2], wrapped by PeMath.delta.
				d = PeMath.delta(coord[i,0] - lon);

				if (PeMacros.PE_SPHERE(e))
				{
					if(PeMacros.PE_EQ(lat0,PeDefs.PE_PI2))
					{
						// k is the arc length from the north pole. With a = 1, lat = 0 and d = 0,
						// this gives x = 0 and y = −π/2.
						k = (PeDefs.PE_PI2 - lat) * a;
						x = k * Math.Sin(d);
						y = -k * Math.Cos(d);
					}
					else if(PeMacros.PE_EQ(lat0,-PeDefs.PE_PI2))
					{
						k = (PeDefs.PE_PI2 + lat) * a;
						x = k * Math.Sin(d);
						y = k * Math.Cos(d);
					}
					else
					{
						sin_lat = Math.Sin(lat);
						cos_lat = Math.Cos(lat);

						sin_diff = Math.Sin(d);
						cos_diff = Math.Cos(d);

						cos_angle = sin_lat0*sin_lat + cos_lat0*cos_lat*cos_diff;
						// cos_angle is clamped. At the centre the angle is a tiny nonzero value,
						// so angle/sin_angle stays near 1 instead of 0/0. At the antipode the
						// angle is just under π, so sin_angle is not zero.
						angle = cos_angle >= 1.0 ? 3.552713678800501e-15 :
							cos_angle <= -1.0 ? 3.141592653589782 : Math.Acos(cos_angle);

						sin_angle = Math.Sin(angle);
						k = angle / sin_angle;
						x = a * k * cos_lat * sin_diff;
						y = a * k * (cos_lat0*sin_lat - sin_lat0*cos_lat*cos_diff);
					}					
				}
				else
				{
					if(PeMacros.PE_EQ(lat0,PeDefs.PE_PI2))
					{
						mu = PeMath3.phi_to_mu_wconst(e,lat,parm2);
					    // Meridian distance from the pole is the rectifying radius times (π/2 −
					    // μ), where μ is the rectifying latitude from the stored coefficients.
					    k = (PeDefs.PE_PI2 - mu) * lat_m;
						x = k * Math.Sin(d);
						y = -k * Math.Cos(d);
					}
					else if(PeMacros.PE_EQ(lat0,-PeDefs.PE_PI2))
					{
						mu = PeMath3.phi_to_mu_wconst(e,lat,parm2);
						k = (PeDefs.PE_PI2 + mu) * lat_m;
						x = k * Math.Sin(d);
						y = k * Math.Cos(d);
					}
					else
					{
						// geodesic_distance is called from (lat0, 0) to (lat, d). The value it
						// puts in sinlat serves as distance and the value in coslat as azimuth
						// from north.
						PeLineType.geodesic_distance(a,e,0.0,lat0,d,lat,sinlat,coslat,null);
						x = sinlat.val * Math.Sin(coslat.val);
						y = sinlat.val * Math.Cos(coslat.val);
					}
				}
				coord[i,0] = x;
				coord[i,1] = y;
				count++;
			}

			// count is incremented for every point, so the result always equals n_in.
			return count;
		}

		internal static int
		inverse(double[] sph,double[] parm,int n_in,double[,] coord,int[] iconst,double[] dconst)
		{
			PeConstants r=null;
			double a, e, c, lat0, az_j, rh;
			double sin_lat0 = 0, cos_lat0 = 0;
			double cos_angle, sin_angle;
			double lat, lon, x, y;
			PeDouble lat_double,lon_double;
			double[] parm2 = null;

			a = sph[0];
			e = sph[1];
			lat0 = parm[6];
			lon = parm[2];
			if(dconst==null)
			{
				r=constants(sph,parm);
				if(r==null)
					return 0;
				dconst=r.getDvals();
				iconst=r.getIvals();
			}
			lat_double=new PeDouble();
			lon_double=new PeDouble();
			double rad_m = 0;
			if(PeMacros.PE_SPHERE(e))
			{
				sin_lat0 =dconst[0];
				cos_lat0 =dconst[1];
			}
			else 
			{
				// Going by the code, rad_m here holds dvals[0], the rectifying radius times π/2,
				// which is the pole-to-equator rectifying distance.
				rad_m =dconst[0];
				parm2 = new double[dconst.Length-2];
				for(int l = 0; l < dconst.Length-2; l++)
					parm2[l] = dconst[2+l];
			}

			int i, count=0;
			for(i=0;i<n_in;i++)
			{
				x = coord[i,0];
				y = coord[i,1];

				// rh is used as the radial distance from the projection centre.
				rh = PeMath2.zabs(x, y);
				if (PeMacros.PE_SPHERE(e))//spherical
				{
					c = rh / a;
					sin_angle = Math.Sin(c);
					cos_angle = Math.Cos(c);
					// The centre maps back to (lat0, central meridian).
					if (PeMacros.PE_EQ(rh,0.0))
					{
						lat_double.val = lat0;
						lon_double.val = 0;
					}
					else if(PeMacros.PE_EQ(lat0,PeDefs.PE_PI2))
					{
						// At the north polar origin, asin(cos c) equals π/2 − c.
						lat_double.val = Math.Asin(cos_angle);
						lon_double.val = Math.Atan2(x,-y);
					}
					else if(PeMacros.PE_EQ(lat0,-PeDefs.PE_PI2))
					{
						lat_double.val = -Math.Asin(cos_angle);
						lon_double.val = Math.Atan2(x,y);
					}
					else
					{   lat_double.val = Math.Asin(cos_angle*sin_lat0 +
								(y * sin_angle * cos_lat0 / rh));
                        lon_double.val = Math.Atan2(x*sin_angle,rh*cos_angle*cos_lat0-
                                y*sin_angle*sin_lat0);
					}
				}
				else
				{
					if (PeMacros.PE_EQ(rh,0.0))
					{
						lat_double.val = lat0;
						lon_double.val = 0;
					}
					else if (PeMacros.PE_EQ(lat0,PeDefs.PE_PI2))
					{
						// Inverts the forward polar case: μ = π/2 − rh/R is written as π/2·(1 −
						// rh/(R·π/2)), using the stored quarter meridian.
						lat = PeDefs.PE_PI2 * (1.0 - rh / rad_m);
						lat_double.val= PeMath3.mu_to_phi_wconst(e,lat,parm2);
						lon_double.val = Math.Atan2(x,-y);
					}
					else if (PeMacros.PE_EQ(lat0,-PeDefs.PE_PI2))
					{
						lat = PeDefs.PE_PI2 * (rh / rad_m - 1.0);
					    lat_double.val= PeMath3.mu_to_phi_wconst(e,lat,parm2);
						lon_double.val = Math.Atan2(x,y);
					}
					else
					{
						az_j = Math.Atan2(x,y);
						// az_j is measured clockwise from north, matching the forward's x =
						// s·sin(az) and y = s·cos(az).
						PeLineType.geodesic_coordinate(a, e,0.0, lat0, rh, az_j, lon_double, lat_double);
					}
				}
				// The central meridian is added back and the sum wrapped into range.
				coord[i,0] = PeMath.delta(lon_double.val+lon);
				coord[i,1] = lat_double.val;
				count++;
			}

			return count;
		}

		internal static PeConstants 
		constants(double[] sph,double[] parm)
		{
			double a;
			double e;
			double lat0, sin_lat0, cos_lat0;
			double rad_m,lat_m;
			PeConstants r=new PeConstants();
			int n = 2;
			int nd;
			double[] parm2 = null;

			a = sph[0];
			e = sph[1];
			lat0 = parm[6];
			// A sphere needs 2 doubles. An ellipsoid needs 2 plus 18 rectifying coefficients, 20
			// in total.
			nd= PeMacros.PE_SPHERE(e) ? 2 : 20;
			r.ivals=new Int32[n];
			r.dvals=new double[nd];
			r.ivals[0]=n;
			r.ivals[1]=nd;
			if (PeMacros.PE_SPHERE(e))
			{
				sin_lat0 = Math.Sin(lat0);
				cos_lat0 = Math.Cos(lat0);
				r.dvals[0]=sin_lat0;
				r.dvals[1]=cos_lat0;
			}
			else
			{
				rad_m=PeMath.rect_r(a,e);
				lat_m = rad_m * PeDefs.PE_PI2;
				r.dvals[0] =lat_m;
				r.dvals[1] = rad_m;
				parm2 =new double[r.dvals.Length-2];
				// The coefficients are computed into an 18-slot buffer and copied in after the two
				// radii.
				PeMath3.mu_rectifying_constants(e,parm2,0);
				Array.Copy(parm2,0,r.dvals,2,parm2.Length);
			}

			return r;
		}
	} //class PePrjAzimuthalEquidistant
}//namespace
