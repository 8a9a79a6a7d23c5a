/*
 * Projects geographic coordinates in radians to Lambert azimuthal equal-area x/y and back, for a
 * sphere or an ellipsoid. The polar, equatorial or oblique formulas are chosen by the latitude of
 * origin, parm[6]. constants precomputes values for the spheroid into a double array; forward and
 * inverse take that array as dconst, or build it themselves when dconst is null. The ellipsoidal
 * form works on the authalic latitude, converted with 18 series constants stored from index 8.
 * Both directions overwrite coord in place and return the number of points processed.
 */
using System;

namespace ESRI.ArcGIS.PE
{
        /// <exclude/>
    internal class PePrjLambertAzimuthalEqualArea
    {
        /// <summary>
        /// Every input point is projected and counted. In the equatorial and oblique aspects, the
        /// point opposite the origin gets NaN for both coordinates rather than being skipped.
        /// </summary>
        internal static int forward(double[] sph, double[] parm, int n_in,
		double[,] coord, int[] iconst, double[] dconst)
        {
            double a, e, lon_coord, lat_coord, lon_zero, lat_zero;
            double lon_wrap, sin_phi, cos_phi, cos_delta_lon;
            double cos_beta, sin_beta, coslat0, sinlat0, den, radius_p_b = 0.0;
            double Rq, q = 0.0;
            double[] d1 = null;
            PeConstants consts = null;

	    a = sph[0];
	    e = sph[1];
	    lon_zero = parm[2];
	    lat_zero = parm[6];

	    /* Get any cached constants */
	    if ( dconst == null )
	    {
		consts = constants(sph, parm);
		if ( consts == null )
		{
                    return 0;
                }
                // Sphere layout: [0] is 2a, [1] and [2] are the cosine and sine of the origin
                // latitude. The ellipsoid layout is set out in constants.
                dconst = consts.getDvals();
                iconst = consts.getIvals();
            }
            if (PeMacros.PE_SPHERE(e))
            {
                Rq = dconst[0];
                coslat0 = dconst[1];
                sinlat0 = dconst[2];
            }
            else
            {
                Rq = dconst[1];
                radius_p_b = dconst[2];
                coslat0 = dconst[4];
                sinlat0 = dconst[5];
                q = dconst[6];
                // The authalic-latitude constants follow the first eight values and are copied out
                // for phi_to_beta_wconst.
                d1 = new double[dconst.Length - 8];
                System.Array.Copy(dconst, 8, d1, 0, (dconst.Length - 8));
            }
            int n = 0;
            for (int i = 0; i < n_in; i++)
            {
                lat_coord = coord[i, 1];
                // The longitude is measured from the central meridian and passed through
                // PeMath.delta before any trigonometry.
                lon_wrap = coord[i, 0] - lon_zero;
                lon_wrap = PeMath.delta(lon_wrap);

                if (PeMacros.PE_SPHERE(e))
                {		/* spherical form */
                    if (PeMacros.PE_EQ(lat_zero, PeDefs.PE_PI2))
                    {	/* north pole case */
                        // Polar sphere: the radial distance is 2a sin(π/4 − φ/2). At φ = 0, den ≈
                        // 1.414a, and λ = 0 gives x = 0, y = −1.414a.
                        den = Rq * Math.Sin(PeDefs.PE_PI4 - 0.5 * lat_coord);
                        lon_coord = den * Math.Sin(lon_wrap);
                        lat_coord = -den * Math.Cos(lon_wrap);
                    }
                    else if (PeMacros.PE_EQ(lat_zero, -PeDefs.PE_PI2))
                    {	/* south pole case */
                        // Using cosine here sends the south pole to zero radius, and y keeps a
                        // positive sign.
                        den = Rq * Math.Cos(PeDefs.PE_PI4 - 0.5 * lat_coord);
                        lon_coord = den * Math.Sin(lon_wrap);
                        lat_coord = den * Math.Cos(lon_wrap);
                    }
                    else if (PeMacros.PE_ZERO(lat_zero))
                    {		/* equatorial case */
                        cos_phi = Math.Cos(lat_coord);
                        sin_phi = Math.Sin(lat_coord);
                        // Equatorial sphere: the scale is k = sqrt(2/(1 + cos φ cos λ)). φ = 0
                        // with λ = π/2 gives k = √2, so x = 1.414a and y = 0. den is zero only
                        // opposite the origin.
                        den = 1.0 + cos_phi * Math.Cos(lon_wrap);
                        if (!PeMacros.PE_ZERO(den))
                        {
                            den = Math.Sqrt(2.0 / den);
                            lon_coord = a * den * cos_phi * Math.Sin(lon_wrap);
                            lat_coord = a * den * sin_phi;
                        }
                        else
                        {
                            lon_coord = lat_coord = Double.NaN;
                        }
                    }
                    else
                    {		/* Oblique case */
                        cos_phi = Math.Cos(lat_coord);
                        sin_phi = Math.Sin(lat_coord);
                        cos_delta_lon = Math.Cos(lon_wrap);
                        // The oblique denominator adds the origin-latitude terms sin lat0 sin φ
                        // and cos lat0 cos φ cos λ.
                        den = 1.0 + sinlat0 * sin_phi + coslat0 * cos_phi * cos_delta_lon;
                        if (!PeMacros.PE_ZERO(den))
                        {
                            den = Math.Sqrt(2.0 / den);
                            lon_coord = a * den * cos_phi * Math.Sin(lon_wrap);
                            lat_coord = a * den * (coslat0 * sin_phi - sinlat0 * cos_phi * cos_delta_lon);
                        }
                        else
                        {
                            lon_coord = lat_coord = Double.NaN;
                        }
                    }
                }
                else
                {		/* elliptical form */
                    double beta;

                    // The ellipsoid replaces φ with the authalic latitude β. The polar aspects
                    // then reuse the spherical formulas, with Rq equal to twice the authalic
                    // radius.
                    beta = PeMath3.phi_to_beta_wconst(e, lat_coord, d1);
                    if (PeMacros.PE_EQ(lat_zero, PeDefs.PE_PI2))
                    {	/* North polar aspect */
                        den = Rq * Math.Sin(PeDefs.PE_PI4 - 0.5 * beta);
                        lon_coord = den * Math.Sin(lon_wrap);
                        lat_coord = -den * Math.Cos(lon_wrap);
                    }
                    else if (PeMacros.PE_EQ(lat_zero, -PeDefs.PE_PI2))
                    {	/* South polar aspect */
                        den = Rq * Math.Cos(PeDefs.PE_PI4 - 0.5 * beta);
                        lon_coord = den * Math.Sin(lon_wrap);
                        lat_coord = den * Math.Cos(lon_wrap);
                    }
                    else if (PeMacros.PE_ZERO(lat_zero))
                    {		/* equatorial case */
                        sin_beta = Math.Sin(beta);   /* needed for lat_coord */
                        cos_beta = Math.Cos(beta);  /* needed for lon_coord */
                        cos_delta_lon = Math.Cos(lon_wrap);
                        den = 1.0 + cos_beta * cos_delta_lon;
                        if (!PeMacros.PE_ZERO(den))
                        {
                            den = Math.Sqrt(2.0 / den);
                            lon_coord = a * den * cos_beta * Math.Sin(lon_wrap);
                            // x scales with a, while y scales with radius_p_b, the squared
                            // authalic radius divided by a.
                            lat_coord = radius_p_b * den * sin_beta;
                        }
                        else
                        {
                            lon_coord = lat_coord = Double.NaN;
                        }
                    }
                    else
                    {		/* Oblique case */
                        cos_beta = Math.Cos(beta);
                        sin_beta = Math.Sin(beta);
                        cos_delta_lon = Math.Cos(lon_wrap);
                        den = 1.0 + sinlat0 * sin_beta + coslat0 * cos_beta * cos_delta_lon;
                        if (!PeMacros.PE_ZERO(den))
                        {
                            den = Math.Sqrt(2.0 / den);
                            // q stretches x and divides y by the same factor. With q = 1 and an
                            // origin at the equator, this reduces to the equatorial formulas.
                            lon_coord = a * q * den * cos_beta * Math.Sin(lon_wrap);
                            lat_coord = radius_p_b / q * den * (coslat0 * sin_beta -
                                                                          sinlat0 * cos_beta * cos_delta_lon);
                        }
                        else
                        {
                            lon_coord = lat_coord = Double.NaN;
                        }
                    }
                }
                coord[i, 0] = lon_coord;
                coord[i, 1] = lat_coord;
                n++;
            }
            return (n);
        }

        /// <summary>
        /// Every point is counted. The ellipsoidal branches read cos and sin of the authalic origin
        /// latitude as coslat0 and sinlat0.
        /// </summary>
        internal static int inverse(double[] sph, double[] parm, int n_in,
            double[,] coord, int[] iconst, double[] dconst)
        {


            double a, e, lat_coord, lon_coord, lon0, lat_zero, lon_wrap, lat, rho;
            double ce, sin_ce, cos_ce;
            double sinlat0, coslat0;
            double radius_p = 0.0, Rq, rq = 0.0, ab_div_a2 = 0.0;	/* Variables used in elliptical form */
            double den;
            double[] d1 = null;
            PeConstants consts = null;

            a = sph[0];
            e = sph[1];

            lon0 = parm[2];
            lat_zero = parm[6];

            /* Get any cached constants */
            if (dconst == null)
            {
                consts = constants(sph, parm);
                if (consts == null)
                {
                    return 0;
                }
                dconst = consts.getDvals();
                iconst = consts.getIvals();
            }

            //Retrieve information from iconst and dconst
            if (PeMacros.PE_SPHERE(e))
            {
                Rq = dconst[0];
                coslat0 = dconst[1];
                sinlat0 = dconst[2];
            }
            else
            {
                radius_p = dconst[0];
                Rq = dconst[1];
                ab_div_a2 = dconst[3];
                coslat0 = dconst[4];
                sinlat0 = dconst[5];
                rq = dconst[7];
                d1 = new double[dconst.Length - 8];
                System.Array.Copy(dconst, 8, d1, 0, (dconst.Length - 8));
            }

            int n = 0;
            for (int i = 0; i < n_in; i++)
            {
                lon_coord = coord[i, 0];
                lat_coord = coord[i, 1];

                if (PeMacros.PE_SPHERE(e))
                {
                    // rho equal to zero is the projection centre, which is returned directly so
                    // rho is never used as a divisor below.
                    rho = PeMath2.zabs(lon_coord, lat_coord);
                    if (PeMacros.PE_ZERO(rho))
                    {
                        lat = lat_zero;
                        lon_wrap = 0.0;
                    }
                    else
                    {
                        // ce is the angular distance from the centre, 2 asin(rho/Rq); the ratio is
                        // clamped to 1 so points slightly beyond the disc give π instead of NaN.
                        // rho = 0.7071·Rq gives ce = π/2, and the north-pole case then gives lat =
                        // 0, matching the forward example.
                        ce = rho / Rq;
                        if (ce > 1.0) ce = 1.0;
                        ce = 2.0 * Math.Asin(ce);
                        if (PeMacros.PE_EQ(lat_zero, PeDefs.PE_PI2))
                        {	/* north pole case */
                            lat = Math.Asin(Math.Cos(ce));
                            // Taking atan2 with −y undoes the forward step's −den cos λ.
                            lon_wrap = Math.Atan2(lon_coord, -lat_coord);
                        }
                        else if (PeMacros.PE_EQ(lat_zero, -PeDefs.PE_PI2))
                        {	/* south pole case */
                            lat = Math.Asin(-Math.Cos(ce));
                            lon_wrap = Math.Atan2(lon_coord, lat_coord);
                        }
                        else if (PeMacros.PE_ZERO(lat_zero))
                        {		/* equatorial case */
                            sin_ce = Math.Sin(ce);
                            lat = Math.Asin(lat_coord * sin_ce / rho);
                            lon_wrap = Math.Atan2(lon_coord * sin_ce, rho * Math.Cos(ce));
                        }
                        else
                        {		/* Oblique case */
                            sin_ce = Math.Sin(ce);
                            cos_ce = Math.Cos(ce);
                            // The oblique case takes sine and cosine directly from lat_zero rather
                            // than from dconst.
                            sinlat0 = Math.Sin(lat_zero);
                            coslat0 = Math.Cos(lat_zero);
                            lat = Math.Asin(cos_ce * sinlat0 + lat_coord * sin_ce * coslat0 / rho);
                            lon_wrap = Math.Atan2(lon_coord * sin_ce, rho * coslat0 * cos_ce - lat_coord * sinlat0 * sin_ce);
                        }
                    }
                }
                else
                {
                    rho = PeMath2.zabs(lon_coord, lat_coord);
                    if (PeMacros.PE_ZERO(rho))
                    {
                        lat = lat_zero;
                        lon_wrap = 0.0;
                    }
                    else if (PeMacros.PE_EQ(lat_zero, PeDefs.PE_PI2))
                    {	/* Polar aspect */
                        // Polar ellipsoid: sin β = 1 − (rho/Rp)²/2, with the half-square capped at
                        // 2 to keep asin in range. rho = Rp gives 0.5, so β = 30° before
                        // conversion back to geodetic latitude.
                        den = rho / radius_p;
                        den *= 0.5 * den;
                        if (den > 2.0) den = 2.0;
                        lat = Math.Asin(1.0 - den);
                        lat = PeMath3.beta_to_phi_wconst(e, lat, d1);
                        lon_wrap = Math.Atan2(lon_coord, -lat_coord);
                    }
                    else if (PeMacros.PE_EQ(lat_zero, -PeDefs.PE_PI2))
                    {	/* South polar aspect */
                        den = rho / radius_p;
                        den *= 0.5 * den;
                        if (den > 2.0) den = 2.0;
                        lat = -Math.Asin(1.0 - den);
                        lat = PeMath3.beta_to_phi_wconst(e, lat, d1);
                        lon_wrap = Math.Atan2(lon_coord, lat_coord);
                    }
                    else if (PeMacros.PE_ZERO(lat_zero))
                    {		/* equatorial case */
                        // Undoes the forward scaling: x is divided by a/Rp and y multiplied by it,
                        // before the same angular inversion against Rq.
                        rho = PeMath2.zabs(lon_coord / ab_div_a2, ab_div_a2 * lat_coord);
                        den = rho / Rq;
                        if (den > 1.0) den = 1.0;
                        den = 2.0 * Math.Asin(den);
                        double sin_q = Math.Sin(den);
                        double cos_q = Math.Cos(den);
                        lat = Math.Asin(ab_div_a2 * lat_coord * sin_q / rho);
                        lat = PeMath3.beta_to_phi_wconst(e, lat, d1);
                        lon_wrap = Math.Atan2(lon_coord * sin_q, ab_div_a2 * rho * cos_q);
                    }
                    else
                    {		/* Oblique case */
                        // The oblique case undoes the forward q scaling through rq, which is
                        // q·a/Rp.
                        rho = PeMath2.zabs(lon_coord / rq, rq * lat_coord);
                        den = rho / Rq;
                        if (den > 1.0) den = 1.0;
                        den = 2.0 * Math.Asin(den);
                        double sin_q = Math.Sin(den);
                        double cos_q = Math.Cos(den);

                        lat = Math.Asin(cos_q * sinlat0 + rq * lat_coord * sin_q * coslat0 / rho);
                        lat = PeMath3.beta_to_phi_wconst(e, lat, d1);
                        lon_wrap = Math.Atan2(lon_coord * sin_q,
                                  rq * (rho * cos_q * coslat0 - rq * lat_coord * sin_q * sinlat0));
                    }
                }
                coord[i, 1] = lat;
                // The central meridian is added back, and the sum goes through PeMath.delta.
                coord[i, 0] = PeMath.delta(lon_wrap + lon0);
                n++;
            }
            return n;

        }



        /// <summary>
        /// Builds ivals = {2, numd} and a dvals array of 3 values for a sphere or 26 for an
        /// ellipsoid.
        /// </summary>
        static internal PeConstants constants(double[] sph, double[] parm)
        {

            PeConstants constants = new PeConstants();
            //Values used and computed
            double a = sph[0];
            double es = sph[1];
            double lat_coord = parm[6];
            double radius_g, nq, sin_phi, cos_phi, beta, sin_beta, cos_beta;
            double radius_p, Rq, rq;
            double ab_div_a2, q, radius_p_b;
            double[] d1;

            /* Store number of parameters in ivals,dvals */
            int numi = 2;
            int numd = PeMacros.PE_SPHERE(es) ? 3 : 26;
            constants.ivals = new int[numi];
            constants.dvals = new double[numd];

            constants.ivals[0] = numi;
            constants.ivals[1] = numd;

            /* Spherical form of Lambert Azimuthal Equal-Area */
            if (PeMacros.PE_SPHERE(es))
            {
                radius_g = 2.0 * a;
                cos_phi = Math.Cos(lat_coord);
                sin_phi = Math.Sin(lat_coord);
                constants.dvals[0] = radius_g;
                constants.dvals[1] = cos_phi;
                constants.dvals[2] = sin_phi;
            }

            /* Ellipsoidal form of Lambert Azimuthal Equal-Area */
            else
            {

                /* Ellipsoidal to Authalic Conversion constants */
                d1 = new double[constants.dvals.Length - 8];
                // The 18 authalic constants are computed first because phi_to_beta_wconst below
                // needs them, then copied into dvals from index 8.
                PeMath3.beta_authalic_constants(es, d1, 0);
                System.Array.Copy(d1, 0, constants.dvals, 8, d1.Length);

                //Constants require for special case at poles.
                radius_p = PeMath.auth_r(a, es);
                radius_p_b = radius_p / a * radius_p;   // avoid underflow
                // Rq is twice the authalic radius, in the same place the sphere uses 2a.
                Rq = 2.0 * radius_p;
                ab_div_a2 = a / radius_p;

                /* Constants required for general LAME */
                beta = PeMath3.phi_to_beta_wconst(es, lat_coord, d1);
                cos_beta = Math.Cos(beta);
                sin_beta = Math.Sin(beta);

                // q stays 0 for a polar origin, where only the polar branches run and none of them
                // reads q. It is 1 at the equator; otherwise it is cos φ0 / w divided by cos β0.
                q = 0.0;
                if (!PeMacros.PE_EQ(PeMacros.PE_ABS(lat_coord), PeDefs.PE_PI2))
                {
                    if (PeMacros.PE_ZERO(lat_coord)) q = 1.0;
                    else
                    {
                        nq = Math.Cos(lat_coord) / PeMath.w(es, lat_coord);
                        q = nq / cos_beta;
                    }
                }
                rq = q * ab_div_a2;
                constants.dvals[0] = radius_p;
                constants.dvals[1] = Rq;
                constants.dvals[2] = radius_p_b;
                constants.dvals[3] = ab_div_a2;
                // Indices 4 and 5 hold the cosine and sine of the authalic origin latitude, which
                // forward and inverse read as coslat0 and sinlat0.
                constants.dvals[4] = cos_beta;
                constants.dvals[5] = sin_beta;
                constants.dvals[6] = q;
                constants.dvals[7] = rq;
            }

           return constants;
        }


        /// <summary>
        /// Registers forward, inverse and constants under the Lambert_Azimuthal_Equal_Area name.
        /// </summary>
        internal static PeProjListEntry vector =
          new PeProjListEntry(43033, "ESRI", "10.1.0", "Lambert_Azimuthal_Equal_Area", new PeProjectionFunction(forward),
                              new PeProjectionFunction(inverse), new PePCSConstFunction(constants));


    }


}
