/*
 * Computes the horizon of a projection given by a spheroid and by a center longitude, center
 * latitude and azimuth, as a polygon in geographic radians. horizonGCS derives a point (aa, dd),
 * its antipode as the center, and two endpoints at opposite longitudes. It returns either a
 * latitude/longitude rectangle or a band polygon. The band is built from geodesic semicircles
 * around the two endpoints and sideways offsets along the geodesic that joins them through the
 * center. The band is then projected with a temporary coordinate system so that stray vertices can
 * be pruned. makeHorizon packs the chosen kind, inclusive flag, replicate flag and points into a
 * single PeHorizon.
 */
namespace ESRI.ArcGIS.PE
{
    internal class PeHznHotineAzimuth
    {
        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            const double PI = 3.141592653589793;
            const double TWOPI = 6.283185307179586;
            const double HALFPI = 1.5707963267948966;
            const double QUARTERPI = 0.7853981633974483;
            const double THREEHALFPI = 4.71238898038469;
            // Sits just below HALFPI; a center latitude on a pole is moved to this value so that
            // the cos(latc) terms below stay nonzero.
            const double HALFPI_minus_DTOL = 1.5707961267948967;
            const double e = 2.718281828459045;
            const double degreesToRadians = 0.017453292519943295;
            // Step, in degrees, for both the semicircles and the side densification: 180 / 0.25
            // gives n = 720 steps and 90 / 0.25 gives nq = 360.
            const double edgeResOfCircle = 0.25;

            // sph holds the semi-major axis and the eccentricity squared; parm is read at indexes
            // 10, 11 and 7, and the same indexes are filled again when the temporary projection
            // parameters are built further down.
            double a = sph[0];
            double e2 = sph[1];
            double lonc = parm[10];
            double latc = parm[11];
            double azim = parm[7];
            int kind;
            int inclusive;
            // Stays 0 only on paths that never set it; each return path below assigns it first.
            int replicate = 0;
            int ns;
            double[,] arrayCoords = null;
            double[,] arrayCoords1 = null;

            // Correct range of input parameter longitude & azimuth values
            if (PeMacros.PE_EQ(PeMacros.PE_ABS(latc), HALFPI))
            {
                latc = PeMacros.PE_SGN(HALFPI_minus_DTOL, latc);
                lonc = latc > 0.0 ? PeMath.delta(azim + PI) : PeMath.delta(azim);
                azim = latc > 0.0 ? 0.0 : PI;
            }
            // Folds the azimuth into [-90°, 90°]: 120° becomes -60° and -135° becomes 45°. Both
            // ±90° map to +90°, and a south-pole PI folds to 0.
            azim = PeMath.delta(azim);
            // correct range for azimuth values
            if (PeMacros.PE_EQ(PeMacros.PE_ABS(azim), HALFPI))
            {
                azim = HALFPI;
            }
            else if (PeMacros.PE_ABS(azim) > HALFPI)
            {
                azim -= PeMacros.PE_SGN(PI, azim);
            }

            // sinc holds cos(latc) and cosc holds sin(latc); the formulas below depend on that
            // assignment.
            double sinc = System.Math.Cos(latc);
            double cosc = System.Math.Sin(latc);

            double k0 = System.Math.Sqrt(1.0 + e2 * sinc * sinc * sinc * sinc / (1.0 - e2));
            double z1 = k0 * a * System.Math.Sqrt(1.0 - e2) / (1.0 - e2 * cosc * cosc);
            double p = latc == 0.0 ? 0.0 : System.Math.Log(System.Math.Tan(QUARTERPI + PeMath.phi_to_chi(e2, latc) / 2.0));
            double q = k0 * p;
            double r = z1 / (a * sinc / PeMath.w(e2, latc));
            // r is clamped to at least 1 so that log(r + sqrt(r*r - 1)), an inverse hyperbolic
            // cosine, stays real; the clamp also keeps sin(azim)/r inside the range of Asin.
            r = r < 1.0 ? 1.0 : r;
            double f10 = System.Math.Log(r + System.Math.Sqrt(r * r - 1.0)) * PeMacros.PE_SGN(1.0, latc) - q;
            double o = System.Math.Asin(System.Math.Sin(azim) / r);
            double t = System.Math.Sinh(q + f10) * System.Math.Tan(o);
            // t is clamped to [-1, 1] so that Asin at the next line cannot return NaN.
            t = PeMacros.PE_ABS(t) > 1.0 ? (t < 0.0 ? -1.0 : 1.0) : t;
            // (aa, dd) is the derived point; 2*atan(e^bb) - HALFPI is the inverse Gudermannian of
            // bb, and chi_to_phi then converts that latitude with e2.
            double aa = PeMath.delta(lonc - System.Math.Asin(t) / k0);
            double bb = -f10 / k0;
            double cc = 2.0 * System.Math.Atan(System.Math.Pow(e, bb)) - HALFPI;
            double dd = PeMath.chi_to_phi(e2, cc);

            // When dd is zero and |o| is 90°, a fixed rectangle is returned: 358° of longitude
            // centered on ss and latitudes ±89°. With ss = 0 the span is -179° to 179° and
            // replicate is 3; with ss = 179.5° replicate is 2.
            if (PeMacros.PE_ZERO(dd) && PeMacros.PE_EQ(PeMacros.PE_ABS(o), HALFPI))
            {
                double ss = PeMath.delta(aa);
                // Large horizon
                arrayCoords1 = new double[2, 2];
                arrayCoords1[0, 0] = ss - 179.0 * degreesToRadians;
                arrayCoords1[0, 1] = -HALFPI + degreesToRadians;
                arrayCoords1[1, 0] = ss + 179.0 * degreesToRadians;
                arrayCoords1[1, 1] = HALFPI - degreesToRadians;

                if (PeMacros.PE_ABS(ss) <= 179.0 * degreesToRadians)
                {
                    replicate = 3;
                }
                else
                {
                    replicate = ss > 0.0 ? 2 : 1;
                }
                return makeHorizon(0, 1, replicate, 2, arrayCoords1);
            }

            // k = 1 - sqrt(1 - e2) equals the flattening, the same value handed to PeSpheroid
            // later; on a sphere k = 0, so the correction term in f24 vanishes.
            double k = 1.0 - System.Math.Sqrt(1.0 - e2);
            // Moves o 90° toward zero: o = 30° gives l = -60°, and o = -30° gives l = 60°. An l of
            // exactly -90° is then made +90°.
            double l = o - PeMacros.PE_SGN(HALFPI, o);
            l = PeMacros.PE_EQ(PeMacros.PE_ABS(l), HALFPI) ? l * PeMacros.PE_SGN(1.0, l) : l;
            // Cosines at exactly ±90° are set to 0 rather than left as tiny rounding residues.
            double f1 = PeMacros.PE_ABS(l) == HALFPI ? 0.0 : System.Math.Cos(l);
            double f2 = System.Math.Sin(l);
            double eta = PeMath.phi_to_eta(e2, dd);
            double f3 = PeMacros.PE_ABS(eta) == HALFPI ? 0.0 : System.Math.Cos(eta);
            double f4 = System.Math.Sin(eta);
            double m = f3 * f2;
            double mp = m * m;
            double ma = 1.0 - mp;
            double sqrtOneMinusM2 = System.Math.Sqrt(ma);
            double f13;
            // When m*m reaches 1 the division at the next step would be by zero, so f13 is set to
            // 0. Otherwise the ratio is clamped to [-1, 1] before Asin.
            if (sqrtOneMinusM2 == 0.0)
            {
                f13 = 0.0;
            }
            else
            {
                double ratio = f4 / sqrtOneMinusM2;
                ratio = PeMacros.PE_ABS(ratio) <= 1.0 ? ratio : (ratio > 0.0 ? 1.0 : -1.0);
                f13 = System.Math.Asin(ratio);
            }
            // f14, f15 and A are fixed inputs to a general formula. Because f15 = 0, f16 reduces
            // to atan2(sin l, -sin eta * cos l), and every term multiplied by f15 drops out of f24
            // and lat1.
            double f14 = HALFPI;
            double f15 = 0.0;
            double A = 1.0;
            double f16 = System.Math.Atan2(A * f2, f3 * f15 - f4 * A * f1);
            double f17 = k / 16.0 * ma * (4.0 + k * (4.0 - 3.0 * ma));
            double f18 = System.Math.Cos(2.0 * f13 + f14);
            double f23 = f18 * f18;
            double f24 = f16 - (1.0 - f17) * k * m * (f14 + f17 * A * (f18 + f17 * f15 * (-1.0 + 2.0 * f23)));
            double lon1 = PeMath.delta(aa + f24);
            // f17 is reused here: it now becomes (1 - k) * sqrt(m*m + (sin eta)^2), the run
            // argument of the lat1 atan2.
            f17 = f4 * A - f3 * f15 * f1;
            f17 *= f17;
            f17 = mp + f17;
            f17 = (1.0 - k) * System.Math.Sqrt(f17);
            double lat1 = System.Math.Atan2(f4 * f15 + f3 * A * f1, f17);
            // The second endpoint lies at the opposite longitude and the mirrored latitude. The
            // swap keeps lat1 non-negative: lon1 = 10°, lat1 = -30° becomes lon1 = -170°, lat1 =
            // 30°, lon2 = 10°, lat2 = -30°.
            double lon2 = PeMath.delta(lon1 + PI);
            double lat2 = -lat1;
            if (lat1 < 0.0)
            {
                double tmpLon = lon1;
                double tmpLat = lat1;
                lon1 = lon2;
                lat1 = lat2;
                lon2 = tmpLon;
                lat2 = tmpLat;
            }
            // The center is the antipode of (aa, dd).
            double lonCenter = PeMath.delta(aa + PI);
            double latCenter = -dd;

            PeDouble dist = new PeDouble();
            PeDouble az12 = new PeDouble();
            PeDouble az21 = new PeDouble();
            PeDouble az12b = new PeDouble();
            PeDouble az21b = new PeDouble();
            // The azimuths from these calls set where each semicircle starts and feed the
            // pole-detour and narrow-band tests; az12 also orients the offsets at the center.
            PeLineType.geodesic_distance(a, e2, lonCenter, latCenter, lon1, lat1, dist, az12, az21);
            PeLineType.geodesic_distance(a, e2, lonCenter, latCenter, lon2, lat2, dist, az12b, az21b);

            inclusive = 0;
            // Narrow case: the center is off the equator but within 1° of it, and az12 is zero.
            // The result is a two-corner rectangle, marked inclusive, spanning 358° of longitude
            // that leaves out the 2° around lonCenter, with latitudes ±88°.
            if (!PeMacros.PE_ZERO(latCenter) && PeMacros.PE_ZERO(az12.val) && PeMacros.PE_ABS(latCenter) <= degreesToRadians)
            {
                double step = degreesToRadians;
                ns = 2;
                arrayCoords1 = new double[ns, 2];
                kind = 0;
                inclusive = 1;

                if (PeMacros.PE_ZERO(lonCenter))
                {
                    arrayCoords1[0, 0] = lonCenter + step;
                    arrayCoords1[0, 1] = -HALFPI + 2.0 * degreesToRadians;
                    arrayCoords1[1, 0] = lonCenter + TWOPI - step;
                    arrayCoords1[1, 1] = HALFPI - 2.0 * degreesToRadians;
                    replicate = 2;
                }
                else if (lonCenter > 0.0)
                {
                    // For a positive center the span runs from lonCenter - 359° to lonCenter - 1°,
                    // which keeps it below the center; the other branches run from lonCenter + 1°
                    // to lonCenter + 359°.
                    arrayCoords1[0, 0] = lonCenter - TWOPI + step;
                    arrayCoords1[0, 1] = -HALFPI + 2.0 * degreesToRadians;
                    arrayCoords1[1, 0] = lonCenter - step;
                    arrayCoords1[1, 1] = HALFPI - 2.0 * degreesToRadians;
                    replicate = 3;
                }
                else
                {
                    arrayCoords1[0, 0] = lonCenter + step;
                    arrayCoords1[0, 1] = -HALFPI + 2.0 * degreesToRadians;
                    arrayCoords1[1, 0] = lonCenter + TWOPI - step;
                    arrayCoords1[1, 1] = HALFPI - 2.0 * degreesToRadians;
                    replicate = 3;
                }
            }
            else
            {
                kind = 1;
                // All band work is done with longitudes relative to the center, so the center sits
                // at longitude 0 (hence the 0.0 arguments below). lonOffset is added back after
                // the pole detours.
                double lonOffset = lonCenter;
                PeDouble poleDist = new PeDouble();
                // The buffer half-width is the geodesic length of one degree of meridian measured
                // down from the pole.
                PeLineType.geodesic_distance(a, e2, 0.0, HALFPI, 0.0, HALFPI - degreesToRadians, poleDist, null, null);
                double radius = poleDist.val;
                double lon1Rel = PeMath.delta(lon1 - lonOffset);
                double lon2Rel = PeMath.delta(lon2 - lonOffset);

                // n = 720 and nt = 730. The PeDouble cells are preallocated because
                // geodesic_coordinate writes its results into them. After nt *= 4 there are 2920
                // rows; the consolidated ring needs 721 + 719 + 721 + 719 + 1 = 2881, which leaves
                // room for inserted detour points.
                int n = (int)(180.0 / edgeResOfCircle + 0.05);
                int nt = n + 10;
                double[,] xy = new double[nt, 2];
                double[,] xy1 = new double[nt, 2];
                PeDouble[,] rightArc = new PeDouble[nt, 2];
                PeDouble[,] leftArc = new PeDouble[nt, 2];
                for (int i = 0; i < nt; i++)
                {
                    rightArc[i, 0] = new PeDouble();
                    rightArc[i, 1] = new PeDouble();
                    leftArc[i, 0] = new PeDouble();
                    leftArc[i, 1] = new PeDouble();
                }
                nt *= 4;
                arrayCoords = new double[nt, 2];
                arrayCoords1 = new double[nt, 2];

                PeDouble azimuth = new PeDouble();
                PeDouble lonOut = new PeDouble();
                PeDouble latOut = new PeDouble();

                for (int i = 0; i <= n; i++)
                {
                    // Sweeps 180° around point 1, starting 90° past az21, in 0.25° steps, which
                    // gives 721 points at the buffer radius.
                    azimuth.val = az21.val + HALFPI + i * edgeResOfCircle * degreesToRadians;
                    PeLineType.geodesic_coordinate(a, e2, lon1Rel, lat1, radius, azimuth.val, lonOut, latOut);
                    xy[i, 0] = lonOut.val;
                    xy[i, 1] = latOut.val;
                }
                // Densify other
                for (int i = 0; i <= n; i++)
                {
                    // Same sweep around point 2, starting from az21b.
                    azimuth.val = az21b.val + HALFPI + i * edgeResOfCircle * degreesToRadians;
                    PeLineType.geodesic_coordinate(a, e2, lon2Rel, lat2, radius, azimuth.val, lonOut, latOut);
                    xy1[i, 0] = lonOut.val;
                    xy1[i, 1] = latOut.val;
                }

                // Piecewise densify over each 90 degree arc
                int nq = (int)(90.0 / edgeResOfCircle + 0.05);
                // nq = 360 and nz = 718; nz + 1 is the number of side points, including the single
                // point at the center.
                int nz = (nq - 1) * 2;
                int n1;
                int n2;
                int j;
                // arrayCoords serves as scratch space here. Its first half of points is consumed
                // before the second densify call overwrites it, and the consolidation below
                // overwrites it again.
                PeLineType.geodesic_densify_segment(a, e2, lon2Rel, lat2, 0.0, latCenter, arrayCoords, 0.0, nq + 1);
                // Each interior point is offset by the radius 90° to either side of the forward
                // azimuth toward the center. leftArc fills forward through 0..358, and rightArc
                // fills backward through 718..360.
                for (j = 1; j < nq; j++)
                {
                    n1 = j - 1;
                    n2 = nz - n1;
                    PeLineType.geodesic_distance(a, e2, arrayCoords[j, 0], arrayCoords[j, 1], 0.0, latCenter, null, azimuth, null);
                    PeLineType.geodesic_coordinate(a, e2, arrayCoords[j, 0], arrayCoords[j, 1], radius, PeMath.delta(azimuth.val - HALFPI), leftArc[n1, 0], leftArc[n1, 1]);
                    PeLineType.geodesic_coordinate(a, e2, arrayCoords[j, 0], arrayCoords[j, 1], radius, PeMath.delta(azimuth.val + HALFPI), rightArc[n2, 0], rightArc[n2, 1]);
                }
                // The loop leaves j = 360, so n1 = n2 = 359 is the center slot. The offsets there
                // use az12, the direction from the center toward point 1.
                n1 = j - 1;
                n2 = nz - n1;
                PeLineType.geodesic_coordinate(a, e2, 0.0, latCenter, radius, PeMath.delta(az12.val - HALFPI), leftArc[n1, 0], leftArc[n1, 1]);
                PeLineType.geodesic_coordinate(a, e2, 0.0, latCenter, radius, PeMath.delta(az12.val + HALFPI), rightArc[n2, 0], rightArc[n2, 1]);
                PeLineType.geodesic_densify_segment(a, e2, 0.0, latCenter, lon1Rel, lat1, arrayCoords, 0.0, nq + 1);
                // Second half: n1 runs 360..718 and n2 runs 358..0, with the azimuth taken toward
                // point 1. As a result, leftArc runs from point 2 to point 1, and rightArc in
                // index order runs from point 1 back to point 2.
                for (j = 1; j < nq; j++)
                {
                    n1 = nq - 1 + j;
                    n2 = nz - n1;
                    PeLineType.geodesic_distance(a, e2, arrayCoords[j, 0], arrayCoords[j, 1], lon1Rel, lat1, null, azimuth, null);
                    PeLineType.geodesic_coordinate(a, e2, arrayCoords[j, 0], arrayCoords[j, 1], radius, PeMath.delta(azimuth.val - HALFPI), leftArc[n1, 0], leftArc[n1, 1]);
                    PeLineType.geodesic_coordinate(a, e2, arrayCoords[j, 0], arrayCoords[j, 1], radius, PeMath.delta(azimuth.val + HALFPI), rightArc[n2, 0], rightArc[n2, 1]);
                }

                // Consolidate
                int n0 = 0;
                for (int i = 0; i <= n; i++)
                {
                    arrayCoords[n0, 0] = xy1[i, 0];
                    arrayCoords[n0, 1] = xy1[i, 1];
                    n0++;
                }
                for (int i = 0; i <= nz; i++)
                {
                    arrayCoords[n0, 0] = leftArc[i, 0].val;
                    arrayCoords[n0, 1] = leftArc[i, 1].val;
                    n0++;
                }
                for (int i = 0; i <= n; i++)
                {
                    arrayCoords[n0, 0] = xy[i, 0];
                    arrayCoords[n0, 1] = xy[i, 1];
                    n0++;
                }
                for (int i = 0; i <= nz; i++)
                {
                    arrayCoords[n0, 0] = rightArc[i, 0].val;
                    arrayCoords[n0, 1] = rightArc[i, 1].val;
                    n0++;
                }
                arrayCoords[n0, 0] = xy1[0, 0];
                arrayCoords[n0, 1] = xy1[0, 1];
                n0++;
                ns = n0;

                arrayCoords1[0, 0] = arrayCoords[0, 0];
                arrayCoords1[0, 1] = arrayCoords[0, 1];
                // Check for and insert segments where the outline crosses longitude boundaries
                n0 = 1;
                for (int i = 1; i < ns; i++)
                {
                    double prevX = arrayCoords[i - 1, 0];
                    double prevY = arrayCoords[i - 1, 1];
                    double dLon = arrayCoords[i, 0] - prevX;
                    int dir = 0;
                    if (PeMacros.PE_ABS(dLon) > QUARTERPI && PeMacros.PE_SGN(1, arrayCoords[i, 0]) != PeMacros.PE_SGN(1, prevX))
                    {
                        dir = dLon > 0.0 ? 1 : -1;
                        dLon = PeMacros.PE_ABS(dLon);
                        // A jump over 270° is treated as crossing ±180°. Going from -179° to 179°
                        // gives dLon = 358° and dir = 1, so the route goes (-PI, prevY), then
                        // (-PI, 90°), then (PI, 90°), then (PI, prevY). By operator precedence the
                        // test reads prevY > 45° or az12 <= 1°; when it fails, no points are
                        // inserted.
                        if (dLon > THREEHALFPI)
                        {
                            if (dir == 1 && (prevY > QUARTERPI || prevY <= QUARTERPI && az12.val <= degreesToRadians))
                            {
                                // A side point at ±PI is added only when the neighbouring vertex
                                // is not already on that meridian.
                                if (PeMacros.PE_ABS(prevX) < PI)
                                {
                                    arrayCoords1[n0, 0] = -PI;
                                    arrayCoords1[n0, 1] = prevY;
                                    n0++;
                                }
                                arrayCoords1[n0, 0] = -PI;
                                arrayCoords1[n0, 1] = HALFPI;
                                n0++;
                                arrayCoords1[n0, 0] = PI;
                                arrayCoords1[n0, 1] = HALFPI;
                                n0++;
                                if (PeMacros.PE_ABS(arrayCoords[i, 0]) < PI)
                                {
                                    arrayCoords1[n0, 0] = PI;
                                    arrayCoords1[n0, 1] = prevY;
                                    n0++;
                                }
                            }
                            else if (dir == -1 && (prevY < -QUARTERPI || prevY >= -QUARTERPI && az12.val <= degreesToRadians))
                            {
                                if (PeMacros.PE_ABS(prevX) < PI)
                                {
                                    arrayCoords1[n0, 0] = PI;
                                    arrayCoords1[n0, 1] = prevY;
                                    n0++;
                                }
                                arrayCoords1[n0, 0] = PI;
                                arrayCoords1[n0, 1] = -HALFPI;
                                n0++;
                                arrayCoords1[n0, 0] = -PI;
                                arrayCoords1[n0, 1] = -HALFPI;
                                n0++;
                                if (PeMacros.PE_ABS(arrayCoords[i, 0]) < PI)
                                {
                                    arrayCoords1[n0, 0] = -PI;
                                    arrayCoords1[n0, 1] = prevY;
                                    n0++;
                                }
                            }
                        }
                        else if (dLon > QUARTERPI)
                        {
                            if (dir == 1 && (prevY > QUARTERPI || prevY <= QUARTERPI && az12.val <= degreesToRadians))
                            {
                                if (PeMacros.PE_ABS(prevX) < HALFPI)
                                {
                                    arrayCoords1[n0, 0] = -HALFPI;
                                    arrayCoords1[n0, 1] = prevY;
                                    n0++;
                                }
                                arrayCoords1[n0, 0] = -HALFPI;
                                arrayCoords1[n0, 1] = HALFPI;
                                n0++;
                                arrayCoords1[n0, 0] = HALFPI;
                                arrayCoords1[n0, 1] = HALFPI;
                                n0++;
                                if (PeMacros.PE_ABS(arrayCoords[i, 0]) < HALFPI)
                                {
                                    arrayCoords1[n0, 0] = HALFPI;
                                    arrayCoords1[n0, 1] = prevY;
                                    n0++;
                                }
                            }
                            else if (dir == -1 && (prevY < -QUARTERPI || prevY >= -QUARTERPI && az12.val <= degreesToRadians))
                            {
                                if (PeMacros.PE_ABS(prevX) < HALFPI)
                                {
                                    arrayCoords1[n0, 0] = HALFPI;
                                    arrayCoords1[n0, 1] = prevY;
                                    n0++;
                                }
                                arrayCoords1[n0, 0] = HALFPI;
                                arrayCoords1[n0, 1] = -HALFPI;
                                n0++;
                                arrayCoords1[n0, 0] = -HALFPI;
                                arrayCoords1[n0, 1] = -HALFPI;
                                n0++;
                                if (PeMacros.PE_ABS(arrayCoords[i, 0]) < HALFPI)
                                {
                                    arrayCoords1[n0, 0] = -HALFPI;
                                    arrayCoords1[n0, 1] = prevY;
                                    n0++;
                                }
                            }
                        }
                    }
                    arrayCoords1[n0, 0] = arrayCoords[i, 0];
                    arrayCoords1[n0, 1] = arrayCoords[i, 1];
                    n0++;
                }
                ns = n0;
                // Restores absolute longitudes. No wrapping is applied, so values may lie outside
                // [-PI, PI].
                for (int i = 0; i < ns; i++)
                {
                    arrayCoords1[i, 0] += lonOffset;
                }
            }

            if (kind == 1)
            {
                // The geographic points are copied because geogToProj overwrites arrayCoords in
                // place. arrayCoords1 keeps the latitudes that the pole tests below read.
                for (int idx = 0; idx < ns; idx++)
                {
                    arrayCoords[idx, 0] = arrayCoords1[idx, 0];
                    arrayCoords[idx, 1] = arrayCoords1[idx, 1];
                }

                PeGeogcs gcs;
                try
                {
                    // The temporary spheroid is given the flattening computed from e2. If any
                    // construction throws PeProjectionException, the method returns null instead
                    // of a horizon.
                    gcs = new PeGeogcs("tmp_geogcs", new PeDatum("tmp_datum", new PeSpheroid("tmp_spheroid", a, 1.0 - System.Math.Sqrt(1.0 - e2))), new PePrimem("Greenwich", 0.0), new PeAngunit("Radian", 1.0));
                }
                catch (PeProjectionException)
                {
                    return null;
                }

                // Slots not listed stay null. The projection is fetched by code from PeProjList,
                // and its linear unit is the meter.
                PeParameter[] parms = new PeParameter[16];
                try
                {
                    parms[10] = new PeParameter("Longitude_of_Center", lonc);
                    parms[11] = new PeParameter("Latitude_of_Center", latc);
                    parms[7] = new PeParameter("Azimuth", azim);
                    parms[5] = new PeParameter("Scale_Factor", 1.0);
                    parms[0] = new PeParameter("False_Easting", 0.0);
                    parms[1] = new PeParameter("False_Northing", 0.0);
                    PeProjection projection = PeProjList.getProjection(43037);
                    PeProjcs projcs = new PeProjcs("tmp_projcs", gcs, projection, parms, new PeLinunit("Meter", 1.0));
                    PeCSTransformations.geogToProj(projcs, ns, arrayCoords);
                }
                catch (PeProjectionException)
                {
                    return null;
                }

                // Orientation comes from the last segment: if the projected origin lies
                // counterclockwise (left) of its direction, orientation is 0; otherwise it is 1.
                double x0 = arrayCoords[ns - 2, 0];
                double y0 = arrayCoords[ns - 2, 1];
                double x1 = arrayCoords[ns - 1, 0];
                double y1 = arrayCoords[ns - 1, 1];
                double dx = x1 - x0;
                double dy = y1 - y0;
                double m1 = System.Math.Atan2(dy, dx);
                double toOrigin = System.Math.Atan2(0.0 - y0, 0.0 - x0);
                double turn = PeMath.delta(toOrigin - m1);
                int orientation = turn > 0.0 ? 0 : 1;

                x0 = arrayCoords[0, 0];
                y0 = arrayCoords[0, 1];
                int count = ns;
                int i = 1;
                // Walks the projected ring. x0/y0 is the last kept point and m1 is the direction
                // of the last kept segment. Removals shift both arrays together, so their indexes
                // stay aligned.
                while (i < count)
                {
                    x1 = arrayCoords[i, 0];
                    y1 = arrayCoords[i, 1];
                    dx = x1 - x0;
                    dy = y1 - y0;
                    double segment = System.Math.Sqrt(dx * dx + dy * dy);
                    double angle = System.Math.Atan2(dy, dx);
                    turn = PeMath.delta(angle - m1);
                    // Consecutive pole vertices can project to the same place. They are kept and
                    // passed without updating m1, so the last real direction carries forward.
                    if (PeMacros.PE_ZERO(segment)
                        && PeMacros.PE_EQ(PeMacros.PE_ABS(arrayCoords1[i, 1]), HALFPI)
                        && PeMacros.PE_EQ(PeMacros.PE_ABS(arrayCoords1[i - 1, 1]), HALFPI))
                    {
                        x0 = x1;
                        y0 = y1;
                        i++;
                        continue;
                    }

                    // Point i is dropped when its segment is longer than a, in projected meters,
                    // or when it turns back more than 90° against the orientation. Neither it nor
                    // the next point may be on a pole. i is not advanced, so the shifted-in point
                    // is tested against the same x0 and m1. The i < count - 2 limit keeps the last
                    // two points.
                    if (i < count - 2
                        && (segment > a || (turn < -HALFPI && orientation == 0 || turn > HALFPI && orientation == 1))
                        && !PeMacros.PE_EQ(PeMacros.PE_ABS(arrayCoords1[i, 1]), HALFPI)
                        && !PeMacros.PE_EQ(PeMacros.PE_ABS(arrayCoords1[i + 1, 1]), HALFPI))
                    {
                        for (int jj = i + 1; jj < count; jj++)
                        {
                            arrayCoords1[jj - 1, 0] = arrayCoords1[jj, 0];
                            arrayCoords1[jj - 1, 1] = arrayCoords1[jj, 1];
                            arrayCoords[jj - 1, 0] = arrayCoords[jj, 0];
                            arrayCoords[jj - 1, 1] = arrayCoords[jj, 1];
                        }
                        count--;
                        continue;
                    }

                    // A sharp turn the other way drops point i - 1 instead and backs up. With i =
                    // 10, index 9 is removed; m1 is rebuilt from points 7 to 8, x0 becomes point
                    // 8, and i = 9 re-tests the former point 10. The i > 2 limit keeps index i - 3
                    // valid.
                    if (i > 2
                        && (turn > HALFPI && orientation == 0 || turn < -HALFPI && orientation == 1)
                        && !PeMacros.PE_EQ(PeMacros.PE_ABS(arrayCoords1[i - 1, 1]), HALFPI)
                        && !PeMacros.PE_EQ(PeMacros.PE_ABS(arrayCoords1[i - 2, 1]), HALFPI))
                    {
                        for (int jj = i; jj < count; jj++)
                        {
                            arrayCoords1[jj - 1, 0] = arrayCoords1[jj, 0];
                            arrayCoords1[jj - 1, 1] = arrayCoords1[jj, 1];
                            arrayCoords[jj - 1, 0] = arrayCoords[jj, 0];
                            arrayCoords[jj - 1, 1] = arrayCoords[jj, 1];
                        }
                        count--;
                        i -= 2;
                        x0 = arrayCoords[i - 1, 0];
                        y0 = arrayCoords[i - 1, 1];
                        x1 = arrayCoords[i, 0];
                        y1 = arrayCoords[i, 1];
                        dx = x1 - x0;
                        dy = y1 - y0;
                        m1 = System.Math.Atan2(dy, dx);
                        x0 = x1;
                        y0 = y1;
                        i++;
                        continue;
                    }

                    x0 = x1;
                    y0 = y1;
                    m1 = angle;
                    i++;
                }
                ns = count;

                // Closes the ring in geographic coordinates; only arrayCoords1 is returned, and
                // the projected copy is discarded.
                arrayCoords1[ns - 1, 0] = arrayCoords1[0, 0];
                arrayCoords1[ns - 1, 1] = arrayCoords1[0, 1];

                // Sets replicate from the longitude signs: 3 when both positive and negative
                // values occur (for example -0.2 and 0.3), 2 when only positive ones occur, and
                // otherwise 1, which includes the case where all longitudes are exactly zero.
                bool hasEast = false;
                bool hasWest = false;
                for (int ii = 0; ii < ns; ii++)
                {
                    if (hasEast && hasWest)
                    {
                        break;
                    }
                    double x = arrayCoords1[ii, 0];
                    if (x > 0.0)
                    {
                        hasEast = true;
                    }
                    else if (x < 0.0)
                    {
                        hasWest = true;
                    }
                }
                if (hasEast && hasWest)
                {
                    replicate = 3;
                }
                else if (hasEast)
                {
                    replicate = 2;
                }
                else
                {
                    replicate = 1;
                }
            }

            return makeHorizon(kind, inclusive, replicate, ns, arrayCoords1);
        }

        /// <summary>
        /// Builds a single-horizon array with nump = 1. It copies only the first size rows of
        /// coords into a new array, so size must not exceed the row count of coords; the kind 0
        /// paths pass 2.
        /// </summary>
        private static PeHorizon[] makeHorizon(int kind, int inclusive, int replicate, int size, double[,] coords)
        {
            PeHorizon[] horizons = new PeHorizon[1];
            horizons[0] = new PeHorizon();
            horizons[0].nump = 1;
            horizons[0].kind = kind;
            horizons[0].inclusive = inclusive;
            horizons[0].replicate = replicate;
            horizons[0].size = size;
            horizons[0].coord = new double[size, 2];
            for (int i = 0; i < size; i++)
            {
                horizons[0].coord[i, 0] = coords[i, 0];
                horizons[0].coord[i, 1] = coords[i, 1];
            }
            return horizons;
        }
    }
}
