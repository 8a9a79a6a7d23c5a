using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Projection: Local
	/// </summary>
	internal class PePrjLocal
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
			double a, rf, lon, lat;
			double false_east;
			double row1_, row2_;
			double out_x, out_y;
			double lon0;
			double cos_a, sin_a, cos_f, sin_f;
			double x0, y0, z0, xx, xy, xz;
			int n_out;
			int i;
			PeDouble x = new PeDouble(), y = new PeDouble(), z = new PeDouble();

			// sph holds the semi-major axis at index 0; index 1 is passed as rf and tested with
			// PE_SPHERE, so it acts as the flattening term and not a reciprocal.
			a = sph[0];rf = sph[1];

			lon0 = parm[10];
			false_east = parm[5];
			// With no precomputed constants, they are built here for this call only; a null result
			// makes the whole batch report 0 points.
			if(dconst == null)
			{
				consts = constants(sph, parm);
				if (consts==null) return 0;
				dconst = consts.getDvals();
				iconst = consts.getIvals();
			}

			// Slots 0 to 3 hold cos/sin of parm[11] and cos/sin of parm[7], stored under the names
			// cos_a, sin_a, cos_f and sin_f.
			cos_a = dconst[0];sin_a = dconst[1];
			cos_f = dconst[2];sin_f = dconst[3];
			// Cartesian position of the origin at latitude parm[11], longitude 0 and height 0,
			// which becomes the new 3D origin.
			x0 = dconst[4]; y0 = dconst[5];z0 = dconst[6];

			n_out = 0;
			for (i=0; i<n_in; i++)
			{
				// The longitude is taken relative to the central meridian so the origin lies at
				// longitude 0, as it does in constants().
				lon = PeMath.delta(coord[i,0]-lon0);
				lat = coord[i,1];

				// Every point is projected at height 0, so any height the caller has does not
				// reach the output.
				PeMath.curv_to_cart(a,rf,lat,lon,0.0,x,y,z);
				xx = x.val;xy = y.val;xz = z.val;
				/* translate */
				xx -= x0;xy -= y0;xz -= z0;
				/* rotate */
				row1_ = xy;
				row2_ = -sin_a*xx + cos_a*xz;
				// Turn the plane by parm[7], then scale by parm[5]. The scale read as false_east
				// divides the values again in inverse, so it must stay nonzero.
				out_x = cos_f*row1_ - sin_f*row2_;
				out_y = sin_f*row1_ + cos_f*row2_;
				coord[i,0] = out_x*false_east;
				coord[i,1] = out_y*false_east;

				n_out++;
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
			double a, rf, lon, lat;
			double false_east, false_north;
			double xx,xy,xz;
			double row1_, row2_;
			double out_x, out_y;
			double lon0, zabs;
			double cos_a, sin_a, cos_f, sin_f;
			// These seed values are only replaced on an ellipsoid; the sphere branch never reads
			// them.
			double lat0=0, r2=0, r4=0;
			double x0, y0, z0;
			double a0=0, t2=0, t4=0, dz;
			double lim, dy, eta, rmax, rdist, step;
			double prev_lat, prev_lon, prev_z, lower;
			int iter;
			PeDouble x = new PeDouble(), y = new PeDouble(), z = new PeDouble();


			int n_out;
			int i;
			a = sph[0];rf = sph[1];

			lon0 = parm[10];false_north= parm[11];
			false_east = parm[5];

			if(dconst == null)
			{
				consts = constants(sph, parm);
				if (consts==null) return 0;
				dconst = consts.getDvals();
				iconst = consts.getIvals();
			}

			cos_a = dconst[0];sin_a = dconst[1];cos_f = dconst[2];
			sin_f = dconst[3];x0 = dconst[4];y0 = dconst[5];z0 = dconst[6];

			// The constants array has 13 entries only on an ellipsoid; on a sphere it has 7, so
			// slots 7 to 12 must not be read there.
			if(!PeMacros.PE_SPHERE(rf))
			{
				a0 = dconst[7];t2 = dconst[8];t4 = dconst[9];
				lat0 = dconst[10];r2 = dconst[11];r4 = dconst[12];
			}

			n_out = 0;
			for (i=0; i<n_in; i++)
			{

				/* de-scale */
				xx = coord[i,0]/false_east;
				xy = coord[i,1]/false_east;

				// Undo the plane rotation by parm[7] with the transpose of the forward matrix.
				row1_ = cos_f*xx + sin_f*xy;
				row2_ = -sin_f*xx + cos_f*xy;
				zabs = PeMath2.zabs(row1_,row2_);
				// A point at the plane origin maps back to latitude parm[11] and the central
				// meridian without any further solving.
				if (PeMacros.PE_EQ(zabs,0.0))
				{
					lat = false_north;
					lon = 0.0;
					coord[i,1] = lat; coord[i,0] = PeMath.delta(lon+lon0);
					n_out++;
				}
				else
				{
					if (PeMacros.PE_SPHERE(rf))
					{
						// Farther than a from the origin lies off the sphere, so the point is
						// returned as NaN and left out of the count.
						if (zabs > a) {coord[i,1]=double.NaN; coord[i,0]=double.NaN; continue;}
						// dz is the drop below the tangent plane for a chord of length zabs. For
						// example, zabs = a/2 gives dz = a(cos 30° - 1) ≈ -0.134a.
						dz = a*(System.Math.Cos(System.Math.Asin(zabs/a))-1.0);
						out_x = cos_a*dz - sin_a*row2_ + x0;
						out_y = row1_ + y0;
						xz = sin_a*dz + cos_a*row2_ + z0;

						PeMath.cart_to_curv(a,rf,out_x,out_y,xz,x,y,z);
						lat = x.val;lon = y.val;xz = z.val;

					}
					else
					{
						lim = t4+(row2_-a0)*t2;
						dy = row2_-lat0;

						// The ellipse limit in this direction is found from its parametric angle.
						// Points past it by more than 1e-9 are rejected as off the surface.
						eta = pe_phig_to_eta(r4,System.Math.Atan2(dy,row1_));
						rmax = PeMath2.zabs(a*System.Math.Cos(eta),r2*System.Math.Sin(eta));
						rdist = PeMath2.zabs(row1_,dy);
						if ((rdist > rmax) && ((rdist - rmax) >= 1.0e-9))
						{coord[i,1]=double.NaN; coord[i,0]=double.NaN; continue;}
						// First guess: put the point on the tangent plane with depth 0 and let
						// cart_to_curv give a starting lat/lon.
						out_x = -sin_a*row2_ + x0;
						out_y = row1_ + y0;
						xz = cos_a*row2_ + z0;
						PeMath.cart_to_curv(a,rf,out_x,out_y,xz,x,y,z);
						lat = x.val;lon = y.val;xz = z.val;

			/* above gets a first guess.  This is the itterative part -- both the */
			/* z axis and the longitude converge on the cartesion 3rd		      */
			/* coordinate.  We try to chase down on this coordinate.			  */
						prev_lon = lon;prev_lat = lat;prev_z = xz;lower = 0.0;
						// Bisection on the depth dz inside [-lim, 0]. The sign of the height that
						// comes back says whether dz is too shallow or too deep.
						dz=-xz;
						for (iter=0; iter<1000; iter++)
						{
							out_x = cos_a*dz -sin_a*row2_ + x0;
							out_y = row1_+y0;
							xz = sin_a*dz + cos_a*row2_+z0;

							PeMath.cart_to_curv(a,rf,out_x,out_y,xz,x,y,z);
							lat=(x.val);lon=(y.val);xz = (z.val);
							// Converged once latitude, longitude and height all stop changing
							// within PE_EQ.
							if (PeMacros.PE_EQ(lon, prev_lon) && PeMacros.PE_EQ(lat, prev_lat) && PeMacros.PE_EQ(xz, prev_z))
								break;		/* if nothing's changed, we're done */
							if ((xz > 0.0) && (dz > -lim))
							{lower = dz;step = (-lim-dz)/2.0;dz+=step;}
							else if ((xz < 0.0) && (dz > -lim))
							{lim=-dz;step = (-lim-lower)/2.0;dz-=step;}
							else if (dz < -lim)
								{iter=9999; break;} /* ouch! */
							prev_lon = lon; prev_lat = lat; prev_z = xz;
						}
						// This covers both running past 1000 iterations and the forced 9999 exit.
						// Either way the point becomes NaN and is not counted.
						if (iter >= 1000)
						{coord[i,0]=double.NaN; coord[i,1]=double.NaN; continue;}
					}

					coord[i,1]=lat; coord[i,0]=PeMath.delta(lon+lon0);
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
			double lat0, azimuth;
			PeDouble x = new PeDouble(), y = new PeDouble(), z = new PeDouble();

			double dx,  dy,  dz;
			double[] dString = null;
			int[] iString = null;

			int iCount;
			int dCount;

			a = sph[0]; rf = sph[1];

			iCount = 2;
			// 7 values are stored for a sphere and 13 for an ellipsoid. forward and inverse pick
			// their slots by the same PE_SPHERE test, so the sizes must stay in step.
			dCount = PeMacros.PE_SPHERE(rf)?7:13;

			iString = new int[iCount];
			dString = new double[dCount];

			if(iString == null || dString == null) return null;
			iString[0] = iCount;
			iString[1] = dCount;

			lat0 = parm[11];
			azimuth = parm[7];

			double a1 = System.Math.Cos(lat0);
			double a2 = System.Math.Sin(lat0);
			double a3 = System.Math.Cos(azimuth);
			double a4 = System.Math.Sin(azimuth);

			PeMath.curv_to_cart(a,rf,lat0,0.0,0.0,x,y,z);

			dx = x.val; dy = y.val; dz = z.val;

			// The trailing labels give the names the values take in forward/inverse. Slot 0 is
			// actually cos of the origin latitude and slot 2 is cos of the azimuth.
			dString[0] = a1; //cos_a
			dString[1] = a2; //sin_a
			dString[2] = a3; //cos_f
			dString[3] = a4; //sin_f
			dString[4] = dx;
			dString[5] = dy;
			dString[6] = dz;
			if(!PeMacros.PE_SPHERE(rf))
			{
				// Compute geographic lat0
				double lat0_dash, row1_, row2_, a0, t2, t4, zabs, lat1, lo;

				lat0_dash = PeMath.phig_to_phi(rf,lat0);
				PeMath.curv_to_cart(a,rf,lat0_dash,0.0,0.0,x,y,z);
				row1_ = x.val;
				lat1 = z.val;
				t2 = -a2*(row1_-dx) +a1*(lat1-dz);

				lat0_dash = PeMath.phi_to_phig(rf,lat0);	// geog -> lat0_dash
				zabs = PeMath.phi_to_eta(rf,lat0);
				dx = PeMath2.zabs(a*System.Math.Cos(zabs),a*System.Math.Sqrt(1- rf)*System.Math.Sin(zabs));
				lat1 = ((PeDefs.PE_PI2 - PeMacros.PE_ABS(lat0))* PeMacros.PE_SGN(1.0,lat0));
				zabs = PeMath.phi_to_eta(rf,lat1);
				dy = PeMath2.zabs(a*System.Math.Cos(zabs),a*System.Math.Sqrt(1-rf)*System.Math.Sin(zabs));
				dz = PeMacros.PE_ABS(lat0) + PeMath.phi_to_phig(rf,PeMacros.PE_ABS(lat1));
				a0 = System.Math.Sin(dz)*dy;
				t4 = 1-(a0*a0)/(a*a);
				row1_ = dx*System.Math.Cos(PeMacros.PE_ABS(lat0-lat0_dash));
				if ((PeMacros.PE_ZERO(lat0) || (PeMacros.PE_EQ(PeMacros.PE_ABS(lat0),PeDefs.PE_PI2))))
				{
					row2_ = row1_;lo = row1_;
				}
				else
				{
					lat1 = dy*System.Math.Sin(PeDefs.PE_PI2-dz);
					if ( lat0 > 0.0 )
					{
						row2_ = row1_ + lat1;lo = row1_-lat1;
					}
					else
					{
						row2_ = row1_ - lat1;lo = row1_+lat1;
					}
				}
				dz = t2 - a0;
				dx = (row2_-lo)/(a0*2.0);

				// The trailing labels do not match the local names. inverse reads slots 7 to 12 in
				// the order a0, t2, t4, lat0, r2, r4, so this order must be kept.
				dString[7] = dz;   // a0
				dString[8] = dx;   // t2
				dString[9] = lo;   // t4
				dString[10] = t2; // lat0
				dString[11] = a0;  // r2
				dString[12] = t4;  // r4
			}

			out_.dvals = dString;
			out_.ivals = iString;

			return out_;
		}

		/// <summary helper function used by inverse projection />
		/// <param name="e2"> eccentricity squared of the ellipse </param>
		/// <param name="phig"> geographic latitude of the point </param>
		internal static double pe_phig_to_eta(double e2, double phig)
		{
			// Converts latitude to a parametric angle: tan(eta) = tan(phig)/sqrt(1-e2). When e2 =
			// 0 it returns phig unchanged.
			double eta = System.Math.Atan2(System.Math.Sin(phig), System.Math.Cos(phig)*System.Math.Sqrt(1.0-e2));

			return eta;
		}


		internal static PeProjListEntry vector = new PeProjListEntry(
			43058, "ESRI", "10.1.0", "Local",
			new PeProjectionFunction(PePrjLocal.forward),
			new PeProjectionFunction(PePrjLocal.inverse),
			new PePCSConstFunction(PePrjLocal.constants));
	}

}
