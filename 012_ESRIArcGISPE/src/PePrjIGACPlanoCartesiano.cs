using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Projection: IGAC_Plano_Cartesiano (Colombia)
	/// </summary>
	internal class PePrjIGACPlanoCartesiano
	{
		/// <summary Projection forward method />
		/// <param name="sph"> set of spheroidal parameters associated with the ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <param name="n_in"> count of points to transform </param>
		/// <param name="coord"> arrays of input x/y or lon/lat </param>
		/// <param name="iconst"> array containing ivals stored as a part of PeConstants </param>
		/// <param name="dconst"> array containing dvals stored as a part of PeConstants </param>
		/// <returns> count of points transformed </returns>
		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants consts = null;
			double a, rf, lon, tmp;
			double lon0;
			double lat;
			double x;
			double y=0.0;
			double n, n0, m0=0.0, st, W, s2t;
			double r;

			double false_east, latitude_of_origin, latitude_longitude_threshold;
			int n_out;
			int i;
			a = sph[0];rf = sph[1];
			// A flag kept as 0/1, which selects both the formula and the dconst layout (5 slots
			// for a sphere, 8 for an ellipsoid).
			int sphere = PeMacros.PE_SPHERE(rf)?1:0;

			lon0 = parm[10];
			latitude_of_origin = parm[11];
			latitude_longitude_threshold = parm[15];
			false_east = parm[5];

			if(dconst == null)
			{
				consts = constants(sph, parm);
				if (consts==null) return 0;
				dconst = consts.getDvals();
			}

			if(sphere != 0)
			{
				// Sphere layout: slot 2 is tan(lat0)/2 and slot 3 is the latitude limit theta.
				// Slot 4 is read as r but holds h_dash.
				n = dconst[0]; n0 = dconst[2];
				st = dconst[3]; r = dconst[4];
			}
			else
			{
				n = dconst[0]; n0 = dconst[2];m0 = dconst[3];
				st = dconst[6]; r = dconst[7];
			}

			n_out = 0;
			// Only an origin latitude within theta and a threshold above the stored bound are
			// allowed; otherwise nothing is transformed and 0 comes back.
			if((PeMacros.PE_ABS(latitude_of_origin) <= st) && (latitude_longitude_threshold > r))
			{
				for (i=0; i<n_in; i++)
				{
					lat = coord[i,1];
					lon = PeMath.delta(coord[i,0]-lon0);

					if(sphere != 0)
					{
						tmp = lon * System.Math.Cos(lat);
						W = n;
						x = a*n*tmp;
						// The scale value from slot 0 is used for both axes on the sphere.
						y = a*W*(lat-latitude_of_origin+tmp*tmp*n0);
					}
					else
					{
						tmp = lon * System.Math.Cos(lat);
						// On the ellipsoid, the meridian scale comes from the parm[15] value over
						// the meridian radius at the mean latitude.
						W = 1.0 + latitude_longitude_threshold/PeMath.m(a,rf,(lat+latitude_of_origin)/2.0);
						st = System.Math.Sin(lat);s2t =1-rf*st*st;
						x = PeMath.n(a,rf,lat)*n*tmp;
						y = m0*W*(lat-latitude_of_origin+tmp*tmp*n0/s2t);
					}
					coord[i,0] = x*false_east;
					coord[i,1] = y*false_east;

					n_out++;
				}
			}
			return n_out;
		}

		/// <summary Projection inverse method />
		/// <param name="sph"> set of spheroidal parameters associated with the ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <param name="n_in"> count of points to transform </param>
		/// <param name="coord"> arrays of input x/y or lon/lat </param>
		/// <param name="iconst"> array containing ivals stored as a part of PeConstants </param>
		/// <param name="dconst"> array containing dvals stored as a part of PeConstants </param>
		/// <returns> count of points transformed </returns>
		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants consts = null;
			double a, rf, x, y=0.0;
			double lon0;
			double lat, lon;
			double n, e_n, n1, C=0.0, E1=0.0, E2, N1=0.0, p, p1, dm, st, W, s2t, c2t;
			double r,xx,yy,mm;

			double false_east, latitude_of_origin, latitude_longitude_threshold;
			int n_out;
			int i, j;
			a = sph[0];rf = sph[1];
			int sphere = PeMacros.PE_SPHERE(rf)?1:0;

			lon0 = parm[10];
			latitude_of_origin = parm[11];
			latitude_longitude_threshold = parm[15];
			false_east = parm[5];

			if(dconst == null)
			{
				consts = constants(sph, parm);
				if (consts==null) return 0;
				dconst = consts.getDvals();
			}

			if(sphere != 0)
			{
				n = dconst[0]; e_n = dconst[2]; st=dconst[3];r=dconst[4];
			}
			else
			{
				n = dconst[0];n1 = dconst[1]; e_n = dconst[2];C = dconst[3];E1=dconst[4];
				N1 = dconst[5];st=dconst[6];r=dconst[7];
			}

			n_out = 0;
			if((PeMacros.PE_ABS(latitude_of_origin) <= st) && (latitude_longitude_threshold > r))
			{
				for (i=0; i<n_in; i++)
				{
					// The caller must undo the parm[5] scale used by forward before inverting, so
					// parm[5] must be nonzero.
					x = coord[i,0]/false_east;
					y = coord[i,1]/false_east;

					if(sphere != 0)
					{
						dm = a*n;
						xx = x/dm;
						lat = y/dm-e_n*xx*xx+latitude_of_origin;
						lon = xx/System.Math.Cos(lat);
					}
					else
					{
						yy = y/C;
						xx = x/(a*n);
						E2 = e_n*xx*xx-latitude_of_origin;
						// Starting estimate for the Newton solve of the mean-latitude meridional
						// equation.
						lat = y/N1-E2;
						for(j=0; j<100; j++)
						{
							p = lat+E2;
							p1 = (lat+latitude_of_origin)/2;
							dm = PeMath.m(a,rf,p1);
							W = 1+latitude_longitude_threshold/dm;
							st = System.Math.Sin(p1);c2t=System.Math.Cos(p1);s2t=PeMath.w(rf,p1);
							mm = W*p-yy;
							dm = W-E1*c2t*st*s2t*p;
							dm = mm/dm;
							p = lat-dm;
							// This stops within about one double epsilon. Without converging, the
							// loop ends after 100 tries with the last estimate, and that point is
							// still counted.
							if(PeMacros.PE_EQ_EPS(lat,p,2.220446049250313e-16))
							{
								lat = p;
								break;
							}
							lat = p;
						}
						// Longitude is recovered from x using the converged latitude, so the
						// division fails near the poles where cos(lat) goes to 0.
						lon = x/(PeMath.n(a,rf,lat)*n*System.Math.Cos(lat));
					}
					coord[i,0] = PeMath.delta(lon+lon0);
					coord[i,1] = lat;
					n_out++;
				}
			}
			return n_out;
		}

		/// <summary Function to compute constant values required for projection />
		/// <param name="sph"> set of spheroidal parameters associated with the ellipsoid </param>
		/// <param name="parm"> set of projection parameters specific to this transformation </param>
		/// <returns> an instance of PeConstants </returns>
		internal static PeConstants constants(double[] sph, double[] parm)
		{
			PeConstants out_ = new PeConstants();

			double a, rf;
			double latitude_of_origin;
			double ly0 = 0.0;
			double latitude_longitude_threshold;
			// Angles are in radians: a 5° small-domain band and a 0.1° margin. theta = 90° - 0.2°
			// is the largest allowed origin latitude.
			double small_domain = PeMacros.PE_DEG_TO_RAD(5.0), margin = PeMacros.PE_DEG_TO_RAD(0.1), theta, h_dash;

			double r;
			double[] dString = null;
			int[] iString = null;

			int iCount;
			int dCount;
			double lat_cross = 0.01;

			a = sph[0];rf = sph[1];

			iCount = 2;
			dCount = (PeMacros.PE_SPHERE(rf))?5:8;

			iString = new int[iCount];
			dString = new double[dCount];

			iString[0] = iCount;
			iString[1] = dCount;

			latitude_of_origin = parm[11];
			latitude_longitude_threshold = parm[15];

			theta = (PeDefs.PE_PI2 - 2.0 * margin);

			if(PeMacros.PE_SPHERE(rf))
			{
				r = 1.0+latitude_longitude_threshold/a;
				double st = System.Math.Tan(latitude_of_origin);
				double n0 = st/2.0;
				h_dash = (lat_cross-1)*a;

				dString[0] = r;
				dString[1] = st;
				dString[2] = n0;
				dString[3] = theta;
				dString[4] = h_dash;
			}
			else
			{
				r = 1.0+latitude_longitude_threshold/PeMath.n(a,rf,latitude_of_origin);
				double t = System.Math.Tan(latitude_of_origin);
				double st0 = System.Math.Sin(latitude_of_origin); double st2 = 1-rf*st0*st0;
				double n1 = t/2.0*st2*st2/(1-rf);
				ly0 = PeMath.m(a,rf,latitude_of_origin);
				st2 = a*(1.0-rf);
				double e_n = 3*rf*latitude_longitude_threshold/(2*st2);
				double ly1 = ly0 + latitude_longitude_threshold;

				double h_sub_l;
				double lat = PeMacros.PE_ABS(latitude_of_origin);
				double alt  = PeDefs.PE_PI2 - (small_domain + margin);
				// Near the poles the small-domain band is made narrower so that band plus margin
				// never goes past 90°.
				if(lat >= alt) {
					small_domain -= (lat-alt);
				}

				if (lat <= small_domain)
				{
					h_sub_l = (lat_cross-1)*PeMath.m(a,rf,lat/2.0);
				}
				else
				{
					h_sub_l = (lat_cross-1)* PeMath.m(a,rf,(lat-small_domain)/2);
				}
				double h_pane = (lat_cross-1)*PeMath.n(a,rf,latitude_of_origin);
				// The larger of the two values is kept; both are negative because lat_cross is
				// 0.01.
				h_dash = PeMacros.PE_MAX(h_sub_l,h_pane);
				dString[0] = r;
				dString[1] = t;
				dString[2] = n1;
				dString[3] = ly0;
				dString[4] = e_n;
				dString[5] = ly1;
				dString[6] = theta;
				dString[7] = h_dash;
			}

			out_.dvals = dString;
			out_.ivals = iString;

			return out_;
		}

		internal static PeProjListEntry vector = new PeProjListEntry(
			43064, "ESRI", "10.1.0", "IGAC_Plano_Cartesiano",
			new PeProjectionFunction(PePrjIGACPlanoCartesiano.forward),
			new PeProjectionFunction(PePrjIGACPlanoCartesiano.inverse),
			new PePCSConstFunction(PePrjIGACPlanoCartesiano.constants));
	}

}
