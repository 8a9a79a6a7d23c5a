/*
 * Converts each row of coord in place between longitude/latitude in radians and x/y for Goode's
 * homolosine. It uses a sinusoidal formula below a threshold latitude and a Mollweide-style
 * formula above it, with the auxiliary angle found by PeMath.zeroin through fun. parm[15] selects
 * no interruption (0) or one of two lobe layouts (1, 2), and each point gets a lobe offset t
 * chosen from its hemisphere and its longitude or x. The constants method builds the shared dconst
 * table of scales, threshold, offset and lobe boundaries. The forward and inverse methods build
 * that table themselves when dconst is null.
 */
using System;


namespace ESRI.ArcGIS.PE
{
	internal class PePrjGoodeHomolosine
	{

		internal static int forward (double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			PeConstants cons = null;
			double		a_circum, lon, lat, zyma, t, opi, cmax, x, y, cosl, tmp;
			int		i;
			double		F1, F2, F3, F4;

			double cut1 = 0, cut2 = 0, cut3 = 0, cut4 = 0, cut5 = 0, cut6 = 0,
			   cut7 = 0, cut8 = 0, cut9 = 0, cut10 = 0, cut11 = 0, cut12 = 0;

			double[] args = new double[1];

			//sph radius
			a_circum = sph[0];

			//this is the central meridian
			double lon_0 = parm[2];
			// Adding 0.001 protects the truncation from a stored value just below a whole number.
			// Anything outside 0..2 falls back to 0, as constants does, so the dconst layout
			// matches.
			int sinNegativeLobes = (int)(parm[15] + 0.001);
			if (sinNegativeLobes < 0 || sinNegativeLobes > 2)
				sinNegativeLobes = 0;

			// With no precomputed table, constants runs here, and its arrays replace the
			// parameters only for this call.
			if (dconst == null) {
			cons = constants(sph,  parm);
			if (cons == null)
				return 0;
			dconst = cons.getDvals();
			iconst = cons.getIvals();
			}



			F1 = dconst[0];
			F2 = dconst[1];
			opi = dconst[2];
			F4 = dconst[3];
			F3 = dconst[4];
			// The longitude boundaries in radians sit at dconst[6..17]. They exist only in the
			// 30-entry table built for lobe modes 1 and 2.
			if (sinNegativeLobes != 0) {
				 cut1 = dconst[6];
				 cut2 = dconst[7];
				 cut3 = dconst[8];
				 cut4 = dconst[9];
				 cut5 = dconst[10];
				 cut6 = dconst[11];
				 cut7 = dconst[12];
				 cut8 = dconst[13];
				 cut9 = dconst[14];
				 cut10 = dconst[15];
				 cut11 = dconst[16];
				 cut12 = dconst[17];
			}


			int cc=0;
			t = 0;

			for (i = 0; i < n_in; i++) {
				lat = coord[i, 1];
				lon = PeMath.delta (coord[i, 0] - lon_0);

				bool north = (lat >= 0);
				// F4 is thd, so the sinusoidal branch covers |lat| up to the threshold and the
				// Mollweide branch covers the rest.
				bool lowerThresh =  (PeMacros.PE_ABS(lat) <= F4);

				/* Stay away from poles */
				if (PeMacros.PE_ABS (lat) > Math.PI/2.0)
					lat = PeMacros.PE_SGN (Math.PI/2.0, lat);

				if (sinNegativeLobes == 0) {
					t = 0;

				} else  if (sinNegativeLobes==1) {
					// Example, mode 1: a northern point at lon −90° lies in [cut1, cut2) = [−180°,
					// −40°), so t = −100° and its lobe is centred on that meridian.
					if (north) {
						if (lon >= cut1 && lon < cut2)
							t = -100.0*opi;
						else if (lon >= cut3 && lon <= cut4)
							t = 30.0*opi;
					} else {
						if (lon >= cut5 && lon < cut6)
							t = -160.0*opi;
						else if (lon >= cut7 && lon < cut8)
							t =  -60.0*opi;
						else if (lon >= cut9 && lon < cut10)
							t =   20.0*opi;
						else if (lon >= cut11 && lon <= cut12)
							t =   140.0*opi;
					}
				} else if (sinNegativeLobes == 2) {
					if (north) {
						if (lon >= cut1 && lon < cut2)
							t = -140.0*opi;
						else if (lon >= cut3 && lon < cut4)
							t =  -10.0*opi;
						else if (lon >= cut5 && lon <= cut6)
							t =  130.0*opi;
					} else {
						if (lon >= cut7 && lon < cut8)
							t =  -110.0*opi;
						else if (lon >= cut9 && lon < cut10)
							t =   20.0*opi;
						else if (lon >= cut11 && lon <= cut12)
							t =   140.0*opi;
					}
				}
				// cmax shifts the lobe back out by a·t, so x = a·(lon − t)·cos(lat) + a·t.
				cmax = a_circum*t;
				if (lowerThresh) {
				x = a_circum*(lon - t)*Math.Cos(lat) + cmax;
				y = a_circum*lat;
				} else {
				// The ±F3 term moves the Mollweide y so that it meets the sinusoidal y = a·lat at
				// the threshold latitude.
				tmp = north ? -F3 : F3;
				args[0] = Math.PI*Math.Sin(PeMacros.PE_ABS(lat));

				// zeroin finds the auxiliary angle θ with 2θ + sin 2θ = π·sin|lat|, and the sign
				// of lat is restored afterwards.
				zyma = PeMath.zeroin (args, new PeMathFunc(fun));
				zyma = PeMacros.PE_SGN (zyma, lat);
				cosl = Math.Cos (zyma);
				x = F2*cosl*(lon - t) + cmax;
				y = F1 * Math.Sin (zyma) + tmp;
				}
				coord[i, 0] = x;
				coord[i, 1] = y;

				cc++;

			}

			return cc;
		}

		internal static int inverse (double[] sph, double[] parm, int n_in, double[,] coord,
			int[]iconst, double[]dconst)
		{
			PeConstants cons = null;
			double		a_circum, lon, lat, cmax, opi, y, x, z, theta2, theta, t, tmp;
			int		i;
			double		F1, F2, F3, F5;

			double cut1 = 0;
			double cut2 = 0;
			double cut3 = 0;
			double cut4 = 0;
			double cut5 = 0;
			double cut6 = 0;
			double cut7 = 0;
			double cut8 = 0;
			double cut9 = 0;
			double cut10 = 0;
			double cut11 = 0;
			double cut12 = 0;
			//this is the central meridian
			double lon_0 = parm[2];
			//sph radius
			a_circum = sph[0];

			int sinNegativeLobes = (int)(parm[15] + 0.001);
			if (sinNegativeLobes < 0 || sinNegativeLobes > 2)
				sinNegativeLobes = 0;

			 // Points with |x| beyond a·π are dropped. Values equal to the bound within PE_EQ are
			 // snapped to it, and the rest become NaN and are not counted, so the return value can
			 // be below n_in.
			 double AOVER2PI = a_circum * Math.PI; 

			 if (dconst == null) {
			cons = constants(sph,  parm);
			if (cons == null)
				return 0;
			dconst = cons.getDvals();
			iconst = cons.getIvals();
			 }



			// F2 is read from dconst[0], the same a·√2 as F1, and serves only as the |y| limit
			// below.
			F1 = dconst[0];
			F2 = dconst[0];
			opi = dconst[2];
			F3 = dconst[4];	
			// F5 is the projected y at the threshold latitude (a·thd), so lowerThresh splits
			// points by y the way forward splits them by latitude.
			F5 = dconst[5];	

			// The lobe tests use the x-space boundaries at dconst[18..29], each equal to a·cut,
			// because longitude is not yet known.
			if (sinNegativeLobes != 0) {
			cut1 = dconst[18];
			 cut2 = dconst[19] ; 
			 cut3 = dconst[20];
			 cut4 = dconst[21];
			 cut5 = dconst[22];
			 cut6 = dconst[23];
			 cut7 = dconst[24];
			 cut8 = dconst[25];
			 cut9 = dconst[26];
			 cut10 = dconst[27];
			 cut11 = dconst[28];
			 cut12 = dconst[29];
			}


			int f=0;
			t = 0;

			for (i = 0; i < n_in; i++) {
				x = coord[i, 0];
				y = coord[i, 1];

				bool north = (y >= 0);
				bool lowerThresh =  (PeMacros.PE_ABS(y) <= F5);

				if (PeMacros.PE_ABS(x) > AOVER2PI)
					{
					if (PeMacros.PE_EQ (PeMacros.PE_ABS (x), AOVER2PI)) 
								x = PeMacros.PE_SGN (AOVER2PI, x);
					else {
	  					coord[i, 1] = double.NaN;
	  					coord[i, 0] = double.NaN;
	  					continue;
					}

					}
				if (PeMacros.PE_ABS(y) > F2) 
					{
					if (PeMacros.PE_EQ (PeMacros.PE_ABS (y), F2)) 
								y = PeMacros.PE_SGN (F2, y);
					else {
	  					coord[i, 1] = double.NaN;
	  					coord[i, 0] = double.NaN;
	  					continue;
					}

					}

				/* determine t */
				if (sinNegativeLobes == 0) {
				   t = 0.0;
				} else if (sinNegativeLobes==1) {
					if (north) {              /* northern cuts */
						if (x >= cut1 && x < cut2)
							t = -100.0*opi;
						else if (x >= cut3 && x <= cut4) 
							t = 30.0*opi;
					    }
					else {                /* southern cuts */
						if (x >= cut5 && x < cut6)
							t = -160.0*opi;
						else if (x >= cut7 && x < cut8)
							t = -60.0*opi;
						else if (x >= cut9 && x < cut10)
							t = 20.0*opi;
						else if (x >= cut11 && x <= cut12)
							t = 140.0*opi;
					}
				} else if (sinNegativeLobes == 2) {
					  if (north) {              /* northern cuts */
						if (x >= cut1 && x < cut2)
							t = -140.0*opi;
						else if (x >= cut3 && x < cut4) 
							t =  -10.0*opi;
						else if (x >= cut5 && x <= cut6)
							t = 130.0*opi;
					    }
					else {                /* southern cuts */
						if (x >= cut7 && x < cut8)
							t = -110.0*opi;
						else if (x >= cut9 && x < cut10)
							t = 20.0*opi;
						else if (x >= cut11 && x <= cut12)
							t = 140.0*opi;
					}
				}
				cmax = a_circum*t;
				if (lowerThresh) {
				// Inverse sinusoidal: latitude is y/a, and the lobe offset is removed before
				// dividing by a·cos(lat).
				lat = y/a_circum;
				lon = (x - cmax)/(a_circum*Math.Cos(lat)) + t;
				}

				else {

				tmp = north ? -F3 : F3;
				// z is sin θ of the auxiliary angle. Clamping it to [−1, 1] keeps Asin defined
				// when rounding pushes z just past a limit.
				z = (y - tmp) / F1;
				z = PeMacros.PE_ABS(z) <= 1.0 ? z : z > 0 ? 1.0 : -1.0;
				theta2 = Math.Asin (z);

				theta = 2*theta2;
				// Latitude follows from sin φ = (2θ + sin 2θ)/π, the same relation fun solves in
				// forward.
				z = (theta + Math.Sin (theta))/Math.PI;
				z = PeMacros.PE_ABS(z) <= 1.0 ? z : z > 0 ? 1.0 : -1.0;
				lat = Math.Asin (z);
				// At θ = ±π/2, cos θ is zero and the x term cannot be divided, so the point takes
				// the lobe's central meridian t.
				if (PeMacros.PE_EQ (PeMacros.PE_ABS(theta2), Math.PI/2.0))
					lon = t;
				else lon = (Math.PI/2.0)*(x - cmax) /
					(F1 * Math.Cos (theta2)) + t;

				}
				coord[i, 1] = lat;
				// delta is applied after lon_0 is added back, just as forward applies it after
				// subtracting lon_0.
				coord[i, 0] = PeMath.delta (lon + lon_0);

				f++;

			}
			return f;


		}

		/// <summary>
		/// Fills dvals as: 0 F1 = a√2, 1 F2 = 2√2·a/π, 2 opi, 3 thd, 4 F3, 5 F5. Modes 1 and 2 add
		/// twelve longitude cuts at 6..17 and the same cuts times a at 18..29. ivals holds the two
		/// array lengths.
		/// </summary>
		internal static PeConstants constants ( double[] sph,double[] parm)
		{

			PeConstants constants = new PeConstants();
			double		a_circum;
			double		cut1 = 0, cut2 = 0, cut3 = 0, cut4 = 0, cut5 = 0, cut6 = 0,
					cut7 = 0, cut8 = 0, cut9 = 0, cut10 = 0, cut11 = 0, cut12 = 0;
			double		orig = 0, width = 0, nxwidth = 0, lwidth = 0, rorg = 0, rwidth = 0,
					rxwidth = 0, sorg = 0, swidth = 0, sxwidth = 0, torg = 0, twidth = 0;
			double[] args = new double[1];

			//sph radius
			a_circum = sph[0];

			int sinNegativeLobes = (int)(parm[15] + 0.001);
			if (sinNegativeLobes < 0 || sinNegativeLobes > 2)
				sinNegativeLobes = 0;

			int idim = 2;
			int ddim = sinNegativeLobes == 0 ? 6: 30;

			constants.ivals = new int[idim];
			constants.dvals = new double[ddim];
			constants.ivals[0] = idim;

			 constants.ivals[1] = ddim;

		/* Set up constants */
			double F1 = a_circum * Math.Sqrt(2.0);
			double F2 = a_circum*Math.Sqrt(2.0)/(Math.PI/2.0);
			double opi = Math.PI/180.0;
			// thd is the threshold latitude in radians, and theta2 is its auxiliary angle from the
			// same zeroin root that forward uses.
			double	thd = PeMacros.PE_DD (40.0, 44.0, 11.983883105076) * opi;
			args[0] = Math.PI*Math.Sin (PeMacros.PE_ABS (thd));
			double	theta2 = PeMath.zeroin(args, new PeMathFunc(fun));
			theta2 = PeMacros.PE_SGN (theta2, thd);
			double	y1 = F1*Math.Sin(theta2);
			double	y2 = a_circum*thd;
			// F3 is the gap between the Mollweide y and the sinusoidal y at thd, so F5 = y1 − F3
			// reduces to y2 = a·thd.
			double	F3 = y1 - y2;
			double	F5 = y1 - F3;

			// Adjacent cuts share a value, and the outer ones sit at ±180°, so each hemisphere's
			// ranges join end to end across the full longitude span.
			if (sinNegativeLobes == 1) {
		      cut1 = -180.0*opi;
		      cut2 = -40.0*opi;
		      cut3 = -40.0*opi;
		      cut4 = 180.0*opi;
		      cut5 = -180.0*opi;
		      cut6 = -100.0*opi;
		      cut7 = -100.0*opi;
		      cut8 = -20.0*opi;
		      cut9 = -20.0*opi;
		      cut10 = 80.0*opi;
		      cut11 = 80.0*opi;
		      cut12 = 180.0*opi;
	    	}
		    else if (sinNegativeLobes == 2) {
		      cut1 = -180.0*opi;
		      cut2 = -100.0*opi;
		      cut3 = -100.0*opi;
		      cut4 = 60.0*opi;
		      cut5 = 60.0*opi;
		      cut6 = 180.0*opi;
		      cut7 = -180.0*opi;
		      cut8 = -60.0*opi;
		      cut9 = -60.0*opi;
		      cut10 = 100.0*opi;
		      cut11 = 100.0*opi;
		      cut12 = 180.0*opi;
		    }
		    if (sinNegativeLobes != 0) {
		      orig = a_circum*cut1;
		      width = a_circum*cut2;
		      nxwidth = a_circum*cut3;
		      lwidth = a_circum*cut4;
		      rorg = a_circum*cut5;
		      rwidth = a_circum*cut6;
		      rxwidth = a_circum*cut7;
		      sorg = a_circum*cut8;
		      swidth = a_circum*cut9;
		      sxwidth = a_circum*cut10;
		      torg = a_circum*cut11;
		      twidth = a_circum*cut12;
		    }


			 constants.dvals[0] =F1;
			 constants.dvals[1] =F2;
			 constants.dvals[2] =opi;
			 constants.dvals[3] =thd;
			 constants.dvals[4] =F3;
			 constants.dvals[5] = F5;
			if (sinNegativeLobes != 0 ) {
			 constants.dvals[6] = cut1;
			 constants.dvals[7] = cut2;
			 constants.dvals[8] = cut3;
			 constants.dvals[9] = cut4;
			 constants.dvals[10] = cut5;
			 constants.dvals[11] = cut6;
			 constants.dvals[12] = cut7;
			  constants.dvals[13] = cut8;
			  constants.dvals[14] = cut9;
			constants.dvals[15] = cut10;
			 constants.dvals[16] = cut11;
			 constants.dvals[17] = cut12;
			 constants.dvals[18] = orig;
			 constants.dvals[19] = width;
			 constants.dvals[20] = nxwidth;
			 constants.dvals[21] = lwidth;
			 constants.dvals[22] = rorg;
			 constants.dvals[23] = rwidth;
			 constants.dvals[24] = rxwidth;
			 constants.dvals[25] = sorg;
			 constants.dvals[26] = swidth;
			 constants.dvals[27] = sxwidth;
			 constants.dvals[28] = torg;
			 constants.dvals[29] = twidth;
			}
		   return constants;
		}

		/* These functions are used only in the ZEROIN algorithm */
		static double fun(double x, double[] args)
		{
			  // The result is zero where 2x + sin 2x equals args[0], which callers set to
			  // π·sin|lat|.
			  return 2.0 * x + Math.Sin (2.0 * x) - args[0];
		}


		


		public PePrjGoodeHomolosine() 
		{
		}

		/// <summary>
		/// Registers forward, inverse and constants under Goode_Homolosine, so callers can
		/// precompute dconst once and pass it to both directions.
		/// </summary>
		internal static PeProjListEntry vector = 
			new PeProjListEntry(43059, "ESRI","10.1.0", "Goode_Homolosine",
				new PeProjectionFunction(forward),
				new PeProjectionFunction(inverse),
				new PePCSConstFunction(constants));

	}

}
