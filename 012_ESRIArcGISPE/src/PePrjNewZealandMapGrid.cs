/*
 * Series projection on a sphere of radius sph[0], with reference longitude parm[2] and reference
 * latitude parm[6]. The forward pass runs the scaled latitude difference through a real power
 * series. It pairs the result with the longitude offset as a complex number and evaluates a
 * complex polynomial. The inverse starts from a second complex polynomial, refines the result with
 * two Newton steps against the forward polynomial, and maps the real part back through another
 * real series. Results are written in place, with the imaginary part in column 0 and the real part
 * in column 1, and every row is counted.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	internal class PePrjNewZealandMapGrid
	{
		internal static PeProjListEntry vector = new PeProjListEntry(43040, "ESRI", "10.1.0", "New_Zealand_Map_Grid", new PeProjectionFunction(PePrjNewZealandMapGrid.forward), new PeProjectionFunction(PePrjNewZealandMapGrid.inverse), null);

		internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			/* Variables */
			double rad_ref, lon_ref, lat_ref;
			PeDComplex N = new PeDComplex(), Ypsilon = new PeDComplex(), Sum = new PeDComplex();
			int i, j;
			double Y_const;
			int count = 0;
			double[] B_re = new double[] {0.6399175073,
			                              -0.1358797613,
			                              0.063294409,
			                              -0.02526853,
			                              0.0117879,
			                              -0.0055161,
			                              0.0026906,
			                              -0.001333,
			                              0.00067,
			                              -0.00034
			                             };
			PeDComplex[] B_im = new PeDComplex[] {new PeDComplex(0.7557853228, 0),
			                                      new PeDComplex(0.249204646, .003371507),
			                                      new PeDComplex(-0.001541739, .04105856),
			                                      new PeDComplex(-0.10162907, .01727609),
			                                      new PeDComplex(-0.26623489, -0.36249218),
			                                      new PeDComplex(-0.6870983, -1.1651967)
			                                     };
			/* End declarations */


			rad_ref = sph[0];
			lon_ref = parm[2];
			lat_ref = parm[6];
			Y_const = 2.0626480624709638;
			for (i = 0; i < n_in; i++)
			{
				double lat, Theta, Y_ist, Y_nord, X_nord;

				lat = coord[i, 1];
				Theta = PeMath.delta(coord[i, 0] - lon_ref);
				// This scales the latitude difference. The inverse's factor var times Y_const is
				// about 1, so the two scalings cancel.
				Y_ist = (lat - lat_ref) * Y_const;
				double loSum;
				loSum = 0;
				for (j = 0; j < 10; ++j)
				{
					int jplus1;
					jplus1 = j + 1;
					// This is a ten-term real series, the sum of B_re[j]·Y_ist^(j+1).
					loSum = loSum + B_re[j] * Math.Pow(Y_ist, jplus1);
				}
				Ypsilon.real = loSum;
				Ypsilon.imag = Theta;
				Sum.real = Sum.imag = 0.0;
				// Sum = Σ B_im[j]·Ypsilon^(j+1) for j = 0..5. The inner loop multiplies j + 1
				// times, starting from N = 1.
				for (j = 0; j < 6; ++j)
				{
					N.real = 1.0;
					N.imag = 0.0;
					for (int jj = 0; jj <= j; ++jj)
					{
						N = PeMath2.dcomp_mult(N, Ypsilon);
					}
					N = PeMath2.dcomp_mult(B_im[j], N);
					Sum = PeMath2.dcomp_add(Sum, N);
				}
				// The real part, scaled by the radius, goes to column 1 and the imaginary part to
				// column 0. The inverse reads them back with the same pairing.
				Y_nord = Sum.imag * rad_ref;
				X_nord = Sum.real * rad_ref;
				coord[i, 0] = Y_nord;
				coord[i, 1] = X_nord;
				count++;
			}

			return (count);
		}

		internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
		{
			/* Variables */
			double rad_ref, lon_ref, lat_ref;
			PeDComplex N = new PeDComplex(), D = new PeDComplex(), Nsum = new PeDComplex(), Dsum = new PeDComplex(), ZZZ = new PeDComplex();
			int i, j, k, iter;
			double var;
			int count = 0;
			double[] C_re = new double[] {1.5627014243,
			                              0.5185406398,
			                              -0.03333098,
			                              -0.1052906,
			                              -0.0368594,
			                              0.007317,
			                              0.0122,
			                              0.00394,
			                              -0.0013
			                             };
			PeDComplex[] B_im = new PeDComplex[] {new PeDComplex(0.7557853228, 0),
			                                      new PeDComplex(0.249204646, .003371507),
			                                      new PeDComplex(-0.001541739, .04105856),
			                                      new PeDComplex(-0.10162907, .01727609),
			                                      new PeDComplex(-0.26623489, -0.36249218),
			                                      new PeDComplex(-0.6870983, -1.1651967)
			                                     };
			PeDComplex[] B1_im = new PeDComplex[] {new PeDComplex(1.3231270439, 0),
			                                       new PeDComplex(-0.577245789, -0.007809598),
			                                       new PeDComplex(0.508307513, -0.112208952),
			                                       new PeDComplex(-0.15094762, .18200602),
			                                       new PeDComplex(1.01418179, 1.64497696),
			                                       new PeDComplex(1.9660549, 2.5127645)
			                                      };
			/* End declarations */
			rad_ref = sph[0];
			lat_ref = parm[6];
			lon_ref = parm[2];
			var = 0.48481368110953593;
			count = 0;
			for (k = 0; k < n_in; ++k)
			{
				double X_est, Y_est, Y_ist, X_ist, Ypsilon;
				double loSum;
				X_est = coord[k, 0];
				Y_est = coord[k, 1];
				// ZZZ is the input divided by the radius, with column 1 as the real part and
				// column 0 as the imaginary part, matching the forward output.
				double Y_nord = Y_est / rad_ref;
				double X_nord = X_est / rad_ref;
				ZZZ.real = Y_nord;
				ZZZ.imag = X_nord;
				D.real = 0.0;
				D.imag = 0.0;
				// The first estimate is D = Σ B1_im[j]·ZZZ^(j+1), an approximate inverse of the
				// forward polynomial.
				for (j = 0; j < 6; ++j)
				{
					N.real = 1.0;
					N.imag = 0.0;
					for (i = 0; i <= j; ++i)
					{
						N = PeMath2.dcomp_mult(N, ZZZ);
					}
					N = PeMath2.dcomp_mult(B1_im[j], N);
					D = PeMath2.dcomp_add(D, N);
				}
				// Each pass is a Newton step for f(D) = Σ B_im[j]·D^(j+1) − ZZZ. D becomes (ZZZ +
				// Σ j·B_im[j]·D^(j+1)) / Σ (j+1)·B_im[j]·D^j. The j = 0 term of the numerator is
				// zero, which is why that loop starts at 1.
				for (iter = 0; iter < 2; ++iter)
				{
					Nsum.real = 0.0;
					Nsum.imag = 0.0;
					for (j = 1; j < 6; ++j)
					{
						N.real = D.real;
						N.imag = D.imag;
						// N starts at D and is multiplied j more times, giving D^(j+1).
						for (i = 1; i <= j; ++i)
						{
							N = PeMath2.dcomp_mult(N, D);
						}
						N = PeMath2.dcomp_mult(B_im[j], N);
						N.real = N.real * j;
						N.imag = N.imag * j;
						Nsum = PeMath2.dcomp_add(Nsum, N);
					}
					Nsum = PeMath2.dcomp_add(ZZZ, Nsum);
					Dsum.real = 0.0;
					Dsum.imag = 0.0;
					for (j = 0; j < 6; ++j)
					{
						N.real = 1.0;
						N.imag = 0.0;
						// N starts at 1 and is multiplied j times, giving D^j for the derivative
						// sum.
						for (i = 1; i <= j; ++i)
						{
							N = PeMath2.dcomp_mult(N, D);
						}
						N = PeMath2.dcomp_mult(B_im[j], N);
						double aaa = (double)j + 1.0;
						N.real = N.real * aaa;
						N.imag = N.imag * aaa;
						Dsum = PeMath2.dcomp_add(Dsum, N);
					}
					D = PeMath2.dcomp_div(Nsum, Dsum);
				}

				// The real part runs through the nine-term series C_re, then is scaled by var and
				// offset by lat_ref to give latitude. The imaginary part is already the longitude
				// offset.
				Ypsilon = D.real;
				loSum = 0;
				for (j = 0; j < 9; ++j)
				{
					int jplus1;
					jplus1 = j + 1;
					loSum = loSum + C_re[j] * Math.Pow(Ypsilon, jplus1);
				}
				Y_ist = loSum * var + lat_ref;
				X_ist = D.imag;
				coord[k, 1] = Y_ist;
				coord[k, 0] = PeMath.delta(X_ist + lon_ref);
				count++;
			}

			return (count);
		}
	}
}
