/*
 * Solves geodesic problems on an ellipsoid given by semimajor axis a and eccentricity squared e2,
 * with angles in radians and results written into PeDouble holders that may be null. distance
 * gives length and azimuths between two points, coordinate gives the end point from a start,
 * length and azimuth, and the intersect methods find where a geodesic meets a meridian or the
 * equator. Each returns at once when no holder is given, sends a sphere to PeLineTypeGreatCircle
 * and settles pole, meridian and equator cases in closed form or through PeLineTypeGreatElliptic
 * before iterating. longitude_intersect reuses distance for its back azimuth.
 */
using System;

namespace ESRI.ArcGIS.PE
{
	
	class PeLineTypeGeodesic
	{
        /// <summary>
        /// az12 is the azimuth at the first point toward the second, az21 the azimuth at the second
        /// point back toward the first; each non-null holder is filled and null ones are skipped.
        /// </summary>
        internal static void distance(double a, double e2, double lam1, double phi1,
                                      double lam2, double phi2,
                                      PeDouble distance, PeDouble az12, PeDouble az21)
        {
            if ((distance == null) && (az12 == null) && (az21 == null))
                return;

            if (PeMacros.PE_SPHERE(e2))
            {
                PeLineTypeGreatCircle.distance(a, lam1, phi1, lam2, phi2, distance, az12, az21);
                return;
            }

            // m, the longitude difference passed through PeMath.delta, stays fixed; the iterations
            // below adjust n, the longitude difference on the auxiliary sphere, starting from m.
            double m = PeMath.delta(lam2 - lam1);
            // Equal latitudes with no longitude gap, or both points at the same pole, are one
            // point, so distance and both azimuths are zero.
            if (PeMacros.PE_EQ(phi1, phi2))
            {
                if ((PeMacros.PE_ZERO(m)) ||
                    (PeMacros.PE_EQ(Math.Abs(phi1), (Math.PI / 2.0))))
                {
                    if (distance != null) distance.val = 0.0;
                    if (az12 != null)     az12.val = 0.0;
                    if (az21 != null)     az21.val = 0.0;
                    return;
                }
            }

            if (PeMacros.PE_EQ(phi1, -phi2))
            {
                // One point at each pole: the path is a meridian of length twice PeMath.q90, and
                // the azimuths follow from lam2 alone, using π minus lam2 for the end at the north
                // pole.
                if (PeMacros.PE_EQ(Math.Abs(phi1), Math.PI/2.0))
                {
                    if (distance != null)
                        distance.val = 2.0 * PeMath.q90(a, e2);
                    if (az12 != null)
                        az12.val = (phi1 > 0.0) ?
                                        PeMath.delta(Math.PI -
                                                     PeMath.delta(lam2)) :
                                        PeMath.delta(lam2);
                    if (az21 != null)
                        az21.val = (phi1 > 0.0) ?
                                        PeMath.delta(lam2) :
                                        PeMath.delta(Math.PI -
                                                     PeMath.delta(lam2));
                    return;
                }

                // Mirror latitudes on opposite meridians: the path runs over a pole. For phi1 =
                // 30° north, phi2 = 30° south and m = π it climbs q90 − q(30°) to the pole and
                // descends q90 + q(30°), totalling 2·q90 whatever the latitude; both azimuths are
                // set to zero.
                if (PeMacros.PE_EQ(Math.Abs(m), Math.PI))
                {
                    if (distance != null)
                        distance.val = 2.0 * PeMath.q90(a, e2);
                    if (az12 != null)
                        az12.val = 0.0;
                    if (az21 != null)
                        az21.val = 0.0;
                    return;
                }
            }
            else
            {
                // A pole endpoint, or two points on one meridian or on opposite meridians, keep
                // the path in a meridian plane, so PeLineTypeGreatElliptic solves it instead of
                // the iteration below.
                if ((PeMacros.PE_EQ(Math.Abs(phi1),
                                    Math.PI/2.0) ||
                     (PeMacros.PE_EQ(Math.Abs(phi2),
                                     Math.PI/2.0))))
                {
                    PeLineTypeGreatElliptic.distance(a, e2, lam1, phi1,
                                                     lam2, phi2,
                                                     distance, az12, az21);
                    return;
                }

                if ((PeMacros.PE_ZERO(m)) || (PeMacros.PE_EQ(Math.Abs(m), Math.PI)))
                {
                    PeLineTypeGreatElliptic.distance(a, e2, lam1, phi1,
                                                     lam2, phi2,
                                                     distance, az12, az21);
                    return;
                }
            }

            double q, r, s, t, u, v, w, x;
            double y = 0.0;
            double z = 0.0;
            double AS = 0.0;

            // f is the flattening, c the second eccentricity squared and d the semiminor axis. For
            // e2 = 0.00669438, sqrt(1 − e2) = 0.9966472, so f ≈ 0.0033528, about 1/298.257.
            double f = 1.0 - Math.Sqrt(1.0 - e2);
            double c = e2 / (1.0 - e2);
            double d = a * (1.0 - f);

            double e = PeMath.phi_to_eta(e2, phi1);
            double g = PeMath.phi_to_eta(e2, phi2);

            // Cosines are forced to exactly zero at ±π/2, where Math.Cos returns about 6e-17
            // rather than 0.
            double h = (Math.Abs(e) == Math.PI/2.0) ? 0.0 : Math.Cos(e);
            double i = Math.Sin(e);
            double k = (Math.Abs(g) == Math.PI/2.0) ? 0.0 : Math.Cos(g);
            double l = Math.Sin(g);
            double n = m;
            double o = Math.Cos(n);
            double p = Math.Sin(n);
            double BY, CM, CN, CS, CZ, DA;
            bool converged = true;
            int iters = 0;
            // Each pass works from the current n: r and s are the sine and cosine of the arc t
            // between the points, w the sine of the azimuth where the geodesic crosses the
            // equator, y its squared cosine, z the cosine of twice the arc from that crossing to
            // the midpoint, and BY the flattening correction giving the next n.
            do
            {
                q = n;
                r = Math.Sqrt(Math.Pow(k * p, 2.0) + Math.Pow(h * l - i * k * o, 2.0));
                s = i * l + h * k * o;
                t = Math.Atan2(r, s);

                // r of zero means the points coincide or are antipodal on the auxiliary sphere, so
                // w cannot be formed; the loop is abandoned and the antipodal branch below takes
                // over.
                if (r == 0.0)
                {
                    converged = false;
                	break;
                }

                w = h * k * p / r;
                x = Math.Cos(Math.Asin(w));
                y = x * x;
                z = s - 2.0 * i * l / y;

                // Rounding can push z just past ±1; it is clamped to ±1 keeping its sign.
                if (Math.Abs(z) > 1.0)
                    z = PeMacros.PE_SGN(1.0, z);
                AS = z * z;
                BY = ((f / 16.0) * y) * (4.0 + f * (4.0 - 3.0 * y));
                n = m + (((1.0 - BY) * f) * w) *
                    (t + BY * r * (z + BY * s * (2.0 * AS - 1.0)));
                o = Math.Cos(n);
                p = Math.Sin(n);
                iters++;
                // An n that has left ±π after more than 30 passes is treated as diverging and sent
                // to the antipodal branch. Otherwise the loop ends when n repeats within PE_EQ
                // tolerance or after 5001 passes, and in that last case converged stays true and
                // the final n is used.
                if (Math.Abs(n) > Math.PI && iters > 30)
                {
                    converged = false;
                    break;
                }
            } while (iters <= 5000 && !PeMacros.PE_EQ(q, n));

            if (converged)
            {
                // CM is c·y; CN and CS are series in CM that scale the arc t into length, giving
                // distance = d·CN·(t − v), where v is the correction built from CS, z and the
                // arc's sine r.
                CM = c * y;
                CN = 1.0 + (CM * (4096.0 + CM *
                                          (-768.0 + CM *
                                                    (320.0 - CM * 175.0)))) /
                           16384.0;
                CS = (CM * (256.0 + CM *
                                    (-128.0 + CM *
                                              (74.0 - CM * 47.0)))) /
                     1024.0;
                u = r * r;
                v = CS * r * (z + CS / 4.0 * (s * (2.0 * AS - 1.0) -
                                              CS / 6.0 * z * (4.0 * u - 3.0) * (4.0 * AS - 3.0)));

                if (distance != null)
                    distance.val = d * CN * (t - v);

                if (az12 != null)
                {
                    if (PeMacros.PE_EQ(Math.Abs(phi1), Math.PI/2.0))
                        az12.val = (phi1 < 0.0) ? lam2 : PeMath.delta(Math.PI - lam2);
                    else
                        az12.val = Math.Atan2(k * p, h * l - i * k * o);
                }

                if (az21 != null)
                {
                    if (PeMacros.PE_EQ(Math.Abs(phi2), Math.PI/2.0))
                    {
                        az21.val = (phi2 < 0.0) ? lam1 : PeMath.delta(Math.PI - lam1);
                    }
                    else
                    {
                        // Atan2 here gives the forward azimuth at the second point; adding π and
                        // normalizing turns it to face back toward the first point.
                        az21.val = Math.Atan2(h * p, h * l * o - i * k);
                        az21.val = PeMath.delta(az21.val + Math.PI);
                    }
                }
            }
            else
            {
                // Antipodal branch: the unknown becomes w, the sine of the equatorial azimuth,
                // started at 0 with x = 1 as its cosine, while n starts at ±π with the sign of m
                // and t is the arc for that n.
                n = PeMacros.PE_SGN(Math.PI, m);
                s = i * l - h * k;
                t = Math.Acos(s);
                r = Math.Sin(t);
                x = 1.0;
                w = 0.0;
                iters = 0;
                double oldW, DE, DF, DG, DH, DI, DJ, DK, DL, DM, DN, DO, DP, DQ, DR;
                do
                {
                    oldW = w;
                    y = x * x;
                    DM = y * y;
                    DN = DM * y;
                    // DE to DK are flattening series built from y = x². The longitude gap n − m
                    // must equal f·w times the series in t, so each pass solves w from it.
                    DE = f * y * (1.0 + f + f * f);
                    DF = f * f * DM * (1.0 + 2.25 * f);
                    DG = f * f * f * DN;
                    DH = 1.0 - 0.25 * DE + 0.1875 * DF - 0.1953125 * DG;
                    DI = 0.25 * DE - 0.25 * DF + 0.29296875 * DG;
                    DJ = 0.03125 * DF - 0.05859375 * DG;
                    DK = 0.006510416666666667 * DG;
                    z = s - 2.0 * i * l / y;
                    if (Math.Abs(z) > 1.0)
                        z = PeMacros.PE_SGN(1.0, z);
                    DR = Math.Acos(z);
                    DO = Math.Cos(2.0 * DR);
                    DP = Math.Cos(3.0 * DR);
                    // For mirror latitudes the series keeps only its leading term over a half
                    // turn, giving w = delta(π − m)/(π·f·DH).
                    if (PeMacros.PE_EQ(phi1, -phi2))
                        w = PeMath.delta(Math.PI - m) / (Math.PI * f * DH);
                    else
                        w = PeMath.delta(n - m) /
                            (f * (DH * t + DI * r * z +
                                  DJ * Math.Sin(2.0 * t) * DO +
                                  DK * Math.Sin(3.0 * t) * DP));
                    // p is the sine of the new auxiliary longitude gap; when |m| exceeds π/2 the
                    // supplementary angle with p's sign is taken, so m = 3.0 with p = 0.1 gives n
                    // = π − asin(0.1) ≈ 3.0414.
                    p = w * r / (h * k);
                    n = (Math.Abs(m) > Math.PI/2.0) ?
                            PeMacros.PE_SGN(Math.PI, p) - Math.Asin(p) :
                            Math.Asin(p);
                    o = Math.Cos(n);
                    r = Math.Sqrt(Math.Pow(k * p, 2.0) + Math.Pow(h * l - i * k * o, 2.0));
                    // asin of |r| lies in [0, π/2], so t lands in [π/2, π], as the arc between
                    // near-antipodal points must.
                    t = Math.PI - Math.Asin(Math.Abs(r));
                    s = Math.Cos(t);
                    x = Math.Cos(Math.Asin(w));
                    // The loop stops when w repeats within PE_EQ tolerance or after 71 passes.
                    iters++;
                } while (iters <= 70 && !PeMacros.PE_EQ(oldW, w));

                if (distance != null)
                {
                    // DH is reused here for the distance coefficient in CM, replacing the loop's
                    // flattening value.
                    y = x * x;
                    CM = c * y;
                    DH = 1.0 + (CM * (4096.0 + CM *
                                              (-768.0 + CM *
                                                        (320.0 - CM * 175.0)))) /
                               16384.0;
                    if (PeMacros.PE_EQ(phi1, -phi2))
                    {
                        // Mirror latitudes: the length is π·d·DH, the leading term over a half
                        // turn of arc.
                        distance.val = Math.PI * d * DH;
                    }
                    else
                    {
                        z = s - 2.0 * i * l / y;
                        DR = Math.Acos(z);
                        DO = Math.Cos(2.0 * DR);
                        DP = Math.Cos(3.0 * DR);
                        DQ = Math.Cos(4.0 * DR);
                        DI = (CM * (-512.0 + CM * (128.0 + CM * (-60.0 + 35.0 * CM)))) / 2048.0;
                        DJ = CM * CM * (CM * (-4.0 + 5.0 * CM) / 6144.0);
                        DL = -7.62939453125e-05 * CM * CM * CM * CM;
                        distance.val = d * (DH * t + DI * r * z +
                                            DJ * Math.Sin(2.0 * t) * DO +
                                            DK * Math.Sin(3.0 * t) * DP +
                                            DL * Math.Sin(4.0 * t) * DQ);
                    }
                }

                if (az12 != null)
                {
                    // Both points on the equator: the azimuth's size is asin w, taken as acos of
                    // sqrt(1 − w²), and it is negative when m is negative.
                    if (PeMacros.PE_ZERO(phi1) && PeMacros.PE_ZERO(phi2))
                    {
                        x = Math.Sqrt(1.0 - w * w);
                        az12.val = Math.Acos(x);
                        if (m < 0.0)
                            az12.val *= -1.0;
                    }
                    else if (PeMacros.PE_EQ(Math.Abs(phi1), Math.PI/2.0))
                    {
                        az12.val = (phi1 < 0.0) ? lam2 : PeMath.delta(Math.PI - lam2);
                    }
                    else
                    {
                        // DA = w/h is the sine of the start azimuth, since the equatorial
                        // azimuth's sine equals the start's auxiliary-latitude cosine times the
                        // start azimuth's sine; the sign of h·l − i·k·cos n chooses the northward
                        // or southward cosine.
                        DA = w / h;
                        CZ = Math.Sqrt(1.0 - DA * DA);
                        if (h * l - i * k * Math.Cos(n) < 0.0)
                            CZ *= -1.0;
                        az12.val = Math.Atan2(DA, CZ);
                        // For mirror latitudes with a longitude gap beyond π(1 − f·cos phi1), an
                        // azimuth that is northward with phi1 > 0, or southward with phi1 < 0, is
                        // reflected to PE_SGN(π, az) − az; with phi1 > 0 and az12 = 0.3 it becomes
                        // π − 0.3 ≈ 2.84.
                        if (PeMacros.PE_EQ(phi1, -phi2) &&
                            Math.Abs(PeMath.delta(lam1 - lam2)) > Math.PI * (1.0 - f * Math.Cos(phi1)))
                        {
                            if ((phi1 > 0.0 && Math.Abs(az12.val) < Math.PI/2.0) ||
                                (phi1 < 0.0 && Math.Abs(az12.val) > Math.PI/2.0))
                                az12.val = PeMacros.PE_SGN(Math.PI, az12.val) - az12.val;
                        }
                    }
                }

                if (az21 != null)
                {
                    // The sign rule is the reverse of az12's: negative when m is zero or positive.
                    if (PeMacros.PE_ZERO(phi1) && PeMacros.PE_ZERO(phi2))
                    {
                        x = Math.Sqrt(1.0 - w * w);
                        az21.val = Math.Acos(x);
                        if (m >= 0.0)
                            az21.val *= -1.0;
                    }
                    else if (PeMacros.PE_EQ(Math.Abs(phi2), Math.PI/2.0))
                    {
                        az21.val = (phi2 < 0.0) ? lam1 : PeMath.delta(Math.PI - lam1);
                    }
                    else
                    {
                        // DS = w/k is the sine of the azimuth at the second point; the sign of
                        // sin(g − e) − 2·h·l·sin²(n/2) picks its cosine's sign, and adding π turns
                        // it to face the first point.
                        double DS = w / k;
                        double DT = Math.Sqrt(1.0 - DS * DS);
                        double DU = Math.Sin(n / 2.0);
                        if (Math.Sin(g - e) - 2.0 * h * l * DU * DU < 0.0)
                            DT *= -1.0;
                        az21.val = Math.Atan2(DS, DT);
                        az21.val = PeMath.delta(az21.val + Math.PI);
                        // The same mirror-latitude case, excluding the equator and the poles: az21
                        // is flipped, if needed, into the same north or south half as the forward
                        // azimuth DU. For az21 = 2.5 with DU northward, delta(2.5 + π) ≈ −0.64,
                        // negated to 0.64.
                        if (PeMacros.PE_EQ(phi1, -phi2) &&
                            !PeMacros.PE_ZERO(phi1) &&
                            !PeMacros.PE_EQ(Math.Abs(phi1), Math.PI/2.0) &&
                            Math.Abs(PeMath.delta(lam1 - lam2)) > Math.PI * (1.0 - f * Math.Cos(phi1)))
                        {
                            // The filled az12 is reused; when the caller did not request it, the
                            // forward azimuth is recomputed here by the same steps as above.
                            if (az12 != null)
                            {
                                DU = az12.val;
                            }
                            else
                            {
                                DA = w / h;
                                CZ = Math.Sqrt(1.0 - DA * DA);
                                if (h * l - i * k * Math.Cos(n) < 0.0)
                                    CZ *= -1.0;
                                DU = Math.Atan2(DA, CZ);
                                if (PeMacros.PE_EQ(phi1, -phi2) &&
                                    Math.Abs(PeMath.delta(lam1 - lam2)) > Math.PI * (1.0 - f * Math.Cos(phi1)))
                                {
                                    if ((phi1 > 0.0 && Math.Abs(DU) < Math.PI/2.0) ||
                                        (phi1 < 0.0 && Math.Abs(DU) > Math.PI/2.0))
                                        DU = PeMacros.PE_SGN(Math.PI, DU) - DU;
                                }
                            }
                            if ((Math.Abs(DU) <= Math.PI/2.0 && Math.Abs(az21.val) > Math.PI/2.0) ||
                                (Math.Abs(DU) >= Math.PI/2.0 && Math.Abs(az21.val) < Math.PI/2.0))
                                az21.val = PeMath.delta(az21.val + Math.PI) * -1.0;
                        }
                    }
                }
            }
		}

        /// <summary>
        /// Direct problem: starts at (lam1, phi1) with azimuth az12, travels distance along the
        /// geodesic and writes the end longitude and latitude into the non-null holders.
        /// </summary>
        internal static void coordinate(double a, double e2,
                                        double lam1, double phi1,
                                        double distance, double az12,
                                        PeDouble lam2, PeDouble phi2)
        {
            if ((lam2 == null) && (phi2 == null))
                return;

            if (PeMacros.PE_SPHERE(e2))
            {
                PeLineTypeGreatCircle.coordinate(a, lam1, phi1, distance, az12,
                                                 lam2, phi2);
                return;
            }

            // After az12 is normalized, a pole start or a due north or south heading keeps the
            // path in a meridian plane and is passed to PeLineTypeGreatElliptic.
            az12 = PeMath.delta(az12);
            if ((PeMacros.PE_EQ(Math.Abs(phi1), Math.PI/2.0)) ||
                (PeMacros.PE_ZERO(az12)) ||
                (PeMacros.PE_EQ(Math.Abs(az12), Math.PI)))
            {
                PeLineTypeGreatElliptic.coordinate(a, e2, lam1, phi1, distance,
                                                   az12, lam2, phi2);
                return;
            }
            {
                double e, f, g, h;
                // f1 and h are the cosine and sine of the start azimuth, forced to exact zero
                // where Math.Cos and Math.Sin would leave a tiny residue.
                double f1 = (Math.Abs(az12) == Math.PI/2.0) ? 0.0 : Math.Cos(az12);
                h = (Math.Abs(az12) == Math.PI) ? 0.0 : Math.Sin(az12);

                if (PeMacros.PE_EQ(Math.Abs(phi1), Math.PI/2.0))
                    lam1 = 0.0;

                double i, k, l, m, n, o, p, q, r, s, u, v, w, x, y, z, AS, BY, CM;

                double f2 = 1.0 - Math.Sqrt(1.0 - e2);
                double f3 = e2 / (1.0 - e2);
                double f4 = a * (1.0 - f2);
                e = PeMath.phi_to_eta(e2, phi1);
                f = ((Math.Abs(e) == Math.PI/2.0) ? 0.0 : Math.Cos(e));
                g = Math.Sin(e);
                // l is the arc from the equator crossing to the start on the auxiliary sphere, i
                // the sine of the azimuth at that crossing, k its square and f5 one minus k; s, f6
                // and u are the same CM, CN and CS series as in distance, and w and x are u/4 and
                // u/6.
                l = Math.Atan2(Math.Tan(e), f1);

                i = f * h;
                k = i * i;
                double f5 = 1.0 - k;
                s = f3 * f5;
                double f6 = 1.0 + (s * (4096.0 + s *
                                              (-768.0 + s *
                                                        (320.0 - s * 175.0)))) /
                                  16384.0;
                u = s * (256.0 +
                          s * (-128.0 +
                               (74.0 - 47.0 * s) * s)) / 1024.0;
                w = u / 4.0;
                x = u / 6.0;

                // y is the first arc estimate, length over d·f6; each pass adds the correction r
                // computed at the current arc m until m repeats within PE_EQ tolerance.
                y = distance / (f4 * f6);
                m = y;
                do
                {
                    q = m;
                    n = (Math.Abs(m) == (Math.PI/2.0)) ?
                        0.0 :
                        Math.Cos(m);
                    o = (Math.Abs(m) == Math.PI) ?
                        0.0 :
                        Math.Sin(m);
                    p = o * o;
                    z = Math.Cos(2.0 * l + m);
                    AS = z * z;
                    r = u * o *
                        (z + w * (n * (2.0 * AS - 1.0) - x * z * (4.0 * p - 3.0) * (4.0 * AS - 3.0)));

                    m = r + y;
                } while (!PeMacros.PE_EQ(q, m));

                n = (Math.Abs(m) == (Math.PI/2.0)) ?
                    0.0 :
                    Math.Cos(m);
                o = (Math.Abs(m) == Math.PI) ? 0.0 : Math.Sin(m);

                if (lam2 != null)
                {
                    // BY is the longitude gap on the auxiliary sphere; v and the bracket turn it
                    // into the ellipsoidal gap CM, which is added to lam1 and normalized.
                    BY = Math.Atan2(o * h, f * n - g * o * f1);
                    v = (f2 / 16.0 * f5) * (4.0 + f2 * (4.0 - 3.0 * f5));
                    z = Math.Cos(2.0 * l + m);
                    AS = z * z;
                    CM = BY - (1.0 - v) * f2 * i * (m + v * o * (z + v * n * (2.0 * AS - 1.0)));
                    lam2.val = PeMath.delta(lam1 + CM);
                }
                if (phi2 != null)
                {
                    // The horizontal component is the root of (g·o − f·n·f1)² + k scaled by 1 − f;
                    // atan2 of the vertical component over it yields the geodetic latitude
                    // directly.
                    v = g * o - f * n * f1;
                    v *= v;
                    v += k;
                    v = (1.0 - f2) * Math.Sqrt(v);
                    phi2.val = Math.Atan2(g * n + f * o * f1, v);
                }
            }
        }

        internal static int densify_segment(double a, double e2,
                                            double lam1, double phi1,
                                            double lam2, double phi2,
                                            double[,] coord,
                                            double interval, int numpts)
        {
            // Hands the work to PeLineType.geodetic_densify_segment with a final argument of 0 and
            // returns its result.
            return PeLineType.geodetic_densify_segment(a, e2, lam1, phi1,
                                                       lam2, phi2,
                                                       coord,
                                                       interval, numpts, 0);
        }

        /// <summary>
        /// Follows the geodesic from (lam1, phi1) with azimuth az1 to meridian lamx, writing the
        /// crossing latitude, the distance to it, the heading used at the start and the azimuth at
        /// the crossing back toward the start.
        /// </summary>
        internal static void longitude_intersect(double a, double e2,
                                                 double lam1, double phi1, double az1,
                                                 double lamx,
                                                 PeDouble phix, PeDouble dist1x, PeDouble az1x, PeDouble azx1)
        {
            if ((phix == null) && (dist1x == null) && (az1x == null) && (azx1 == null))
                return;

            double result = 0.0;

            if (PeMacros.PE_SPHERE(e2))
            {
                PeLineTypeGreatCircle.longitude_intersect(a, lam1, phi1, az1, lamx, phix, dist1x, az1x, azx1);
                return;
            }

            double l = PeMath.delta(lamx - lam1);
            double c = PeMath.delta(az1);
            // When the heading and the gap to lamx have opposite signs the geodesic is followed
            // the other way: with l = 0.5 and c = −1.0, j = −1 and c becomes delta(−1.0 + π) ≈
            // 2.14.
            int j = (int)(PeMacros.PE_SGN(1.0, l) * PeMacros.PE_SGN(1.0, c));

            if (j < 0)
                c = PeMath.delta(c + Math.PI);

            // Already on the meridian, or at a pole where all meridians meet, the crossing is the
            // start itself.
            if (PeMacros.PE_ZERO(l) || PeMacros.PE_EQ(Math.Abs(phi1), Math.PI/2.0))
            {
                if (phix != null)
                    phix.val = phi1;
                if (dist1x != null)
                    dist1x.val = 0.0;
                if (az1x != null)
                    az1x.val = 0.0;
                if (azx1 != null)
                    azx1.val = 0.0;
                return;
            }

            // A due north or south heading places the crossing at the pole on phi1's side, at q90
            // minus the meridian length from the equator to phi1.
            if (PeMacros.PE_ZERO(c) || PeMacros.PE_EQ(Math.Abs(c), Math.PI))
            {
                if (phix != null)
                    phix.val = PeMacros.PE_SGN(Math.PI/2.0, phi1);
                if (dist1x != null)
                    dist1x.val = PeMath.q90(a, e2) - Math.Abs(PeMath.q(a, e2, phi1));
                if (az1x != null)
                    az1x.val = Math.PI/2.0 - PeMacros.PE_SGN(Math.PI/2.0, phi1);
                if (azx1 != null)
                    azx1.val = ((PeMacros.PE_SGN(1.0, phi1) > 0.0) ?
                                    PeMath.delta(Math.PI - lam1) :
                                    PeMath.delta(lam1));
                return;
            }

            // Due east or west along the equator: the crossing stays on it at distance a·|l|.
            if (PeMacros.PE_ZERO(phi1) && PeMacros.PE_EQ(Math.Abs(c), Math.PI/2.0))
            {
                if (phix != null)
                    phix.val = 0.0;
                if (dist1x != null)
                    dist1x.val = a * Math.Abs(l);
                if (az1x != null)
                    az1x.val = (Math.PI/2.0) * PeMacros.PE_SGN(1.0, l);
                if (azx1 != null)
                    azx1.val = (Math.PI/2.0) * PeMacros.PE_SGN(1.0, -l);
                return;
            }

            // f is sin c·cos d and h its square; i and k = i² set the modulus of the elliptic
            // integrals, i is negative for southward headings, and e is the start amplitude
            // asin(sin phi1 / i), clamped to ±π/2.
            double d = PeMath.phi_to_eta(e2, phi1);
            double f = Math.Sin(c) * Math.Cos(d);
            double h = f * f;

            double i = Math.Sqrt((1.0 - h)/(1.0 - e2 * h));
            if (Math.Abs(c) > (Math.PI / 2.0))
                i *= -1;
            double k = i * i;

            double e = Math.Sin(phi1)/i;

            e = (Math.Abs(e) > 1.0) ?
                    PeMacros.PE_SGN(Math.PI/2.0, e) :
                    Math.Asin(e);

            double g = f * (1.0 - e2) / Math.Sqrt(1.0 - e2 * h);
            // dist is the integral value the crossing must reach: the start's integral n plus the
            // longitude gap l divided by g.
            double n = PeMath2.iellint3amp(k, e, k * e2);
            double dist = l/g + n;
            // Newton steps on the amplitude, starting from ±π/2 with dist's sign: q is the
            // integral's miss, and dividing by r multiplies it by (1 − p)·sqrt(1 − e2·p). Stops
            // once a step is within 2.22e-16 or after more than 500 passes.
            double oldPhiX = PeMacros.PE_SGN(Math.PI/2.0, dist);

            j = 0;
            bool keepGoing = true;
            do
            {
                double o = i * Math.Sin(oldPhiX);
                double p = o * o;

                double q = PeMath2.iellint3amp(k, oldPhiX, k * e2) - dist;
                double r = 1.0 / ((1.0 - p) * Math.Sqrt(1.0 - e2 * p));
                double s = q / r;
                double phiX = oldPhiX - s;

                // An amplitude beyond two turns is folded back with fmod.
                if (Math.Abs(phiX) > 2.0 * Math.PI)
                    phiX = PeMath.fmod(phiX, 2.0 * Math.PI);

                if (PeMacros.PE_ZERO_EPS(s, 2.2204460492503131e-16) || (j > 500))
                {
                    result = phiX;
                    keepGoing = false;
                }
                else
                    oldPhiX = phiX;

                j++;
            } while (keepGoing);

            // The amplitude maps back to latitude by asin(i·sin amplitude), the inverse of the
            // start mapping.
            if (phix != null)
                phix.val = Math.Asin(i * Math.Sin(result));
            if (dist1x != null)
            {
                // Distance is a(1 − e2)/sqrt(1 − e2·h) times the difference of the integrals at
                // the crossing and start amplitudes, taken as an absolute value.
                double magnitude = a * (1.0 - e2) / Math.Sqrt(1.0 - e2 * h);
                magnitude *= PeMath2.iellint3amp(k * e2, result, k * e2) -
                             PeMath2.iellint3amp(k * e2, e, k * e2);
                dist1x.val = Math.Abs(magnitude);
            }
            // az1x is the possibly reversed heading c, not the caller's az1.
            if (az1x != null)
                az1x.val = c;
            if (azx1 != null)
            {
                // The back azimuth is the az21 of an inverse solve from the start to the crossing
                // point with only that output requested; the crossing latitude is reused when
                // already computed.
                double magnitude = (phix != null) ? phix.val : 
                                                    Math.Asin(i * Math.Sin(result));
                distance(a, e2, lam1, phi1, lamx, magnitude, null, null, azx1);
            }
        }

        /// <summary>
        /// Follows the geodesic from (lam1, phi1) with azimuth az1 to the equator, writing the
        /// crossing longitude, the distance to it and the start and crossing azimuths.
        /// </summary>
        internal static void equator_intersect(double a, double e2,
                                               double lam1, double phi1, double az1,
                                               PeDouble lamx,
                                               PeDouble dist1x, PeDouble az1x, PeDouble azx1)
        {
            if ((lamx == null) && (dist1x == null) && (az1x == null) && (azx1 == null))
                return;

            if (PeMacros.PE_SPHERE(e2))
            {
                PeLineTypeGreatCircle.equator_intersect(a, lam1, phi1, az1, lamx, dist1x, az1x, azx1);
                return;
            }

            lam1 = PeMath.delta(lam1);

            double c = PeMath.delta(az1);

            // A start on the equator is its own crossing: lamx is lam1 and the other outputs are
            // zero.
            if (PeMacros.PE_ZERO(phi1))
            {
                if (lamx != null)
                    lamx.val = lam1;
                if (dist1x != null)
                    dist1x.val = 0.0;
                if (az1x != null)
                    az1x.val = 0.0;
                if (azx1 != null)
                    azx1.val = 0.0;
                return;
            }

            // From a pole every geodesic is a meridian, so the crossing longitude comes from the
            // azimuth. The distance is the quarter meridian.
            if (PeMacros.PE_EQ(Math.Abs(phi1), Math.PI/2.0))
            {
                if (lamx != null)
                    lamx.val = (phi1 < 0.0) ?
                                   c :
                                   PeMath.delta(Math.PI - c);
                if (dist1x != null)
                    dist1x.val = PeMath.q90(a, e2);
                if (az1x != null)
                    az1x.val = c;
                if (azx1 != null)
                    azx1.val = (phi1 < 0.0) ? Math.PI : 0.0;
                return;
            }

            // Due north or south: the crossing lies straight down the meridian at the length
            // PeMath.q gives for phi1; the start azimuth faces the equator and the crossing
            // azimuth faces back to the start.
            if (PeMacros.PE_ZERO(c) || PeMacros.PE_EQ(Math.Abs(c), Math.PI))
            {
                if (lamx != null)
                    lamx.val = lam1;
                if (dist1x != null)
                    dist1x.val = Math.Abs(PeMath.q(a, e2, phi1));
                if (az1x != null)
                    az1x.val = (phi1 < 0.0) ? 0.0 : Math.PI;
                if (azx1 != null)
                    azx1.val = (phi1 < 0.0) ? Math.PI : 0.0;
                return;
            }

            double d = PeMath.phi_to_eta(e2, phi1);

            // Due east or west: e is ±cos d with c's sign, and g and i set the modulus. Above 89°
            // the amplitude is π/2 − acos(l), equal to asin(l), with l = sin phi1 / g rebuilt from
            // cos phi1 and clamped to ±1.
            if (PeMacros.PE_EQ(Math.Abs(c), Math.PI/2.0))
            {
                double e = PeMacros.PE_SGN(Math.Cos(d), c);
                double f = e * e;
                double g = Math.Sqrt((1.0 - f)/(1.0 - e2 * f));
                double i = g * g;

                double k;
                double l;
                if (Math.Abs(phi1) > PeMacros.PE_DEG_TO_RAD(89.0))
                {
                    l = Math.Cos(phi1);
                    l = PeMacros.PE_SGN(1.0, phi1) *
                        Math.Sqrt(1 - l * l) / g;
                    l = Math.Abs(l) > 1.0 ? PeMacros.PE_SGN(1.0, l) : l;
                    k = Math.PI/2 - Math.Acos(l);
                }
                else
                {
                    k = Math.Sin(phi1)/g;
                    k = Math.Abs(k) > 1.0 ? PeMacros.PE_SGN(Math.PI/2.0, k) : Math.Asin(k);
                }

                l = (1.0 - e2) / Math.Sqrt(1.0 - e2 * f);

                // lam12 scales the integral m into the longitude gap, applied eastward or westward
                // by the sign of c.
                double lam12 = e * l;

                double m = PeMath2.iellint3amp(i, k, i * e2);
                if (lamx != null)
                    lamx.val = PeMath.delta(lam1 + Math.Abs(lam12 * m) * PeMacros.PE_SGN(1.0, c));
                if (dist1x != null)
                    dist1x.val = a * Math.Abs(l * PeMath2.iellint3amp(i * e2, k, i * e2));
                if (az1x != null)
                    az1x.val = c;
                // The crossing azimuth is π/2 − d, with the sign opposite to c's.
                if (azx1 != null)
                    azx1.val = (Math.PI/2.0 - d) * PeMacros.PE_SGN(1.0, -c);
                return;
            }

            {
                // General heading: as above, but g is negated for southward headings so k takes
                // its sign; the longitude gap runs in direction −sign(e)·sign(k), az1x is turned
                // by π when k > 0, and azx1 comes from asin(e·sign k), supplementary when d < 0.
                double e = Math.Sin(c) * Math.Cos(d);
                double f = e * e;

                double g = Math.Sqrt((1.0 - f)/(1.0 - e2 * f));
                if (Math.Abs(c) > Math.PI/2.0)
                    g *= -1;
                double i = g * g;

                double k;
                double l;
                if (Math.Abs(phi1) > PeMacros.PE_DEG_TO_RAD(89.0))
                {
                    l = Math.Cos(phi1);
                    l = PeMacros.PE_SGN(1.0, phi1) *
                        Math.Sqrt(1.0 - l * l) / g;
                    l = Math.Abs(l) > 1.0 ? PeMacros.PE_SGN(1.0, l) : l;
                    k = (Math.PI/2.0) - Math.Acos(l);
                }
                else
                {
                    k = Math.Sin(phi1)/g;
                    k = Math.Abs(k) > 1.0 ? PeMacros.PE_SGN(Math.PI/2.0, k) : Math.Asin(k);
                }

                l = (1.0 - e2) / Math.Sqrt(1.0 - e2 * f);

                double lam12 = e * l;

                double m = PeMath2.iellint3amp(i, k, i * e2);
                double p = PeMacros.PE_SGN(1.0, e) *
                           PeMacros.PE_SGN(1.0, k) *
                           (-1);
                double lamx0 = Math.Abs(lam12 * m) * p;
                if (lamx != null)
                    lamx.val = PeMath.delta(lam1 + lamx0);

                if (dist1x != null)
                    dist1x.val = a * Math.Abs(l * PeMath2.iellint3amp(i*e2, k, i*e2));

                if (az1x != null)
                    az1x.val = (k > 0.0) ? PeMath.delta(c+Math.PI) : c;

                if (azx1 != null)
                {
                    l = e * PeMacros.PE_SGN(1.0, k);
                    azx1.val = (d < 0.0) ?
                                   PeMacros.PE_SGN(Math.PI, l) - Math.Asin(l) :
                                   Math.Asin(l);
                }
            }
        }
    }
}
