/*
 * Projects longitude and latitude to x/y and back for a five-armed star map centred on the north
 * pole. Points with latitude at or above zero use plain polar equidistant distance, rho = (π/2 −
 * lat)·q. Southern points are placed on the arm nearest to them, with arms centred at 0°, ±72° and
 * ±144°. On an ellipsoid, latitude is converted to the rectifying value mu before projecting and
 * back afterwards, with q from PeMath.rect_r; on a sphere, sph[0] is used directly as q. Both
 * directions rotate the plane by parm[14], shift longitude by parm[2], and return n_in for any
 * non-negative n_in.
 */
using System;
namespace ESRI.ArcGIS.PE {
internal class PePrjBerghausStarNP {
internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
	double lam0, phi1, lon, lat, fe, fn, cp0, sp0, rho, lam, phi, q;
	double ta, tp, delta_phi, star, s, c, M;
	double x, y, dl, t, colat, d2r;
	double[] rcoefs=new double[18];
	int n, count;

	lam0 = sph[0];
	phi1 = sph[1];

	fe = parm[2];
	// parm[14], wrapped by PeMath.delta, is the angle by which the finished x/y are rotated.
	fn = PeMath.delta(parm[14]);

/* compute radius of curvature at standard latitude */
	if (PeMacros.PE_SPHERE(phi1)) {
		q =lam0;
	} else {
    q = PeMath.rect_r (lam0, phi1);
		// Forward passes 1 here and inverse passes 2, each before its matching mu conversion.
		PeMath3.mu_rectifying_constants (phi1, rcoefs, 1);
	}
/* constants needed for the projection */
	d2r = Math.PI / 180.0;
	// 36° and 108° are the midpoints between the arm centres 0°, 72° and 144°, so they select the
	// nearest arm.
	ta = 36.0 * d2r;
	tp = 108.0 * d2r;

	cp0 = PeMath2.cos (fn);
	sp0 = PeMath2.sin (fn);

	count = 0;
	for (n=0;n<n_in;n++) {
		lat =coord[n,1];
		// parm[2] is removed from the longitude first, and the result is wrapped by PeMath.delta.
		lon = PeMath.delta (coord[n,0]-fe);

		if (PeMacros.PE_SPHERE(phi1)) {} else {
			/* convert to mu */
			lat = PeMath3.phi_to_mu_wconst (phi1,lat,rcoefs);
		}
		rho =(Math.PI / 2.0-lat)*q;
		// For example, lat = 60° gives rho = π/6·q, about 0.5236·q, and at lon = 0 the point lands
		// at y = −rho.
		if (lat >= 0.0) {
			/* no singularities for northern hemisphere */
			/* radial coordinate simple calc */
			x = rho * PeMath2.sin (lon);
			y = -rho * PeMath2.cos (lon);
		} else { /* southern hemisphere */
			/* first determine the longitude of the nearest star point */
			delta_phi = PeMacros.PE_ABS (lon);
			// For example, lon = 100° lies past 36° but within 108°, so star = +72°; lon = −150°
			// gives star = −144°.
			if (delta_phi <= ta)
				star = 0.0;
			else if (delta_phi <= tp)
				star = PeMacros.PE_SGN (72.0 * d2r, lon);
			else
				star = PeMacros.PE_SGN (144.0 * d2r, lon);
			c = 2.0 * PeMath2.cos (star) - PeMath2.cos (lon);
			s = PeMath2.sin (lon) - 2.0 * PeMath2.sin (star);
			dl = lon - star;
			t = Math.PI * PeMath2.sin (dl);
			M = 5.0 - 4.0 * PeMath2.cos (dl);
			colat = Math.PI / 2.0 - lat;
			y = q * (-Math.PI * s * PeMath2.sin (dl) - c * Math.Sqrt (colat * colat * M - t * t)) / M;
			// When c is zero the x formula below would divide by zero, so x falls back to rho with
			// the sign of sin(star).
			if (PeMacros.PE_EQ (c, 0.0))
				x = rho * PeMacros.PE_SGN (1.0, PeMath2.sin (star));
			else
				x = (q * Math.PI * PeMath2.sin (dl) + y * s) / c;
		}
		// Rotates x/y counterclockwise by fn; inverse undoes this with the transposed rotation.
		lam=cp0*x-sp0*y;
		phi=sp0*x+cp0*y;
		coord[n,0] = lam;
		coord[n,1] = phi;
		count += 1 ;
		}

	return count;
	}
internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {

	double fe, fn, lam0, phi1, lat, lon, cp0, sp0;
	double x, y, h, k, l, q, hq, d2r;
	double[] rcoefs=new double[18];
	int n, count;
	double lat0, ta, tp, delta_phi;
	double s, t, u, v, w, root, den, lon1, lon2, star, ci, si;

	fe = parm[2];
	fn = PeMath.delta (parm[14]);

	count = 0;

	lam0 = sph[0];
	phi1 = sph[1];

	if (PeMacros.PE_SPHERE(phi1)) {
		q = lam0;
	} else {
		q = PeMath.rect_r (lam0, phi1);
		PeMath3.mu_rectifying_constants (phi1, rcoefs, 2);
	}
	cp0 = PeMath2.cos(fn);
	sp0 = PeMath2.sin(fn);

	d2r = Math.PI / 180.0;
	ta = 36.0 * d2r;
	tp = 108.0 * d2r;
	// hq = π/2·q, so lat0 = π/2·(1 − h/hq) is π/2 at h = 0, 0 at h = hq, and −π/2 at h = 2·hq.
	hq = Math.PI / 2.0 * q;

	for (n = 0; n < n_in; n++) {
		x = coord[n,0];
		y = coord[n,1];

		h = PeMath2.zabs (x, y);
		// The origin maps to the pole with longitude 0, before parm[2] is added back.
		if (PeMacros.PE_EQ(h, 0)) {
			lat = Math.PI / 2.0;
			lon = 0.0;
		} else {
			// The rotation is undone only after h is measured, since rotation does not change the
			// distance from the origin; it is skipped when fn is zero.
			if (!PeMacros.PE_ZERO(fn)) {
				k=cp0*x+sp0*y;
				l=-sp0*x+cp0*y;
				x = k;
				y = l;
				}
			lat0 = Math.PI / 2.0 * (1.0  - h / hq);
			if (lat0 >= 0) {
				/* no singularities for northern hemisphere */
				lon = Math.Atan2 (x, -y);
			} else { /* southern hemisphere */
				/* nearest star point from the first longitude estimate */
				lon = Math.Atan2 (x,-y);
				delta_phi = PeMacros.PE_ABS (lon);
				if (delta_phi <= ta)
					star = 0.0;
				else if (delta_phi <= tp)
					star = PeMacros.PE_SGN (72.0 * d2r, lon);
				else
					star = PeMacros.PE_SGN (144.0 * d2r, lon);
				// (si, ci) is the point at distance q·π from the origin in the arm's direction,
				// using the same x = sin, y = −cos convention as forward.
				si = q*Math.PI*PeMath2.sin (star);
				ci = -q*Math.PI*PeMath2.cos (star);
				// If the point has the same x as that arm point, the slope would divide by zero,
				// so the first atan2 estimate is kept.
				if (PeMacros.PE_ZERO (si-x))
					lon = Math.Atan2 (x,-y);
				else {
					s = (ci-y)/(si-x);	/* calc slope */
					t = s*s;
					u = 2.0*PeMath2.cos (star);
					v = 2.0*PeMath2.sin (star);
					w = -u - v*s;
					// The two acos candidates are the roots along the line of slope s. The arm, or
					// the sign of s for the 0° arm, decides which root is used, and that root is
					// then turned into π − lon or π + lon depending on whether its sign equals the
					// sign of x.
					root = s*Math.Sqrt (1.0 - (u + s*(v - 1.0))*(u + s + v*s));
					den = 1.0 + t;
					lon1 = Math.Acos ((w + root)/den);
					lon2 = Math.Acos ((w - root)/den);
					if (PeMacros.PE_ZERO (star))
						lon = (s >= 0.0) ? lon2 : lon1;
					else
						lon = (star > 0.0) ? lon1 : lon2;
					/* choose correct longitude */
					if (PeMacros.PE_SGN(1, lon) == PeMacros.PE_SGN(1, x))
					{
						lon = PeMath.delta (Math.PI - lon);
					}
					else
					{
						lon = PeMath.delta (Math.PI + lon);
					}
				}
			} /* lat0 < 0 */
			// In both hemispheres latitude comes only from the radial distance; on an ellipsoid
			// that mu value is converted back to geodetic latitude.
			if (PeMacros.PE_SPHERE(phi1)) {
				lat = lat0;
			} else {
				lat = PeMath3.mu_to_phi_wconst (phi1,lat0,rcoefs);
			}
		} /* h != 0 */

		coord[n,1] = (lat);
		// Adds back the parm[2] shift that forward removed.
		coord[n,0] = PeMath.delta (lon + fe);
		count += 1;
	}

	return count;
}
}
}
