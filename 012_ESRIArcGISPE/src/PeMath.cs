using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Geodesy helpers of the engine. Angles are in radians; a spheroid is given by its semi-major
	/// axis a and its eccentricity squared e2, as in the sph[] arrays the projections receive.
	/// </summary>
	class PeMath
	{
		/// <summary>A quarter step, used as a step in degrees by some horizon generators.</summary>
		internal const double PE_QUARTER = 0.25;

		/// <summary>Wraps an angle into [-π, π].</summary>
		internal static double delta(double x)
		{
			if (x >= -PeDefs.PE_PI && x <= PeDefs.PE_PI)
				return x;
			x = fmod(x + PeDefs.PE_PI, PeDefs.PE_2PI);
			if (x < 0.0)
				x += PeDefs.PE_2PI;
			return x - PeDefs.PE_PI;
		}

		/// <summary>Wraps an angle into [center - π, center + π].</summary>
		internal static double delta_center(double x, double center)
		{
			return center + delta(x - center);
		}

		/// <summary>Remainder with the sign of x, as the C library's fmod.</summary>
		internal static double fmod(double x, double y)
		{
			return x % y;
		}

		/// <summary>sqrt(1 - e2 sin²φ).</summary>
		internal static double w(double e2, double phi)
		{
			double s = Math.Sin(phi);
			return Math.Sqrt(1.0 - e2 * s * s);
		}

		/// <summary>Radius of curvature in the prime vertical.</summary>
		internal static double n(double a, double e2, double phi)
		{
			return a / w(e2, phi);
		}

		/// <summary>Radius of curvature in the meridian.</summary>
		internal static double m(double a, double e2, double phi)
		{
			double ww = w(e2, phi);
			return a * (1.0 - e2) / (ww * ww * ww);
		}

		private static double third_flattening(double e2)
		{
			double b = Math.Sqrt(1.0 - e2);
			return (1.0 - b) / (1.0 + b);
		}

		/// <summary>Meridian arc length from the equator to φ (Helmert's series).</summary>
		internal static double q(double a, double e2, double phi)
		{
			double nn = third_flattening(e2);
			double n2 = nn * nn, n3 = n2 * nn, n4 = n3 * nn;
			return a / (1.0 + nn) * ((1.0 + n2 / 4.0 + n4 / 64.0) * phi
				- (1.5 * nn - 3.0 / 16.0 * n3) * Math.Sin(2.0 * phi)
				+ (15.0 / 16.0 * n2 - 15.0 / 64.0 * n4) * Math.Sin(4.0 * phi)
				- 35.0 / 48.0 * n3 * Math.Sin(6.0 * phi)
				+ 315.0 / 512.0 * n4 * Math.Sin(8.0 * phi));
		}

		/// <summary>Length of a quarter meridian.</summary>
		internal static double q90(double a, double e2)
		{
			return q(a, e2, PeDefs.PE_PI2);
		}

		/// <summary>Rectifying radius: a sphere with the same meridian length.</summary>
		internal static double rect_r(double a, double e2)
		{
			return q90(a, e2) / PeDefs.PE_PI2;
		}

		/// <summary>Geodetic to rectifying latitude.</summary>
		internal static double phi_to_mu(double e2, double phi)
		{
			if (e2 == 0.0) return phi;
			return PeDefs.PE_PI2 * q(1.0, e2, phi) / q90(1.0, e2);
		}

		/// <summary>Rectifying to geodetic latitude.</summary>
		internal static double mu_to_phi(double e2, double mu)
		{
			if (e2 == 0.0) return mu;
			double nn = third_flattening(e2);
			double n2 = nn * nn, n3 = n2 * nn, n4 = n3 * nn;
			return mu
				+ (1.5 * nn - 27.0 / 32.0 * n3) * Math.Sin(2.0 * mu)
				+ (21.0 / 16.0 * n2 - 55.0 / 32.0 * n4) * Math.Sin(4.0 * mu)
				+ 151.0 / 96.0 * n3 * Math.Sin(6.0 * mu)
				+ 1097.0 / 512.0 * n4 * Math.Sin(8.0 * mu);
		}

		/// <summary>Geodetic to conformal latitude.</summary>
		internal static double phi_to_chi(double e2, double phi)
		{
			if (e2 == 0.0 || Math.Abs(phi) >= PeDefs.PE_PI2) return phi;
			double e = Math.Sqrt(e2);
			double es = e * Math.Sin(phi);
			return 2.0 * Math.Atan(Math.Tan(PeDefs.PE_PI4 + phi / 2.0) *
				Math.Pow((1.0 - es) / (1.0 + es), e / 2.0)) - PeDefs.PE_PI2;
		}

		/// <summary>Conformal to geodetic latitude (fixed-point iteration).</summary>
		internal static double chi_to_phi(double e2, double chi)
		{
			if (e2 == 0.0 || Math.Abs(chi) >= PeDefs.PE_PI2) return chi;
			double e = Math.Sqrt(e2);
			double t = Math.Tan(PeDefs.PE_PI4 + chi / 2.0);
			double phi = chi;
			for (int i = 0; i < 30; i++)
			{
				double es = e * Math.Sin(phi);
				double next = 2.0 * Math.Atan(t * Math.Pow((1.0 + es) / (1.0 - es), e / 2.0)) - PeDefs.PE_PI2;
				if (Math.Abs(next - phi) < 1e-15) return next;
				phi = next;
			}
			return phi;
		}

		/// <summary>Authalic q(φ) (2 sin φ on a sphere).</summary>
		internal static double qa(double e2, double phi)
		{
			double s = Math.Sin(phi);
			if (e2 == 0.0) return 2.0 * s;
			double e = Math.Sqrt(e2);
			return (1.0 - e2) * (s / (1.0 - e2 * s * s) - (1.0 / (2.0 * e)) * Math.Log((1.0 - e * s) / (1.0 + e * s)));
		}

		/// <summary>Geodetic to authalic latitude.</summary>
		internal static double phi_to_beta(double e2, double phi)
		{
			if (e2 == 0.0) return phi;
			double r = qa(e2, phi) / qa(e2, PeDefs.PE_PI2);
			return Math.Asin(Math.Max(-1.0, Math.Min(1.0, r)));
		}

		/// <summary>Radius of the sphere with the spheroid's surface area.</summary>
		internal static double auth_r(double a, double e2)
		{
			if (e2 == 0.0) return a;
			return a * Math.Sqrt(qa(e2, PeDefs.PE_PI2) / 2.0);
		}

		/// <summary>Geodetic to reduced (parametric) latitude.</summary>
		internal static double phi_to_eta(double e2, double phi)
		{
			if (Math.Abs(phi) >= PeDefs.PE_PI2) return phi;
			return Math.Atan(Math.Sqrt(1.0 - e2) * Math.Tan(phi));
		}

		/// <summary>Geodetic to geocentric latitude.</summary>
		internal static double phi_to_phig(double e2, double phi)
		{
			if (Math.Abs(phi) >= PeDefs.PE_PI2) return phi;
			return Math.Atan((1.0 - e2) * Math.Tan(phi));
		}

		/// <summary>Geocentric to geodetic latitude; an angle past a pole (up to ±π) keeps its quadrant.</summary>
		internal static double phig_to_phi(double e2, double phig)
		{
			if (Math.Abs(phig) == PeDefs.PE_PI2) return phig;
			return Math.Atan2(Math.Sin(phig), (1.0 - e2) * Math.Cos(phig));
		}

		/// <summary>Geodetic latitude, longitude and height to earth-centred X, Y, Z.</summary>
		internal static void curv_to_cart(double a, double e2, double lat, double lon, double h,
			PeDouble x, PeDouble y, PeDouble z)
		{
			double nu = n(a, e2, lat);
			double cl = Math.Cos(lat);
			x.val = (nu + h) * cl * Math.Cos(lon);
			y.val = (nu + h) * cl * Math.Sin(lon);
			z.val = (nu * (1.0 - e2) + h) * Math.Sin(lat);
		}

		/// <summary>Earth-centred X, Y, Z to geodetic latitude, longitude and height (Bowring).</summary>
		internal static void cart_to_curv(double a, double e2, double x, double y, double z,
			PeDouble lat, PeDouble lon, PeDouble h)
		{
			double p = Math.Sqrt(x * x + y * y);
			double lam = (p == 0.0) ? 0.0 : Math.Atan2(y, x);
			double b = a * Math.Sqrt(1.0 - e2);
			double ep2 = (b == 0.0) ? 0.0 : e2 / (1.0 - e2);
			double phi;
			if (p == 0.0)
			{
				phi = (z >= 0.0) ? PeDefs.PE_PI2 : -PeDefs.PE_PI2;
				lat.val = phi; lon.val = lam; h.val = Math.Abs(z) - b;
				return;
			}
			double theta = Math.Atan2(z * a, p * b);
			phi = Math.Atan2(z + ep2 * b * Math.Pow(Math.Sin(theta), 3), p - e2 * a * Math.Pow(Math.Cos(theta), 3));
			for (int i = 0; i < 3; i++)
			{
				double nu = n(a, e2, phi);
				double hh = p / Math.Cos(phi) - nu;
				phi = Math.Atan2(z, p * (1.0 - e2 * nu / (nu + hh)));
			}
			double nn = n(a, e2, phi);
			lat.val = phi;
			lon.val = lam;
			h.val = p / Math.Cos(phi) - nn;
		}

		/// <summary>
		/// Area on the spheroid between latitudes blat and tlat over a longitude width dlon.
		/// </summary>
		internal static double lune_surface_area(double a, double e2, double blat, double tlat, double dlon)
		{
			return 0.5 * a * a * dlon * Math.Abs(qa(e2, tlat) - qa(e2, blat));
		}

		/// <summary>
		/// Sets ccw to 1 when the triangle turns counter-clockwise and -1 when clockwise; nonzero
		/// gets 0 for a degenerate triangle and 1 otherwise.
		/// </summary>
		internal static void isccw(double x1, double y1, double x2, double y2, double x3, double y3,
			PeInteger ccw, PeInteger nonzero)
		{
			double cross = (x2 - x1) * (y3 - y1) - (y2 - y1) * (x3 - x1);
			ccw.val = (cross < 0.0) ? -1 : 1;
			nonzero.val = (cross == 0.0) ? 0 : 1;
		}

		/// <summary>True when (x, y) lies inside or on the triangle.</summary>
		internal static bool intriangle(double x1, double y1, double x2, double y2, double x3, double y3,
			double x, double y)
		{
			double d1 = (x2 - x1) * (y - y1) - (y2 - y1) * (x - x1);
			double d2 = (x3 - x2) * (y - y2) - (y3 - y2) * (x - x2);
			double d3 = (x1 - x3) * (y - y3) - (y1 - y3) * (x - x3);
			bool neg = d1 < 0.0 || d2 < 0.0 || d3 < 0.0;
			bool pos = d1 > 0.0 || d2 > 0.0 || d3 > 0.0;
			return !(neg && pos);
		}

		/// <summary>
		/// Root of func on [0, π/2] by Brent's method; the auxiliary-angle equations solved with it
		/// have their root there.
		/// </summary>
		internal static double zeroin(double[] args, PeMathFunc func)
		{
			double a = 0.0, b = PeDefs.PE_PI2;
			double fa = func(a, args), fb = func(b, args);
			if (fa == 0.0) return a;
			if (fb == 0.0) return b;
			double c = a, fc = fa, d = b - a, e = d;
			for (int iter = 0; iter < 100; iter++)
			{
				if ((fb > 0.0) == (fc > 0.0))
				{
					c = a; fc = fa; d = b - a; e = d;
				}
				if (Math.Abs(fc) < Math.Abs(fb))
				{
					a = b; b = c; c = a;
					fa = fb; fb = fc; fc = fa;
				}
				double tol = 2.0 * PeDefs.PE_EPS52 * Math.Abs(b) + 1e-15;
				double xm = 0.5 * (c - b);
				if (Math.Abs(xm) <= tol || fb == 0.0)
					return b;
				if (Math.Abs(e) >= tol && Math.Abs(fa) > Math.Abs(fb))
				{
					double s = fb / fa, p, q1;
					if (a == c)
					{
						p = 2.0 * xm * s; q1 = 1.0 - s;
					}
					else
					{
						double qq = fa / fc, r = fb / fc;
						p = s * (2.0 * xm * qq * (qq - r) - (b - a) * (r - 1.0));
						q1 = (qq - 1.0) * (r - 1.0) * (s - 1.0);
					}
					if (p > 0.0) q1 = -q1; else p = -p;
					if (2.0 * p < Math.Min(3.0 * xm * q1 - Math.Abs(tol * q1), Math.Abs(e * q1)))
					{
						e = d; d = p / q1;
					}
					else
					{
						d = xm; e = d;
					}
				}
				else
				{
					d = xm; e = d;
				}
				a = b; fa = fb;
				b += (Math.Abs(d) > tol) ? d : (xm > 0.0 ? tol : -tol);
				fb = func(b, args);
			}
			return b;
		}
	}
}
