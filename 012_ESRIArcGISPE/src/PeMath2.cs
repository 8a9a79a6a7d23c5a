/*
 * Provides numeric helpers for geometry: symmetric elliptic integrals (rf, rd, rc, rj) computed by
 * argument duplication, complete and incomplete elliptic integrals of the first, second and third
 * kinds built on them, and Jacobi sn, cn and dn computed from an arithmetic-geometric-mean
 * sequence filled by agm. amplitude and the incomplete integrals handle angles beyond a quarter
 * turn by folding them back and adding or subtracting multiples of the complete integral, so they
 * call ellint1, ellint2 or ellint3 before the symmetric forms. Complex arithmetic appears twice:
 * z-prefixed methods return results through one-element re and im arrays, and dcomp_ methods
 * return PeDComplex values. Plane, vector and bounding-box helpers work on plain arrays, and no
 * state is shared between calls.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	class PeMath2
	{
		/// <summary>
		/// The PE_NORMAL_DIR_ values are meant for the normal_direction argument of
		/// plane_equation_coefficients, where zero keeps the cross-product orientation and only the
		/// sign of any other value is used.
		/// </summary>
		internal const int PE_NORMAL_DIR_AWAY_FROM_ORIGIN = 1;

		internal const int PE_NORMAL_DIR_RIGHT_HAND_RULE = 0;

		internal const int PE_NORMAL_DIR_TOWARD_ORIGIN = -1;

		/// <summary>
		/// Fills a, b and c from index 1 with the arithmetic mean, the geometric mean and the
		/// half-difference of the previous pair; callers set index 0 first. Returns the first index
		/// whose |c| is under the fixed threshold, or n − 1 if none is, so the result is at least 1
		/// when n &gt; 1, and entries past it are left untouched. Example: a0 = 1, b0 = √0.5 ≈
		/// 0.7071 gives a1 ≈ 0.8536, b1 ≈ 0.8409, c1 ≈ 0.1464.
		/// </summary>
		internal static int agm(double[] a, double[] b, double[] c, int n)
		{
			for (int i = 1; i < n; i++)
			{
				// a[i] and b[i] both come from step i − 1, so c[i] is half the previous gap rather
				// than the new one.
				a[i] = (a[i - 1] + b[i - 1]) / 2.0;
				b[i] = System.Math.Sqrt(a[i - 1] * b[i - 1]);
				c[i] = (a[i - 1] - b[i - 1]) / 2.0;
				if (PeMacros.PE_ABS(c[i]) < 3.552713678800501E-15)
				{
					return i;
				}
			}
			return n - 1;
		}
		/// <summary>
		/// Computes the symmetric integral R_F(x, y, z) by duplication. Each pass replaces every
		/// argument t by (t + λ)/4 with λ = √x√y + √x√z + √y√z, which shrinks their spread, until
		/// all three relative deviations from the mean fall under 1e-4. A series in the deviations
		/// then corrects 1/√mean. The mean is a divisor, so the arguments should be non-negative
		/// with at most one zero. Example: rf(1, 1, 1) stops on the first test with zero deviations
		/// and returns 1.
		/// </summary>
		internal static double rf(double x, double y, double z)
		{
			double tolerance = 0.0001;
			double c1 = 1.0 / 24.0;
			double c2 = 0.06818181818181818;
			double c3 = 1.0 / 14.0;
			double xt = x;
			double yt = y;
			double zt = z;
			double mean;
			double dx;
			double dy;
			double dz;
			while (true)
			{
				mean = (xt + yt + zt) / 3.0;
				// 2 − (mean + xt)/mean equals (mean − xt)/mean, the relative deviation of xt from
				// the mean.
				dx = 2.0 - (mean + xt) / mean;
				dy = 2.0 - (mean + yt) / mean;
				dz = 2.0 - (mean + zt) / mean;
				if (PeMacros.PE_ABS(dx) < tolerance && PeMacros.PE_ABS(dy) < tolerance && PeMacros.PE_ABS(dz) < tolerance)
				{
					break;
				}
				double sqrtX = System.Math.Sqrt(xt);
				double sqrtY = System.Math.Sqrt(yt);
				double sqrtZ = System.Math.Sqrt(zt);
				double lambda = sqrtX * (sqrtY + sqrtZ) + sqrtY * sqrtZ;
				xt = (xt + lambda) * 0.25;
				yt = (yt + lambda) * 0.25;
				zt = (zt + lambda) * 0.25;
			}
			// The deviations sum to zero because mean is their average, so dx·dy − dz² equals the
			// full second symmetric sum dx·dy + dy·dz + dz·dx that the series needs.
			double e2 = dx * dy - dz * dz;
			double e3 = dx * dy * dz;
			double result = 1.0 + (c1 * e2 - 0.1 - c2 * e3) * e2 + c3 * e3;
			return result / System.Math.Sqrt(mean);
		}
		/// <summary>
		/// Computes R_D(x, y, z) by the same duplication, with z weighted three times in the mean
		/// (x + y + 3z)/5. Each pass adds factor/(√z(z + λ)) to sum before shrinking the arguments,
		/// and factor falls by four each pass; the result is 3·sum plus factor times a series over
		/// mean^(3/2). √z is a divisor, so z must be positive. Example: rd(1, 1, 1) breaks at once
		/// with sum 0 and factor 1, returning 1.
		/// </summary>
		internal static double rd(double x, double y, double z)
		{
			double tolerance = 0.0001;
			double c1 = 0.21428571428571427;
			double c2 = 0.16666666666666666;
			double c3 = 0.4090909090909091;
			double c4 = 0.11538461538461539;
			double xt = x;
			double yt = y;
			double zt = z;
			double sum = 0.0;
			double factor = 1.0;
			double mean;
			double dx;
			double dy;
			double dz;
			while (true)
			{
				mean = (xt + yt + 3.0 * zt) * 0.2;
				dx = (mean - xt) / mean;
				dy = (mean - yt) / mean;
				dz = (mean - zt) / mean;
				if (PeMacros.PE_ABS(dx) < tolerance && PeMacros.PE_ABS(dy) < tolerance && PeMacros.PE_ABS(dz) < tolerance)
				{
					break;
				}
				double sqrtX = System.Math.Sqrt(xt);
				double sqrtY = System.Math.Sqrt(yt);
				double sqrtZ = System.Math.Sqrt(zt);
				double lambda = sqrtX * (sqrtY + sqrtZ) + sqrtY * sqrtZ;
				// The term uses this pass's zt and λ, so it must be added before xt, yt and zt are
				// updated below.
				sum += factor / (sqrtZ * (zt + lambda));
				factor *= 0.25;
				xt = (xt + lambda) * 0.25;
				yt = (yt + lambda) * 0.25;
				zt = (zt + lambda) * 0.25;
			}
			// Because dx + dy + 3dz is zero under the weighted mean, the series needs only dx·dy
			// and dz², combined here into ec, ed and ee.
			double ea = dx * dy;
			double eb = dz * dz;
			double ec = ea - eb;
			double ed = ea - 6.0 * eb;
			double ee = ed + ec + ec;
			double s1 = ed * (-c1 + 0.25 * c3 * ed - 1.5 * c4 * dz * ee);
			double s2 = dz * (c2 * ee + dz * (-c3 * ec + dz * c4 * ea));
			return 3.0 * sum + factor * (1.0 + s1 + s2) / (mean * System.Math.Sqrt(mean));
		}
		/// <summary>
		/// Computes R_C(x, y), the case of R_F with two equal arguments, by the same duplication
		/// with mean (x + 2y)/3 and a tighter tolerance of 5e-5. Only the deviation of y is tested,
		/// since x's deviation is −2 times it. Example: rc(1, 1) has s = 0 at once and returns 1.
		/// </summary>
		internal static double rc(double x, double y)
		{
			double c1 = 1.0 / 7.0;
			double c2 = 0.4090909090909091;
			double tolerance = 5E-05;
			double xt = x;
			double yt = y;
			double mean;
			double s;
			while (true)
			{
				mean = (xt + yt + yt) / 3.0;
				s = (yt + mean) / mean - 2.0;
				if (PeMacros.PE_ABS(s) < tolerance)
				{
					break;
				}
				// λ = 2√x√y + y is the R_F λ with z set equal to y.
				double lambda = 2.0 * System.Math.Sqrt(xt) * System.Math.Sqrt(yt) + yt;
				xt = (xt + lambda) * 0.25;
				yt = (yt + lambda) * 0.25;
			}
			double series = s * s * (0.3 + s * (c1 + s * (0.375 + s * c2)));
			double result = (1.0 + series) / System.Math.Sqrt(mean);
			return result;
		}
		/// <summary>
		/// Computes R_J(x, y, z, p) by duplication with p weighted twice in the mean (x + y + z +
		/// 2p)/5. Each pass adds factor·rc(α, β) with α = (p(√x + √y + √z) + √x√y√z)² and β = p(p +
		/// λ)², then shrinks all four arguments. The stop test checks the deviations of x, y and z;
		/// dp enters the final series. Example: rj(1, 1, 1, 1) breaks at once with sum 0, and s1 =
		/// 1, s2 = s3 = 0 give 1.
		/// </summary>
		internal static double rj(double x, double y, double z, double p)
		{
			double c1 = 0.21428571428571427;
			double c2 = 1.0 / 3.0;
			double c3 = 0.13636363636363635;
			double c4 = 0.11538461538461539;
			double tolerance = 0.0001;
			double xt = x;
			double yt = y;
			double zt = z;
			double pt = p;
			double sum = 0.0;
			double factor = 1.0;
			double mean;
			double dx;
			double dy;
			double dz;
			double dp;
			while (true)
			{
				mean = (xt + yt + zt + pt + pt) * 0.2;
				dx = (mean - xt) / mean;
				dy = (mean - yt) / mean;
				dz = (mean - zt) / mean;
				dp = (mean - pt) / mean;
				if (PeMacros.PE_ABS(dx) < tolerance && PeMacros.PE_ABS(dy) < tolerance && PeMacros.PE_ABS(dz) < tolerance)
				{
					break;
				}
				double sqrtX = System.Math.Sqrt(xt);
				double sqrtY = System.Math.Sqrt(yt);
				double sqrtZ = System.Math.Sqrt(zt);
				double lambda = sqrtX * (sqrtY + sqrtZ) + sqrtY * sqrtZ;
				double alpha = pt * (sqrtX + sqrtY + sqrtZ) + sqrtX * sqrtY * sqrtZ;
				alpha *= alpha;
				double beta = pt * (pt + lambda) * (pt + lambda);
				// α and β come from this pass's values, so the term is added before the arguments
				// shrink, and factor then falls by four as in rd.
				sum += factor * PeMath2.rc(alpha, beta);
				factor *= 0.25;
				xt = (xt + lambda) * 0.25;
				yt = (yt + lambda) * 0.25;
				zt = (zt + lambda) * 0.25;
				pt = (pt + lambda) * 0.25;
			}
			double ea = dx * (dy + dz) + dy * dz;
			double eb = dx * dy * dz;
			double ec = dp * dp;
			double ed = ea - 3.0 * ec;
			double ee = eb + 2.0 * dp * (ea - ec);
			double s1 = 1.0 + ed * (-c1 + 0.75 * c3 * ed - 1.5 * c4 * ee);
			double s2 = eb * (0.5 * c2 + dp * (-c3 - c3 + dp * c4));
			double s3 = dp * ea * (c2 - dp * c3) - c2 * dp * ec;
			double result = 3.0 * sum + factor * (s1 + s2 + s3) / (mean * System.Math.Sqrt(mean));
			return result;
		}
		/// <summary>
		/// Cosine of the angle returned by PeMath.delta, taken as an absolute value because cosine
		/// is even. When PE_EQ matches a quarter or half turn it returns exactly 0 or −1, so values
		/// that should vanish are exact zeros and not residues such as 6e-17.
		/// </summary>
		internal static double cos(double rad)
		{
			rad = PeMacros.PE_ABS(PeMath.delta(rad));
			return PeMacros.PE_EQ(rad, 1.5707963267948966) ? 0.0 : (PeMacros.PE_EQ(rad, 3.141592653589793) ? (-1.0) : System.Math.Cos(rad));
		}
		/// <summary>
		/// The sign is removed before the comparisons so only magnitudes are matched. The result is
		/// exactly ±1 at a quarter turn and exactly 0 at a half turn; otherwise it is Math.Sin of
		/// the magnitude times the sign.
		/// </summary>
		internal static double sin(double rad)
		{
			rad = PeMath.delta(rad);
			double sign = PeMacros.PE_SGN(1.0, rad);
			rad = PeMacros.PE_ABS(rad);
			return PeMacros.PE_EQ(rad, 1.5707963267948966) ? (1.0 * sign) : (PeMacros.PE_EQ(rad, 3.141592653589793) ? 0.0 : (System.Math.Sin(rad) * sign));
		}
		/// <summary>
		/// Like cos, but it uses the caller's eps and snaps only the quarter-turn case, to 0; a
		/// half turn goes through Math.Cos.
		/// </summary>
		internal static double cos_eps(double rad, double eps)
		{
			rad = PeMacros.PE_ABS(PeMath.delta(rad));
			return PeMacros.PE_EQ_EPS(rad, 1.5707963267948966, eps) ? 0.0 : System.Math.Cos(rad);
		}
		/// <summary>
		/// Like sin, but it uses the caller's eps and snaps only the half-turn case, to 0; a
		/// quarter turn goes through Math.Sin.
		/// </summary>
		internal static double sin_eps(double rad, double eps)
		{
			rad = PeMath.delta(rad);
			double sign = PeMacros.PE_SGN(1.0, rad);
			rad = PeMacros.PE_ABS(rad);
			return PeMacros.PE_EQ_EPS(rad, 3.141592653589793, eps) ? 0.0 : (System.Math.Sin(rad) * sign);
		}
		/// <summary>
		/// Built on sin_eps and cos_eps, so eps decides when the cosine is exactly zero, and then
		/// PeDouble.Infinity is returned with the sign of the sine. When |sine| and |cosine| agree
		/// within a fixed tolerance, the result is snapped to ±1 with the sign of their product, so
		/// an eighth of a turn gives exactly 1 and not a value a few units in the last place away.
		/// </summary>
		internal static double tan_eps(double rad, double eps)
		{
			double sine = PeMath2.sin_eps(rad, eps);
			double cosine = PeMath2.cos_eps(rad, eps);
			if (cosine == 0.0)
			{
				return PeDouble.Infinity(PeMacros.PE_SGN(1, sine));
			}
			return PeMacros.PE_EQ_EPS(PeMacros.PE_ABS(sine), PeMacros.PE_ABS(cosine), 1.1102230246251565E-16)
				? PeMacros.PE_SGN(1.0, sine * cosine) : (sine / cosine);
		}
		/// <summary>
		/// Complete integral of the first kind, K(m) = R_F(0, 1 − m, 1), for m below 1. An m within
		/// the tolerance of 1 gives +infinity, and a larger m gives NaN. Example: m = 0 gives rf(0,
		/// 1, 1) ≈ 1.5708.
		/// </summary>
		internal static double ellint1(double m)
		{
			return (m < 1.0) ? (PeMath2.rf(0.0, 1.0 - m, 1.0)) : (PeMacros.PE_EQ_EPS(m, 1.0, 2.220446049250313E-16) ? PeDouble.Infinity(1) : PeDouble.NaN());
		}
		/// <summary>
		/// Complete integral of the second kind, E(m) = R_F − (m/3)·R_D with the same arguments. m
		/// at 1 gives 1 and a larger m gives NaN. Example: at m = 0 the R_D term is multiplied by
		/// 0, leaving rf(0, 1, 1) ≈ 1.5708.
		/// </summary>
		internal static double ellint2(double m)
		{
			return (m < 1.0) ? (PeMath2.rf(0.0, 1.0 - m, 1.0) - m / 3.0 * PeMath2.rd(0.0, 1.0 - m, 1.0)) : (PeMacros.PE_EQ_EPS(m, 1.0, 2.220446049250313E-16) ? 1.0 : PeDouble.NaN());
		}
		/// <summary>
		/// Complete integral of the third kind; the order of the branches matters. n = 0 is tested
		/// first and delegates to ellint1, so (0, 1) gets ellint1's infinity. Then n or m exactly 1
		/// gives +infinity, and n &gt; 1 with m ≤ 0, or any m &gt; 1, gives NaN. Otherwise R_F +
		/// (n/3)·R_J is used with p = 1 − n, which is negative when n &gt; 1 and 0 &lt; m &lt; 1.
		/// </summary>
		internal static double ellint3(double n, double m)
		{
			double result;
			if (n == 0.0)
			{
				result = PeMath2.ellint1(m);
			}
			else if (n == 1.0 || m == 1.0)
			{
				result = PeDouble.Infinity(1);
			}
			else if (n > 1.0 && m <= 0.0)
			{
				result = PeDouble.NaN();
			}
			else if (m > 1.0)
			{
				result = PeDouble.NaN();
			}
			else
			{
				result = PeMath2.rf(0.0, 1.0 - m, 1.0) + n / 3.0 * PeMath2.rj(0.0, 1.0 - m, 1.0, 1.0 - n);
			}
			return result;
		}
		/// <summary>
		/// Inverts the first-kind integral, returning φ with F(φ, m) = u. The sign of u is set
		/// aside and |u| is split into whole multiples of K = ellint1(m), each worth a quarter turn
		/// of φ. The remainder goes through sn and asin, which reach at most a quarter turn, and
		/// odd multiples measure back from the next multiple so that range suffices. For m ≥ 1 no
		/// split is made. Example: m = 0 (K ≈ 1.5708) and u = 2 give quarters = 1 (odd) and reduced
		/// ≈ 1.1416, so φ = 3.1416 − 1.1416 = 2.
		/// </summary>
		internal static double amplitude(double u, double m)
		{
			double period = 0.0;
			int sign = (int)PeMacros.PE_SGN(1.0, u);
			u = PeMacros.PE_ABS(u);
			double quarters;
			if (m >= 1.0)
			{
				quarters = 0.0;
			}
			else
			{
				period = PeMath2.ellint1(m);
				quarters = System.Math.Floor(u / period);
			}
			double phi;
			if (PeMacros.PE_ZERO(quarters))
			{
				double snValue = PeMath2.sn(u, m);
				phi = System.Math.Asin(snValue);
			}
			else
			{
				bool odd = !((int)quarters % 2 == 0);
				if (odd)
				{
					double reduced = period * (quarters + 1.0) - u;
					double snValue = PeMath2.sn(reduced, m);
					reduced = System.Math.Asin(snValue);
					phi = (quarters + 1.0) * 1.5707963267948966 - reduced;
				}
				else
				{
					double reduced = u - period * quarters;
					double snValue = PeMath2.sn(reduced, m);
					reduced = System.Math.Asin(snValue);
					phi = quarters * 1.5707963267948966 + reduced;
				}
			}
			// The sign removed at the start is restored here.
			return phi *= (double)sign;
		}
		/// <summary>
		/// Incomplete first-kind integral F(φ, m). For m &gt; 1 only φ = 0 is accepted, returning
		/// 0; any other angle gives NaN. For m = 1, F = ½·ln((1 + sin φ)/(1 − sin φ)), allowed up
		/// to a quarter turn and infinite where sin φ is exactly 1. In the first quadrant F = sin
		/// φ·R_F(cos²φ, 1 − m·sin²φ, 1). Beyond it, φ is folded into the first quadrant and whole
		/// multiples of K are added or subtracted. Example: m = 0 and φ = 2 fold to π − 2 ≈ 1.1416,
		/// giving 2K − 1.1416 = 2.
		/// </summary>
		internal static double iellint1amp(double phi, double m)
		{
			int sign = PeMacros.PE_SGN(1, phi);
			phi = PeMacros.PE_ABS(phi);
			// quadrant counts whole quarter turns in |φ|. Exactly a quarter turn already counts as
			// 1, and the odd-quadrant fold then returns 2K − K = K.
			double quadrant = System.Math.Floor(phi / 1.5707963267948966);
			double result;
			if (m > 1.0)
			{
				result = ((phi == 0.0) ? 0.0 : PeDouble.NaN());
			}
			else if (m == 1.0)
			{
				// At m = 1 the integral diverges at a quarter turn, so larger angles are rejected.
				// An angle within the tolerance of a quarter turn falls through to the sine test
				// and can reach the infinity.
				if (phi > 1.5707963267948966 && !PeMacros.PE_EQ_EPS(phi, 1.5707963267948966, 2.220446049250313E-16))
				{
					result = PeDouble.NaN();
				}
				else
				{
					double sinPhi = System.Math.Sin(phi);
					if (sinPhi == 1.0)
					{
						result = PeDouble.Infinity(sign);
					}
					else
					{
						result = System.Math.Log((1.0 + sinPhi) / (1.0 - sinPhi)) / 2.0 * (double)sign;
					}
				}
			}
			else if (PeMacros.PE_ZERO(quadrant))
			{
				double sinPhi = System.Math.Sin(phi);
				// 1 − sin²φ stands for cos²φ, so this R_F call has the same shape as the
				// folded-angle calls below.
				result = sinPhi * PeMath2.rf(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0);
				result *= (double)sign;
			}
			else
			{
				// Odd quadrants measure back from the next multiple of a quarter turn and even
				// ones forward from the current multiple, so the folded angle always lies in the
				// first quadrant.
				int parity = (int)quadrant % 2;
				double complete = PeMath2.ellint1(m);
				if (parity > 0)
				{
					phi = 1.5707963267948966 * (quadrant + 1.0) - phi;
					double sinPhi = System.Math.Sin(phi);
					result = sinPhi * PeMath2.rf(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0);
					result = complete * (quadrant + 1.0) - result;
				}
				else
				{
					phi -= 1.5707963267948966 * quadrant;
					double sinPhi = System.Math.Sin(phi);
					result = sinPhi * PeMath2.rf(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0);
					result = complete * quadrant + result;
				}
				result *= (double)sign;
			}
			return result;
		}
		/// <summary>
		/// Second-kind integral as a function of u. s = sn(u, m) takes the place of sin φ in s·R_F
		/// − (m/3)·s³·R_D, so the result depends on u only through sn. ziellint2 uses it for the
		/// real part with m and the imaginary part with 1 − m.
		/// </summary>
		internal static double iellint2(double u, double m)
		{
			double snValue = PeMath2.sn(u, m);
			return snValue * PeMath2.rf(1.0 - snValue * snValue, 1.0 - m * snValue * snValue, 1.0) - m / 3.0 * snValue * snValue * snValue * PeMath2.rd(1.0 - snValue * snValue, 1.0 - m * snValue * snValue, 1.0);
		}
		/// <summary>
		/// Incomplete second-kind integral E(φ, m), folded by quadrant like iellint1amp but with
		/// ellint2(m) as the amount per quarter turn. For m &gt; 1 only φ = 0 is accepted. The
		/// first quadrant uses PeMath2.sin, which snaps a quarter turn to exactly 1, while folded
		/// angles use Math.Sin. The sign is applied once after all branches. Example: m = 0 and φ =
		/// 2 fold to 1.1416, giving 2·1.5708 − 1.1416 = 2.
		/// </summary>
		internal static double iellint2amp(double phi, double m)
		{
			int sign = PeMacros.PE_SGN(1, phi);
			phi = PeMacros.PE_ABS(phi);
			double quadrant = System.Math.Floor(phi / 1.5707963267948966);
			double complete;
			double result;
			if (m > 1.0)
			{
				result = ((phi == 0.0) ? 0.0 : PeDouble.NaN());
			}
			else if (PeMacros.PE_ZERO(quadrant))
			{
				double sinPhi = PeMath2.sin(phi);
				result = sinPhi * PeMath2.rf(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0) - m / 3.0 * sinPhi * sinPhi * sinPhi * PeMath2.rd(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0);
			}
			else
			{
				int parity = (int)quadrant % 2;
				complete = PeMath2.ellint2(m);
				if (parity > 0)
				{
					phi = 1.5707963267948966 * (quadrant + 1.0) - phi;
					double sinPhi = System.Math.Sin(phi);
					result = sinPhi * PeMath2.rf(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0) - m / 3.0 * sinPhi * sinPhi * sinPhi * PeMath2.rd(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0);
					result = complete * (quadrant + 1.0) - result;
				}
				else
				{
					phi -= 1.5707963267948966 * quadrant;
					double sinPhi = System.Math.Sin(phi);
					result = sinPhi * PeMath2.rf(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0) - m / 3.0 * sinPhi * sinPhi * sinPhi * PeMath2.rd(1.0 - sinPhi * sinPhi, 1.0 - m * sinPhi * sinPhi, 1.0);
					result = complete * quadrant + result;
				}
			}
			result *= (double)sign;
			return result;
		}
		/// <summary>
		/// Third-kind integral as a function of u: amplitude converts u to φ, so this inherits
		/// amplitude's handling of m ≥ 1.
		/// </summary>
		internal static double iellint3(double n, double u, double m)
		{
			double phi = PeMath2.amplitude(u, m);
			return PeMath2.iellint3amp(n, phi, m);
		}
		/// <summary>
		/// Incomplete third-kind integral Π(n; φ | m), chosen by case on n and m; n = 0 reduces to
		/// F. When n or m is at least 1, limit = asin(1/√max(n, m)) is where 1 − n·sin²φ or 1 −
		/// m·sin²φ first reaches zero. An angle beyond limit is rejected with NaN, mapped to a
		/// signed infinity at the singular point, or shifted by a period and evaluated again. n = 1
		/// and n &gt; 1 with m &lt; 1 use closed forms through F, E and, for n &gt; 1, the
		/// parameter m/n. The last branch folds quadrants and uses R_F and R_J.
		/// </summary>
		internal static double iellint3amp(double n, double phi, double m)
		{
			double result;
			if (n == 0.0)
			{
				result = PeMath2.iellint1amp(phi, m);
			}
			else
			{
				// Example: n = 4 and m = 0.5 give limit = asin(√0.25) ≈ 0.5236. When n and m are
				// both below 1 the value is 0.
				double limit = (n >= 1.0 || m >= 1.0) ? System.Math.Asin(System.Math.Sqrt(1.0 / PeMacros.PE_MAX(n, m))) : 0.0;
				double sinPhi = System.Math.Sin(phi);
				double sinPhi2 = sinPhi * sinPhi;
				// For n < 1 and m = 1 the integral diverges at a quarter turn, so that angle and
				// any larger one return infinity with φ's sign. This test runs before the other
				// cases and returns directly.
				if (n < 1.0 && PeMacros.PE_EQ_EPS(m, 1.0, 1.1102230246251565E-16) && (PeMacros.PE_ABS(phi) > 1.5707963267948966 || PeMacros.PE_EQ_EPS(PeMacros.PE_ABS(phi), 1.5707963267948966, 1.1102230246251565E-16)))
				{
					int sign = PeMacros.PE_SGN(1, phi);
					result = PeDouble.Infinity(sign);
					return result;
				}
				// For n < 1 and m > 1, 1 − m·sin²φ turns negative past asin(1/√m), so larger
				// angles give NaN.
				if (n < 1.0 && m > 1.0 && PeMacros.PE_ABS(phi) > System.Math.Asin(System.Math.Sqrt(1.0 / m)))
				{
					result = PeDouble.NaN();
				}
				else if (n > 1.0 && m > 1.0 && PeMacros.PE_ABS(phi) >= limit)
				{
					// When n equals m within the tolerance, an angle exactly at limit gives a
					// signed infinity and any larger angle gives NaN, with no period shift.
					if (PeMacros.PE_EQ_EPS(n, m, 1.1102230246251565E-16))
					{
						result = ((PeMacros.PE_EQ_EPS(PeMacros.PE_ABS(phi), limit, 1.1102230246251565E-16) ? PeDouble.Infinity(PeMacros.PE_SGN(1, phi)) : PeDouble.NaN()));
					}
					else
					{
						// Otherwise φ is reduced with PeMath.fmod against π and, if still beyond
						// limit, moved by π toward zero. A result now under limit is passed to a
						// recursive call, which cannot return to this branch because the branch
						// needs |φ| ≥ limit.
						double reduced = PeMath.fmod(phi, System.Math.PI);
						if (PeMacros.PE_ABS(reduced) > limit)
						{
							reduced -= PeMacros.PE_SGN(3.141592653589793, reduced);
						}
						if (PeMacros.PE_ABS(reduced) < limit)
						{
							result = PeMath2.iellint3amp(n, reduced, m);
						}
						else if (PeMacros.PE_EQ_EPS(PeMacros.PE_ABS(reduced), limit, 1.1102230246251565E-16))
						{
							int sign = PeMacros.PE_SGN(1, reduced);
							result = PeDouble.Infinity(sign);
						}
						else
						{
							result = PeDouble.NaN();
						}
					}
				}
				else if (n == 1.0 && m > 1.0 && PeMacros.PE_ABS(phi) > System.Math.Asin(System.Math.Sqrt(1.0 / m)))
				{
					// n = 1 with m > 1 uses the same NaN rule as n < 1 above.
					result = PeDouble.NaN();
				}
				else if (n >= 1.0 && m == 1.0 && PeMacros.PE_ABS(phi) >= limit)
				{
					// For m = 1 and n ≥ 1 the shift is by a full turn, and the correction takes
					// its sign from the original φ and not from the remainder.
					double reduced = PeMath.fmod(phi, 6.283185307179586);
					if (PeMacros.PE_ABS(reduced) > limit)
					{
						reduced -= PeMacros.PE_SGN(6.283185307179586, phi);
					}
					if (PeMacros.PE_ABS(reduced) < limit)
					{
						result = PeMath2.iellint3amp(n, reduced, m);
					}
					else if (PeMacros.PE_EQ_EPS(PeMacros.PE_ABS(reduced), limit, 1.1102230246251565E-16))
					{
						int sign = PeMacros.PE_SGN(1, reduced);
						result = PeDouble.Infinity(sign);
					}
					else
					{
						result = PeDouble.NaN();
					}
				}
				else if (n == 1.0 && m < 1.0)
				{
					// With n = 1, sin²φ at 1 is the singular point, giving infinity with sin φ's
					// sign. Otherwise φ is folded into [−π/2, π/2] and the result is F − (E −
					// w·tan φ)/(1 − m), with w from PeMath.w and tan from tan_eps.
					if (PeMacros.PE_EQ_EPS(sinPhi2, 1.0, 1.1102230246251565E-16))
					{
						result = PeDouble.Infinity(PeMacros.PE_SGN(1, sinPhi));
					}
					else
					{
						double reducedPhi = PeMath.fmod(phi, 3.141592653589793);
						if (PeMacros.PE_ABS(reducedPhi) > 1.5707963267948966)
						{
							reducedPhi -= PeMacros.PE_SGN(3.141592653589793, reducedPhi);
						}
						double wValue = PeMath.w(m, reducedPhi);
						double tanValue = PeMath2.tan_eps(reducedPhi, 1.1102230246251565E-16);
						result = PeMath2.iellint1amp(reducedPhi, m) - 1.0 / (1.0 - m) * (PeMath2.iellint2amp(reducedPhi, m) - wValue * tanValue);
					}
				}
				else if (n > 1.0 && m < 1.0)
				{
					// With n > 1 and m < 1, 1 − n·sin²φ is negative once sin²φ exceeds 1/n, so
					// that gives NaN. Otherwise the relation between n and m/n is used: root = √(n
					// − 1 − m + m/n) = √((n − 1)(1 − m/n)), and the result is F − Π(m/n) plus a
					// logarithm. The recursive call has a first argument below 1, so it cannot
					// return here. Example: n = 2 and m = 0.5 give m/n = 0.25 and root = √0.75 ≈
					// 0.866.
					if (sinPhi2 > 1.0 / n)
					{
						result = PeDouble.NaN();
					}
					else
					{
						double conjugateN = m / n;
						double root = System.Math.Sqrt(n - 1.0 - m + conjugateN);
						double reducedPhi = PeMath.fmod(phi, 3.141592653589793);
						if (PeMacros.PE_ABS(reducedPhi) > 1.5707963267948966)
						{
							reducedPhi -= PeMacros.PE_SGN(3.141592653589793, reducedPhi);
						}
						double wValue = PeMath.w(m, reducedPhi);
						double tanValue = PeMath2.tan_eps(reducedPhi, 1.1102230246251565E-16);
						result = PeMath2.iellint1amp(reducedPhi, m) - PeMath2.iellint3amp(conjugateN, reducedPhi, m) + 1.0 / (2.0 * root) * System.Math.Log((wValue + root * tanValue) / (wValue - root * tanValue));
					}
				}
				else
				{
					// Reached by every combination not caught above, such as n < 1 with m < 1, or
					// any angle already below limit. In the second group limit is at most a
					// quarter turn, so quadrant is 0 and ellint3 is not called.
					int sign = PeMacros.PE_SGN(1, phi);
					phi = PeMacros.PE_ABS(phi);
					int quadrant = (int)System.Math.Floor(phi / 1.5707963267948966);
					bool odd = false;
					double complete = 0.0;
					if (quadrant > 0)
					{
						complete = PeMath2.ellint3(n, m);
						odd = !(quadrant % 2 == 0);
						// Same fold as iellint1amp: odd quadrants count back from the next
						// quarter-turn multiple, and even ones forward from the current multiple.
						phi = odd ? (1.5707963267948966 * (double)(quadrant + 1) - phi) : (phi - 1.5707963267948966 * (double)quadrant);
					}
					sinPhi = System.Math.Sin(phi);
					sinPhi2 = sinPhi * sinPhi;
					double partial = sinPhi * PeMath2.rf(1.0 - sinPhi2, 1.0 - m * sinPhi2, 1.0) + n / 3.0 * sinPhi * sinPhi2 * PeMath2.rj(1.0 - sinPhi2, 1.0 - m * sinPhi2, 1.0, 1.0 - n * sinPhi2);
					result = (odd ? (complete * (double)(quadrant + 1) - partial) : (complete * (double)quadrant + partial)) * (double)sign;
				}
			}
			return result;
		}
		/// <summary>
		/// Jacobi sn(u | m). m = 0 is sine through sin_eps, m = 1 is tanh, and m &gt; 1 uses sn(u |
		/// m) = √(1/m)·sn(u√m | 1/m), so the recursive call has a parameter below 1. Otherwise agm
		/// runs from a0 = 1, b0 = √(1 − m), c0 = √m for N steps, and φ_N = 2^N·a_N·u. Each step
		/// back sets φ_(i−1) = (asin(c_i/a_i·sin φ_i) + φ_i)/2, and sin φ_0 is the result. A
		/// negative m makes c0 NaN.
		/// </summary>
		internal static double sn(double u, double m)
		{
			double result;
			if (m == 0.0)
			{
				result = PeMath2.sin_eps(u, 2.220446049250313E-16);
			}
			else if (m == 1.0)
			{
				result = System.Math.Tanh(u);
			}
			else if (m > 1.0)
			{
				double inverse = 1.0 / m;
				double scaled = u * System.Math.Sqrt(m);
				result = System.Math.Sqrt(inverse) * PeMath2.sn(scaled, inverse);
			}
			else
			{
				// The fixed length of 50 bounds the sequence; agm returns at most 49, so every
				// index used stays in range.
				double[] arith = new double[50];
				double[] geom = new double[50];
				double[] diff = new double[50];
				double[] phis = new double[50];
				arith[0] = 1.0;
				geom[0] = System.Math.Sqrt(1.0 - m);
				diff[0] = System.Math.Sqrt(m);
				int steps = PeMath2.agm(arith, geom, diff, 50);
				// Scaling by 2^N offsets the halving of the angle at each of the N steps back.
				phis[steps] = System.Math.Pow(2.0, (double)steps) * arith[steps] * u;
				for (int i = steps; i > 0; i--)
				{
					double ratio = diff[i] / arith[i] * System.Math.Sin(phis[i]);
					phis[i - 1] = (System.Math.Asin(ratio) + phis[i]) / 2.0;
				}
				result = System.Math.Sin(phis[0]);
			}
			return result;
		}
		/// <summary>
		/// Jacobi cn, computed like sn but returning cos φ_0. m = 0 uses cos_eps, m = 1 gives sech,
		/// and m &gt; 1 uses cn(u | m) = dn(u√m | 1/m).
		/// </summary>
		internal static double cn(double u, double m)
		{
			double result;
			if (m == 0.0)
			{
				result = PeMath2.cos_eps(u, 2.220446049250313E-16);
			}
			else if (m == 1.0)
			{
				result = 1.0 / System.Math.Cosh(u);
			}
			else if (m > 1.0)
			{
				double inverse = 1.0 / m;
				double scaled = u * System.Math.Sqrt(m);
				result = PeMath2.dn(scaled, inverse);
			}
			else
			{
				double[] arith = new double[50];
				double[] geom = new double[50];
				double[] diff = new double[50];
				double[] phis = new double[50];
				arith[0] = 1.0;
				geom[0] = System.Math.Sqrt(1.0 - m);
				diff[0] = System.Math.Sqrt(m);
				int steps = PeMath2.agm(arith, geom, diff, 50);
				phis[steps] = System.Math.Pow(2.0, (double)steps) * arith[steps] * u;
				for (int i = steps; i > 0; i--)
				{
					double ratio = diff[i] / arith[i] * System.Math.Sin(phis[i]);
					phis[i - 1] = (System.Math.Asin(ratio) + phis[i]) / 2.0;
				}
				result = System.Math.Cos(phis[0]);
			}
			return result;
		}
		/// <summary>
		/// Jacobi dn: 1 at m = 0, sech at m = 1, and dn(u | m) = cn(u√m | 1/m) for m &gt; 1. On the
		/// AGM path it is cos φ_0 / cos(φ_1 − φ_0); agm returns at least 1 here, so φ_1 is always
		/// filled.
		/// </summary>
		internal static double dn(double u, double m)
		{
			double result;
			if (m == 0.0)
			{
				result = 1.0;
			}
			else if (m == 1.0)
			{
				result = 1.0 / System.Math.Cosh(u);
			}
			else if (m > 1.0)
			{
				double inverse = 1.0 / m;
				double scaled = u * System.Math.Sqrt(m);
				result = PeMath2.cn(scaled, inverse);
			}
			else
			{
				double[] arith = new double[50];
				double[] geom = new double[50];
				double[] diff = new double[50];
				double[] phis = new double[50];
				arith[0] = 1.0;
				geom[0] = System.Math.Sqrt(1.0 - m);
				diff[0] = System.Math.Sqrt(m);
				int steps = PeMath2.agm(arith, geom, diff, 50);
				phis[steps] = System.Math.Pow(2.0, (double)steps) * arith[steps] * u;
				for (int i = steps; i > 0; i--)
				{
					double ratio = diff[i] / arith[i] * System.Math.Sin(phis[i]);
					phis[i - 1] = (System.Math.Asin(ratio) + phis[i]) / 2.0;
				}
				result = System.Math.Cos(phis[0]) / System.Math.Cos(phis[1] - phis[0]);
			}
			return result;
		}
		/// <summary>
		/// Second-kind integral at the complex point x + iy, written to re[0] and im[0]. It
		/// evaluates sn, cn and dn at x with parameter m and at y with the complementary parameter
		/// 1 − m, then combines them over the shared denominator cn²(y) + m·sn²(x)·sn²(y). The
		/// imaginary part adds y − E(y | 1 − m) from iellint2, and cn(y | 1 − m) is a divisor
		/// there.
		/// </summary>
		internal static void ziellint2(double x, double y, double m, double[] re, double[] im)
		{
			double snX = PeMath2.sn(x, m);
			double cnX = PeMath2.cn(x, m);
			double dnX = PeMath2.dn(x, m);
			double snY = PeMath2.sn(y, 1.0 - m);
			double cnY = PeMath2.cn(y, 1.0 - m);
			double dnY = PeMath2.dn(y, 1.0 - m);
			double denominator = cnY * cnY + m * snX * snX * snY * snY;
			re[0] = PeMath2.iellint2(x, m) + m * snX * cnX * dnX * snY * snY / denominator;
			im[0] = y - PeMath2.iellint2(y, 1.0 - m) + dnY * snY / cnY * (1.0 - m * snX * snX / denominator);
		}
		/// <summary>
		/// sn at x + iy, combining the same real-axis and complementary-parameter values. Example:
		/// y = 0 gives sn = 0, cn = dn = 1 at y and a denominator of 1, so re = sn(x | m) and im =
		/// 0.
		/// </summary>
		internal static void zsn(double x, double y, double m, double[] re, double[] im)
		{
			double snX = PeMath2.sn(x, m);
			double cnX = PeMath2.cn(x, m);
			double dnX = PeMath2.dn(x, m);
			double snY = PeMath2.sn(y, 1.0 - m);
			double cnY = PeMath2.cn(y, 1.0 - m);
			double dnY = PeMath2.dn(y, 1.0 - m);
			double denominator = cnY * cnY + m * snX * snX * snY * snY;
			re[0] = snX * dnY / denominator;
			im[0] = cnX * dnX * snY * cnY / denominator;
		}
		/// <summary>
		/// cn at x + iy, using the same denominator as zsn; y = 0 reduces it to re = cn(x | m) and
		/// im = 0.
		/// </summary>
		internal static void zcn(double x, double y, double m, double[] re, double[] im)
		{
			double snX = PeMath2.sn(x, m);
			double cnX = PeMath2.cn(x, m);
			double dnX = PeMath2.dn(x, m);
			double snY = PeMath2.sn(y, 1.0 - m);
			double cnY = PeMath2.cn(y, 1.0 - m);
			double dnY = PeMath2.dn(y, 1.0 - m);
			double denominator = cnY * cnY + m * snX * snX * snY * snY;
			re[0] = cnX * cnY / denominator;
			im[0] = -snX * dnX * snY * dnY / denominator;
		}
		/// <summary>
		/// dn at x + iy, using the same denominator; y = 0 reduces it to re = dn(x | m) and im = 0.
		/// </summary>
		internal static void zdn(double x, double y, double m, double[] re, double[] im)
		{
			double snX = PeMath2.sn(x, m);
			double cnX = PeMath2.cn(x, m);
			double dnX = PeMath2.dn(x, m);
			double snY = PeMath2.sn(y, 1.0 - m);
			double cnY = PeMath2.cn(y, 1.0 - m);
			double dnY = PeMath2.dn(y, 1.0 - m);
			double denominator = cnY * cnY + m * snX * snX * snY * snY;
			re[0] = dnX * cnY * dnY / denominator;
			im[0] = -m * snX * cnX * snY / denominator;
		}
		/// <summary>
		/// √(x² + y²) computed without squaring the larger part: the smaller part is divided by the
		/// larger, so the value under the root is at most 2 and large inputs do not overflow. The
		/// zero check avoids 0/0 and returns 0. Example: (3, 4) gives 4·√(1 + 0.75²) = 4·1.25 = 5.
		/// </summary>
		internal static double zabs(double x, double y)
		{
			double absX = PeMacros.PE_ABS(x);
			double absY = PeMacros.PE_ABS(y);
			double sum = absX + absY;
			double result = 0.0;
			if (sum != 0.0)
			{
				if (absX > absY)
				{
					double ratio = absY / absX;
					result = absX * System.Math.Sqrt(1.0 + ratio * ratio);
				}
				else
				{
					double ratio = absX / absY;
					result = absY * System.Math.Sqrt(1.0 + ratio * ratio);
				}
			}
			return result;
		}
		/// <summary>
		/// Angle from Atan2, with the origin returning 0.
		/// </summary>
		internal static double zarg(double x, double y)
		{
			double result = 0.0;
			if (x != 0.0 || y != 0.0)
			{
				result = System.Math.Atan2(y, x);
			}
			return result;
		}
		/// <summary>
		/// Product (u + iv)(x + iy); all inputs are values, so the output arrays can be written
		/// directly.
		/// </summary>
		internal static void zmul(double u, double v, double x, double y, double[] re, double[] im)
		{
			re[0] = u * x - v * y;
			im[0] = u * y + v * x;
		}
		/// <summary>
		/// (u + iv)/(x + iy), found by multiplying by the reciprocal from zinv held in temporary
		/// one-element arrays.
		/// </summary>
		internal static void zdiv(double u, double v, double x, double y, double[] re, double[] im)
		{
			double[] invRe = new double[1];
			double[] invIm = new double[1];
			PeMath2.zinv(x, y, invRe, invIm);
			PeMath2.zmul(u, v, invRe[0], invIm[0], re, im);
		}
		/// <summary>
		/// Reciprocal conj(z)/|z|². At the origin both parts are 0/0, which is NaN.
		/// </summary>
		internal static void zinv(double x, double y, double[] re, double[] im)
		{
			double norm = x * x + y * y;
			re[0] = x / norm;
			im[0] = -y / norm;
		}
		/// <summary>
		/// e^x·(cos y + i sin y).
		/// </summary>
		internal static void zexp(double x, double y, double[] re, double[] im)
		{
			double magnitude = System.Math.Exp(x);
			re[0] = magnitude * System.Math.Cos(y);
			im[0] = magnitude * System.Math.Sin(y);
		}
		/// <summary>
		/// Principal logarithm ln|z| + i·arg z; at the origin the real part is −infinity and the
		/// imaginary part 0.
		/// </summary>
		internal static void zlog(double x, double y, double[] re, double[] im)
		{
			re[0] = System.Math.Log(PeMath2.zabs(x, y));
			im[0] = PeMath2.zarg(x, y);
		}
		/// <summary>
		/// exp(½·log z), with re and im used as scratch for the log. zexp receives their values as
		/// arguments before it writes, so the same arrays can hold the output. At the origin the
		/// log is −infinity, half of it is still −infinity, and exp returns 0.
		/// </summary>
		internal static void zsqrt(double x, double y, double[] re, double[] im)
		{
			PeMath2.zlog(x, y, re, im);
			re[0] /= 2.0;
			im[0] /= 2.0;
			PeMath2.zexp(re[0], im[0], re, im);
		}
		/// <summary>
		/// −i·log(iz + √(1 − z²)), with 1 − z² expanded as (1 − x² + y², −2xy) and iz as (−y, x).
		/// Multiplying by −i swaps the parts: re is the log's imaginary part and im its negated
		/// real part. Example: z = 0 gives √1 = 1 and log 1 = 0, so the result is 0.
		/// </summary>
		internal static void zasin(double x, double y, double[] re, double[] im)
		{
			double[] rootRe = new double[1];
			double[] rootIm = new double[1];
			double[] logRe = new double[1];
			double[] logIm = new double[1];
			PeMath2.zsqrt(1.0 - x * x + y * y, -2.0 * x * y, rootRe, rootIm);
			PeMath2.zlog(-y + rootRe[0], x + rootIm[0], logRe, logIm);
			re[0] = logIm[0];
			im[0] = -logRe[0];
		}
		/// <summary>
		/// Takes logarithms of (1 − y) − ix and (1 + y) + ix; the real part is half the difference
		/// of their arguments and the imaginary part half the difference of their log-magnitudes.
		/// At z = 0 both logs are 0, giving 0.
		/// </summary>
		internal static void zatan(double x, double y, double[] re, double[] im)
		{
			double[] log1Re = new double[1];
			double[] log1Im = new double[1];
			double[] log2Re = new double[1];
			double[] log2Im = new double[1];
			PeMath2.zlog(1.0 - y, -x, log1Re, log1Im);
			PeMath2.zlog(1.0 + y, x, log2Re, log2Im);
			re[0] = (log2Im[0] - log1Im[0]) / 2.0;
			im[0] = (log2Re[0] - log1Re[0]) / 2.0;
		}
		/// <summary>
		/// (e^z − e^−z)/(e^z + e^−z), using zexp twice and zdiv.
		/// </summary>
		internal static void ztanh(double x, double y, double[] re, double[] im)
		{
			double[] expRe = new double[1];
			double[] expIm = new double[1];
			double[] negExpRe = new double[1];
			double[] negExpIm = new double[1];
			PeMath2.zexp(x, y, expRe, expIm);
			PeMath2.zexp(-x, -y, negExpRe, negExpIm);
			PeMath2.zdiv(expRe[0] - negExpRe[0], expIm[0] - negExpIm[0], expRe[0] + negExpRe[0], expIm[0] + negExpIm[0], re, im);
		}
		/// <summary>
		/// ½·[log(1 + z) − log(1 − z)]; z = ±1 makes one log −infinity.
		/// </summary>
		internal static void zatanh(double x, double y, double[] re, double[] im)
		{
			double[] log1Re = new double[1];
			double[] log1Im = new double[1];
			double[] log2Re = new double[1];
			double[] log2Im = new double[1];
			PeMath2.zlog(1.0 + x, y, log1Re, log1Im);
			PeMath2.zlog(1.0 - x, -y, log2Re, log2Im);
			re[0] = (log1Re[0] - log2Re[0]) / 2.0;
			im[0] = (log1Im[0] - log2Im[0]) / 2.0;
		}
		/// <summary>
		/// The same scaled magnitude as zabs, applied to the PeDComplex fields.
		/// </summary>
		internal static double dcomp_abs(PeDComplex z)
		{
			double result;
			double absReal = PeMacros.PE_ABS(z.real);
			double absImag = PeMacros.PE_ABS(z.imag);
			double sum = absReal + absImag;
			result = 0.0;
			if (sum != 0.0)
			{
				double ratio;
				if (absReal > absImag)
				{
					ratio = absImag / absReal;
					result = absReal * System.Math.Sqrt(1.0 + ratio * ratio);
				}
				else
				{
					ratio = absReal / absImag;
					result = absImag * System.Math.Sqrt(1.0 + ratio * ratio);
				}
			}
			return result;
		}
		internal static double dcomp_arg(PeDComplex z)
		{
			double result = 0.0;
			if (z.real != 0.0 || z.imag != 0.0)
			{
				result = System.Math.Atan2(z.imag, z.real);
			}
			return result;
		}
		internal static PeDComplex dcomp_add(PeDComplex z1, PeDComplex z2)
		{
			PeDComplex result = new PeDComplex();
			result.real = z1.real + z2.real;
			result.imag = z1.imag + z2.imag;
			return result;
		}
		internal static PeDComplex dcomp_sub(PeDComplex z1, PeDComplex z2)
		{
			PeDComplex result = new PeDComplex();
			result.real = z1.real - z2.real;
			result.imag = z1.imag - z2.imag;
			return result;
		}
		internal static PeDComplex dcomp_mult(PeDComplex z1, PeDComplex z2)
		{
			PeDComplex result = new PeDComplex();
			result.real = z1.real * z2.real - z1.imag * z2.imag;
			result.imag = z1.imag * z2.real + z1.real * z2.imag;
			return result;
		}
		/// <summary>
		/// Divides without forming squares of z2: the smaller divisor part is scaled by the larger,
		/// so |ratio| ≤ 1. Example: (1 + 2i)/(3 + 4i) uses the second branch with ratio 0.75 and
		/// denominator 6.25, giving 2.75/6.25 = 0.44 and 0.5/6.25 = 0.08. A zero divisor gives
		/// ratio 0/0, which is NaN.
		/// </summary>
		internal static PeDComplex dcomp_div(PeDComplex z1, PeDComplex z2)
		{
			PeDComplex result = new PeDComplex();
			double ratio;
			double denominator;
			if (PeMacros.PE_ABS(z2.real) >= PeMacros.PE_ABS(z2.imag))
			{
				ratio = z2.imag / z2.real;
				denominator = z2.real + z2.imag * ratio;
				result.real = (z1.real + z1.imag * ratio) / denominator;
				result.imag = (z1.imag - z1.real * ratio) / denominator;
			}
			else
			{
				ratio = z2.real / z2.imag;
				denominator = z2.real * ratio + z2.imag;
				result.real = (z1.real * ratio + z1.imag) / denominator;
				result.imag = (z1.imag * ratio - z1.real) / denominator;
			}
			return result;
		}
		internal static PeDComplex dcomp_conjg(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			result.real = z.real;
			result.imag = -z.imag;
			return result;
		}
		internal static PeDComplex dcomp_exp(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			double magnitude = System.Math.Exp(z.real);
			result.real = magnitude * System.Math.Cos(z.imag);
			result.imag = magnitude * System.Math.Sin(z.imag);
			return result;
		}
		/// <summary>
		/// Goes through dcomp_div with 1 + 0i, so it gets the scaled division and not zinv's |z|².
		/// </summary>
		internal static PeDComplex dcomp_inv(PeDComplex z)
		{
			PeDComplex one = new PeDComplex();
			one.real = 1.0;
			one.imag = 0.0;
			return PeMath2.dcomp_div(one, z);
		}
		internal static PeDComplex dcomp_log(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			result.real = System.Math.Log(PeMath2.dcomp_abs(z));
			result.imag = PeMath2.dcomp_arg(z);
			return result;
		}
		/// <summary>
		/// exp(½·log z), as in zsqrt; zero maps to 0 because exp(−infinity) is 0.
		/// </summary>
		internal static PeDComplex dcomp_sqrt(PeDComplex z)
		{
			PeDComplex z2 = new PeDComplex();
			z2 = PeMath2.dcomp_log(z);
			z2.real /= 2.0;
			z2.imag /= 2.0;
			return PeMath2.dcomp_exp(z2);
		}
		/// <summary>
		/// sin(x + iy) = sin x·cosh y + i·cos x·sinh y.
		/// </summary>
		internal static PeDComplex dcomp_sin(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			result.real = System.Math.Sin(z.real) * System.Math.Cosh(z.imag);
			result.imag = System.Math.Cos(z.real) * System.Math.Sinh(z.imag);
			return result;
		}
		/// <summary>
		/// The same −i·log(iz + √(1 − z²)) formula as zasin, applied to a PeDComplex.
		/// </summary>
		internal static PeDComplex dcomp_asin(PeDComplex z)
		{
			PeDComplex work = new PeDComplex();
			PeDComplex z2 = new PeDComplex();
			work.real = 1.0 - z.real * z.real + z.imag * z.imag;
			work.imag = -2.0 * z.real * z.imag;
			work = PeMath2.dcomp_sqrt(work);
			work.real = -z.imag + work.real;
			work.imag = z.real + work.imag;
			work = PeMath2.dcomp_log(work);
			z2.real = work.imag;
			z2.imag = -work.real;
			return z2;
		}
		/// <summary>
		/// cos(x + iy) = cos x·cosh y − i·sin x·sinh y.
		/// </summary>
		internal static PeDComplex dcomp_cos(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			result.real = System.Math.Cos(z.real) * System.Math.Cosh(z.imag);
			result.imag = -System.Math.Sin(z.real) * System.Math.Sinh(z.imag);
			return result;
		}
		/// <summary>
		/// Double-angle form (sin 2x + i·sinh 2y)/(cos 2x + cosh 2y); the denominator is zero only
		/// when y = 0 and cos 2x = −1.
		/// </summary>
		internal static PeDComplex dcomp_tan(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			double doubleReal = 2.0 * z.real;
			double doubleImag = 2.0 * z.imag;
			double denominator = System.Math.Cos(doubleReal) + System.Math.Cosh(doubleImag);
			result.real = System.Math.Sin(doubleReal) / denominator;
			result.imag = System.Math.Sinh(doubleImag) / denominator;
			return result;
		}
		/// <summary>
		/// Closed form: the real part is ½·atan2(2x, 1 − |z|²) and the imaginary part ¼·ln((|z|² +
		/// 1 + 2y)/(|z|² + 1 − 2y)). normSquared is reused after adding 1. At z = i the inner
		/// denominator is 0 and the imaginary part is +infinity.
		/// </summary>
		internal static PeDComplex dcomp_atan(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			double normSquared = z.real * z.real + z.imag * z.imag;
			double doubleImag = 2.0 * z.imag;
			result.real = 0.5 * System.Math.Atan2(2.0 * z.real, 1.0 - normSquared);
			normSquared += 1.0;
			result.imag = 0.25 * System.Math.Log((normSquared + doubleImag) / (normSquared - doubleImag));
			return result;
		}
		/// <summary>
		/// (e^z + e^−z)/2 built from dcomp_exp and dcomp_add.
		/// </summary>
		internal static PeDComplex dcomp_cosh(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			PeDComplex z2 = new PeDComplex();
			PeDComplex z3 = new PeDComplex();
			result = PeMath2.dcomp_exp(z);
			z2.real = -z.real;
			z2.imag = -z.imag;
			z2 = PeMath2.dcomp_exp(z2);
			z3 = PeMath2.dcomp_add(result, z2);
			z3.real /= 2.0;
			z3.imag /= 2.0;
			return z3;
		}
		/// <summary>
		/// (e^z − e^−z)/2 built from dcomp_exp and dcomp_sub.
		/// </summary>
		internal static PeDComplex dcomp_sinh(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			PeDComplex z2 = new PeDComplex();
			PeDComplex z3 = new PeDComplex();
			result = PeMath2.dcomp_exp(z);
			z2.real = -z.real;
			z2.imag = -z.imag;
			z2 = PeMath2.dcomp_exp(z2);
			z3 = PeMath2.dcomp_sub(result, z2);
			z3.real /= 2.0;
			z3.imag /= 2.0;
			return z3;
		}
		/// <summary>
		/// Double-angle form (sinh 2x + i·sin 2y)/(cosh 2x + cos 2y).
		/// </summary>
		internal static PeDComplex dcomp_tanh(PeDComplex z)
		{
			PeDComplex result = new PeDComplex();
			double doubleReal = 2.0 * z.real;
			double doubleImag = 2.0 * z.imag;
			double denominator = System.Math.Cosh(doubleReal) + System.Math.Cos(doubleImag);
			result.real = System.Math.Sinh(doubleReal) / denominator;
			result.imag = System.Math.Sin(doubleImag) / denominator;
			return result;
		}
		/// <summary>
		/// −i·atan(iz): iz is (−y, x), and multiplying the atan result by −i gives (imag, −real).
		/// </summary>
		internal static PeDComplex dcomp_atanh(PeDComplex z)
		{
			PeDComplex work = new PeDComplex();
			PeDComplex z2 = new PeDComplex();
			work.real = -z.imag;
			work.imag = z.real;
			work = PeMath2.dcomp_atan(work);
			z2.real = work.imag;
			z2.imag = -work.real;
			return z2;
		}
		/// <summary>
		/// sn at a complex point, with both AGM runs written out here. The first run uses b0 = √(1
		/// − m) and c0 = √m at u.real; the second swaps them at u.imag to get
		/// complementary-parameter values. The same arrays serve both runs: the second resets index
		/// 0 and overwrites entries up to its own N, and entries above N are never read. m must lie
		/// in [0, 1], since the square roots are NaN outside it.
		/// </summary>
		internal static PeDComplex dcomp_sn(PeDComplex u, double m)
		{
			PeDComplex result = new PeDComplex();
			double complement = 1.0 - m;
			double[] arith = new double[50];
			double[] geom = new double[50];
			double[] diff = new double[50];
			double[] phis = new double[50];
			arith[0] = 1.0;
			geom[0] = System.Math.Sqrt(complement);
			diff[0] = System.Math.Sqrt(m);
			int steps = PeMath2.agm(arith, geom, diff, 50);
			phis[steps] = System.Math.Pow(2.0, (double)steps) * arith[steps] * u.real;
			for (int i = steps; i > 0; i--)
			{
				double ratio = diff[i] / arith[i] * System.Math.Sin(phis[i]);
				phis[i - 1] = (System.Math.Asin(ratio) + phis[i]) / 2.0;
			}
			double snReal = System.Math.Sin(phis[0]);
			double cnReal = System.Math.Cos(phis[0]);
			// dn comes from the same ratio as in dn, so φ_1 must be filled, which agm's result of
			// at least 1 ensures.
			double dnReal = cnReal / System.Math.Cos(phis[1] - phis[0]);
			arith[0] = 1.0;
			geom[0] = System.Math.Sqrt(m);
			diff[0] = System.Math.Sqrt(complement);
			steps = PeMath2.agm(arith, geom, diff, 50);
			phis[steps] = System.Math.Pow(2.0, (double)steps) * arith[steps] * u.imag;
			for (int i = steps; i > 0; i--)
			{
				double ratio = diff[i] / arith[i] * System.Math.Sin(phis[i]);
				phis[i - 1] = (System.Math.Asin(ratio) + phis[i]) / 2.0;
			}
			double snImag = System.Math.Sin(phis[0]);
			double cnImag = System.Math.Cos(phis[0]);
			double dnImag = cnImag / System.Math.Cos(phis[1] - phis[0]);
			double denominator = cnImag * cnImag + m * snReal * snReal * snImag * snImag;
			result.real = snReal * dnImag / denominator;
			result.imag = cnReal * dnReal * snImag * cnImag / denominator;
			return result;
		}
		/// <summary>
		/// Complex second-kind integral, computed as in ziellint2 but with the AGM runs of dcomp_sn
		/// written out. The real-axis E uses m and the imaginary-axis E uses 1 − m, both evaluated
		/// from the sn values through R_F and R_D. m must lie in [0, 1].
		/// </summary>
		internal static PeDComplex dcomp_iellint2(PeDComplex u, double m)
		{
			PeDComplex result = new PeDComplex();
			double complement = 1.0 - m;
			double[] arith = new double[50];
			double[] geom = new double[50];
			double[] diff = new double[50];
			double[] phis = new double[50];
			arith[0] = 1.0;
			geom[0] = System.Math.Sqrt(complement);
			diff[0] = System.Math.Sqrt(m);
			int steps = PeMath2.agm(arith, geom, diff, 50);
			phis[steps] = System.Math.Pow(2.0, (double)steps) * arith[steps] * u.real;
			for (int i = steps; i > 0; i--)
			{
				double ratio = diff[i] / arith[i] * System.Math.Sin(phis[i]);
				phis[i - 1] = (System.Math.Asin(ratio) + phis[i]) / 2.0;
			}
			double snReal = System.Math.Sin(phis[0]);
			double cnReal = System.Math.Cos(phis[0]);
			double dnReal = cnReal / System.Math.Cos(phis[1] - phis[0]);
			arith[0] = 1.0;
			geom[0] = System.Math.Sqrt(m);
			diff[0] = System.Math.Sqrt(complement);
			steps = PeMath2.agm(arith, geom, diff, 50);
			phis[steps] = System.Math.Pow(2.0, (double)steps) * arith[steps] * u.imag;
			for (int i = steps; i > 0; i--)
			{
				double ratio = diff[i] / arith[i] * System.Math.Sin(phis[i]);
				phis[i - 1] = (System.Math.Asin(ratio) + phis[i]) / 2.0;
			}
			double snImag = System.Math.Sin(phis[0]);
			double cnImag = System.Math.Cos(phis[0]);
			double dnImag = cnImag / System.Math.Cos(phis[1] - phis[0]);
			double denominator = cnImag * cnImag + m * snReal * snReal * snImag * snImag;
			double s = snReal;
			// Same formula as iellint2, applied to the real-axis sn value.
			double e2Real = s * PeMath2.rf(1.0 - s * s, 1.0 - m * s * s, 1.0) - m / 3.0 * s * s * s * PeMath2.rd(1.0 - s * s, 1.0 - m * s * s, 1.0);
			s = snImag;
			double e2Imag = s * PeMath2.rf(1.0 - s * s, 1.0 - complement * s * s, 1.0) - complement / 3.0 * s * s * s * PeMath2.rd(1.0 - s * s, 1.0 - complement * s * s, 1.0);
			result.real = e2Real + m * snReal * cnReal * dnReal * snImag * snImag / denominator;
			result.imag = u.imag - e2Imag + dnImag * snImag / cnImag * (1.0 - m * snReal * snReal / denominator);
			return result;
		}
		/// <summary>
		/// Writes A, B, C and D of the plane Ax + By + Cz + D = 0 through three points into a
		/// four-element array. The normal is (p2 − p1) × (p3 − p2), and D = −N·p1. With
		/// q_unit_normal set, all four values are divided by |N|, making D the plane's signed
		/// distance from the origin. Collinear points give a zero normal, and the unit option then
		/// divides by zero.
		/// </summary>
		internal static void plane_equation_coefficients(double[] p1, double[] p2, double[] p3, double[] eqtn_coefficients, bool q_unit_normal, int normal_direction)
		{
			double[] edge1 = new double[3];
			double[] edge2 = new double[3];
			int ix = 0;
			int iy = 1;
			int iz = 2;
			for (int i = ix; i <= iz; i++)
			{
				edge1[i] = p2[i] - p1[i];
				edge2[i] = p3[i] - p2[i];
			}
			double coefA = edge1[iy] * edge2[iz] - edge1[iz] * edge2[iy];
			double coefB = edge1[iz] * edge2[ix] - edge1[ix] * edge2[iz];
			double coefC = edge1[ix] * edge2[iy] - edge1[iy] * edge2[ix];
			// Both edge vectors lie in the plane, so the D that fits p1 also fits p2 and p3.
			double coefD = -1.0 * (coefA * p1[ix] + coefB * p1[iy] + coefC * p1[iz]);
			eqtn_coefficients[ix] = coefA;
			eqtn_coefficients[iy] = coefB;
			eqtn_coefficients[iz] = coefC;
			eqtn_coefficients[iz + 1] = coefD;
			if (q_unit_normal)
			{
				double magnitude = PeMath2.vector3d_magnitude(eqtn_coefficients);
				eqtn_coefficients[ix] /= magnitude;
				eqtn_coefficients[iy] /= magnitude;
				eqtn_coefficients[iz] /= magnitude;
				eqtn_coefficients[iz + 1] /= magnitude;
			}
			// If normal_direction is nonzero, the orientation is reset: when D ≠ 0, multiplying by
			// −sign(D) makes D negative, so the normal points away from the origin, and a negative
			// normal_direction flips that. Example: p1 = (0,0,1), p2 = (1,0,1), p3 = (1,1,1) give
			// N = (0,0,1) and D = −1; a direction of 1 leaves z − 1 = 0.
			if (normal_direction != 0)
			{
				// A plane through the origin has D = 0, so the sign of C, or of B when C is also
				// 0, decides. The raw coefficients have the same signs as the normalized ones.
				double factor = PeMacros.PE_ZERO(coefD) ? (PeMacros.PE_ZERO(coefC) ? PeMacros.PE_SGN(1.0, coefB) : PeMacros.PE_SGN(1.0, coefC)) : (-PeMacros.PE_SGN(1.0, coefD));
				factor *= PeMacros.PE_SGN(1.0, (double)normal_direction);
				eqtn_coefficients[ix] *= factor;
				eqtn_coefficients[iy] *= factor;
				eqtn_coefficients[iz] *= factor;
				eqtn_coefficients[iz + 1] *= factor;
			}
		}
		/// <summary>
		/// The result array must be distinct from both inputs, since index 0 is written before
		/// vctr1[0] and vctr2[0] are read for index 1.
		/// </summary>
		internal static void vector3d_cross_product(double[] vctr1, double[] vctr2, double[] vctr_result)
		{
			int ix = 0;
			int iy = 1;
			int iz = 2;
			vctr_result[ix] = vctr1[iy] * vctr2[iz] - vctr2[iy] * vctr1[iz];
			vctr_result[iy] = vctr1[iz] * vctr2[ix] - vctr2[iz] * vctr1[ix];
			vctr_result[iz] = vctr1[ix] * vctr2[iy] - vctr2[ix] * vctr1[iy];
		}
		internal static double vector3d_dot_product(double[] vctr1, double[] vctr2)
		{
			double result;
			int ix = 0;
			int iy = 1;
			int iz = 2;
			result = vctr1[ix] * vctr2[ix] + vctr1[iy] * vctr2[iy] + vctr1[iz] * vctr2[iz];
			return result;
		}
		/// <summary>
		/// Nested zabs gives √(x² + y² + z²) without overflow from squaring. It reads only indices
		/// 0 to 2, so it accepts the four-element plane array.
		/// </summary>
		internal static double vector3d_magnitude(double[] vctr)
		{
			double result;
			int ix = 0;
			int iy = 1;
			int iz = 2;
			result = PeMath2.zabs(PeMath2.zabs(vctr[ix], vctr[iy]), vctr[iz]);
			return result;
		}
		/// <summary>
		/// Scans columns 0 and 1 of the first npoints rows, starting from sentinels of ±1e100.
		/// npoints of 0 leaves the sentinels in place, and a single point sets both the minimum and
		/// the maximum.
		/// </summary>
		internal static void pe_xyminmax_from_coordarray(double[,] coord, int npoints, double[] xymin, double[] xymax)
		{
			xymin[0] = 1E+100;
			xymin[1] = 1E+100;
			xymax[0] = -1E+100;
			xymax[1] = -1E+100;
			for (int i = 0; i < npoints; i++)
			{
				double px = coord[i, 0];
				double py = coord[i, 1];
				if (px < xymin[0])
				{
					xymin[0] = px;
				}
				if (py < xymin[1])
				{
					xymin[1] = py;
				}
				if (px > xymax[0])
				{
					xymax[0] = px;
				}
				if (py > xymax[1])
				{
					xymax[1] = py;
				}
			}
		}
	}
}
