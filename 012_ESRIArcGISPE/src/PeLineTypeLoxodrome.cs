/*
 * Solves the rhumb-line (loxodrome) problems on a sphere or an ellipsoid with semi-major axis a
 * and eccentricity squared e2, with angles in radians. distance finds the length and both azimuths
 * between two points from the difference of the Mercator ordinates ln√((1+sinφ)/(1−sinφ)). On the
 * ellipsoid it first converts latitudes through phi_to_chi. coordinate runs the reverse: it steps
 * latitude by the meridian share of the distance and recovers longitude as tan(azimuth) times the
 * ordinate difference. Both branch on PE_SPHERE(e2), handle poles and due east–west courses
 * separately, and write only to output holders that are not null.
 */
using System;

namespace ESRI.ArcGIS.PE
{
  internal class PeLineTypeLoxodrome
  {
    /// <summary>
    /// Inverse problem. az21 is the computed course turned by π unless a pole endpoint replaces one
    /// of the azimuths. Sphere example: phi1 = 0, phi2 = π/4 gives X = ln 2.4142 − ln 1 = 0.8814.
    /// With L = 0.8814 the course is atan2(0.8814, 0.8814) = π/4, and the length is
    /// a·(π/4)/cos(π/4) ≈ 1.1107a.
    /// </summary>
    internal static void distance(double a,
                                  double e2,
                                  double lam1,
                                  double phi1,
                                  double lam2,
                                  double phi2,
                                  /*_OUT_OPT*/ PeDouble distance,
                                  /*_OUT_OPT*/ PeDouble az12,
                                  /*_OUT_OPT*/ PeDouble az21)
    {
      double L; // lambda sub 2 - lambda sub 1 (i.e., difference in longitude)
      double loxodrome; // Loxodrome
      double azth2; // azth2 in the algorithm
      double X;
      double e; // E in the algorithm
      double F; // F in the algorithm
      double Y;
      double chi1;
      double chi2;
      double fsub1;
      double fsub2;
      double Fsin;
      bool pole1;
      bool pole2;

      // L is passed through delta once here, and both the course and the parallel length below use
      // that value.
      L = PeMath.delta((double)(lam2 - lam1));

      // At a pole, sinφ = ±1 makes the ordinate ratio divide by zero or take log 0. X then becomes
      // infinite, so the azimuths at a pole are replaced further down.
      pole1 = PeMacros.PE_EQ((double)(PeMacros.PE_ABS(phi1)),
          PeDefs.PE_PI2);
      pole2 = PeMacros.PE_EQ((double)(PeMacros.PE_ABS(phi2)),
          PeDefs.PE_PI2);

      // Same latitude with no longitude change, or the same pole, is one point, so every output is
      // zero.
      if (PeMacros.PE_EQ(phi1, phi2))
      {
        if (PeMacros.PE_ZERO(L) || pole1)
        {
          if (distance != null) distance.val = 0;
          if (az12 != null) az12.val = 0;
          if (az21 != null) az21.val = 0;
          return;
        }
      }

      if (PeMacros.PE_SPHERE(e2))
      {
        // e and F are √((1+sinφ)/(1−sinφ)) for each end, which is tan(π/4+φ/2); their log
        // difference X is the Mercator ordinate difference, and atan2(L, X) is the course.
        Fsin = Math.Sin(phi1);
        Y = Math.Sin(phi2);
        e = Math.Sqrt((1 + Fsin) / (1 - Fsin));
        F = Math.Sqrt((1 + Y) / (1 - Y));

        X = Math.Log(F) - Math.Log(e);
        loxodrome = Math.Atan2(L, X);

        if (distance != null)
        {
          // A course along a parallel has cos(course) = 0, so the length comes from the parallel
          // arc a·cosφ·|L| instead.
          if (PeMacros.PE_EQ(phi1, phi2))
          {
            distance.val = PeMacros.PE_ABS(a * Math.Cos(phi1) * L);
          }
          else
          {
            // Otherwise the length is the meridian arc between the latitudes divided by
            // cos(course).
            chi1 = a * phi1;
            chi2 = a * phi2;
            distance.val
                = PeMacros.PE_ABS((chi2 - chi1) / Math.Cos(loxodrome));
          }
        }
      }
      else
      {
        // The course uses latitudes converted by phi_to_chi, while the parallel and meridian
        // lengths below still use phi.
        fsub1 = PeMath.phi_to_chi(e2, phi1);
        fsub2 = PeMath.phi_to_chi(e2, phi2);

        Fsin = Math.Sin(fsub1);
        Y = Math.Sin(fsub2);
        e = Math.Sqrt((1 + Fsin) / (1 - Fsin));
        F = Math.Sqrt((1 + Y) / (1 - Y));

        X = Math.Log(F) - Math.Log(e);
        loxodrome = Math.Atan2(L, X);

        if (distance != null)
        {
          if (PeMacros.PE_EQ(phi1, phi2))
          {
            // On the ellipsoid the parallel length is also divided by w(e2, phi1).
            distance.val
                = PeMacros.PE_ABS(a * L * Math.Cos(phi1) / PeMath.w(e2, phi1));
          }
          else
          {
            // The meridian share is the difference of q(a, e2, phi) at the two ends, divided by
            // cos(course) as on the sphere.
            chi1 = PeMath.q(a, e2, phi1);
            chi2 = PeMath.q(a, e2, phi2);
            distance.val
                = PeMacros.PE_ABS((chi2 - chi1) / Math.Cos(loxodrome));
          }
        }
      }

      if ((az12 != null) || (az21 != null))
      {
        // The reverse course is the forward one turned by π. With both ends at poles, these values
        // stand.
        azth2 = PeMath.delta(loxodrome + PeDefs.PE_PI);
        if (!pole1 || !pole2)
        {
          if (pole1 || pole2)
          {
            // A pole start has no usable heading from the ordinate ratio, so az12 comes from lam2:
            // lam2 itself from the south pole, or π − lam2 from the north pole. A pole end sets
            // az21 the same way from lam1.
            if (pole1)
            {
              loxodrome = (phi1 < 0) ? lam2
                      : PeMath.delta(PeDefs.PE_PI - lam2);
            }
            else if (pole2)
            {
              azth2 = (phi2 < 0) ? lam1
                      : PeMath.delta(PeDefs.PE_PI - lam1);
            }
          }
        }
        if (az12 != null) az12.val = loxodrome;
        if (az21 != null) az21.val = azth2;
      }
    }

    /// <summary>
    /// Direct problem: start at (lam1, phi1) and go distance along course az12. A negative distance
    /// becomes positive with the course turned by π, so (−d, α) is handled as (d, α+π).
    /// </summary>
    internal static void coordinate(double a,
                                    double e2,
                                    double lam1,
                                    double phi1,
                                    double distance,
                                    double az12,
                                    /*_OUT_OPT*/ PeDouble lam2,
                                    /*_OUT_OPT*/ PeDouble phi2)
    {
      double phi2_ret;
      double lam2_ret;
      double F; // F in the algorithm
      double e1;
      double fsub2;
      double fshift;
      double Fsin;
      double fsub1;
      double row_ratio1;
      double chi1;
      double chi2;
      bool pole1;

      az12 = PeMath.delta((double)(az12));
      if (distance < 0)
      {
        distance = PeMacros.PE_ABS(distance);
        az12 = PeMath.delta(az12 + PeDefs.PE_PI);
      }

      if (PeMacros.PE_SPHERE(e2))
      {
        pole1 = PeMacros.PE_EQ((double)(PeMacros.PE_ABS(phi1)),
            PeDefs.PE_PI2);
        // From a pole the course is a meridian. Longitude comes from the azimuth, and the angular
        // run distance/a is reduced modulo 2π. A run past π crosses the far pole, so longitude is
        // turned by π there.
        if (pole1)
        {
          lam2_ret = (phi1 < 0) ? az12
                      : PeMath.delta(PeDefs.PE_PI - az12);

          fsub2 = distance / a;
          fsub2 = PeMath.fmod(fsub2, PeDefs.PE_2PI);
          if (fsub2 <= PeDefs.PE_PI)
          {
            phi2_ret = phi1 - PeMacros.PE_SGN(fsub2, phi1);
          }
          else
          {
            lam2_ret = PeMath.delta(lam2_ret + PeDefs.PE_PI);
            phi2_ret = -phi1 + PeMacros.PE_SGN(fsub2 - PeDefs.PE_PI, phi1);
          }
        }
        else if (PeMacros.PE_EQ((double)(PeMacros.PE_ABS(az12)),
            PeDefs.PE_PI2))
        {
          // A due east or west course keeps the latitude and adds distance/(a·cosφ1) to the
          // longitude.
          lam2_ret = PeMath.delta(lam1 + PeMacros.PE_SGN(distance, az12)
                      / (a * Math.Cos(phi1)));
          phi2_ret = phi1;
        }
        else
        {
          // Latitude advances by distance·cos(az12)/a and is clamped at the poles.
          phi2_ret = phi1 + distance * Math.Cos(az12) / a;

          if ((double)(PeMacros.PE_ABS(phi2_ret)) > PeDefs.PE_PI2)
          {
            phi2_ret = PeMacros.PE_SGN(PeDefs.PE_PI2, phi2_ret);
          }

          // A meridian course that reaches a pole keeps lam1. The formula below would multiply a
          // zero tangent by an infinite ordinate.
          if (PeMacros.PE_EQ((double)(PeMacros.PE_ABS(phi2_ret)),
              PeDefs.PE_PI2)
              && (PeMacros.PE_ZERO(az12)
              || PeMacros.PE_EQ((double)(PeMacros.PE_ABS(az12)),
              PeDefs.PE_PI)))
          {
            lam2_ret = lam1;
          }
          else
          {
            // Latitude is held below the fixed limit and its sine capped below 1, so both ordinate
            // ratios stay finite.
            if ((double)(PeMacros.PE_ABS(phi2_ret)) > 1.5707963162581844)
            {
              phi2_ret
                  = PeMacros.PE_SGN(1.5707963162581844, phi2_ret);
            }

            Fsin = Math.Sin(phi1);
            e1 = Math.Sin(phi2_ret);
            if (PeMacros.PE_EQ(1, PeMacros.PE_ABS(e1)))
            {
              e1 = PeMacros.PE_SGN(0.9999999999999999, e1);
            }
            F = Math.Sqrt((1 + Fsin) / (1 - Fsin));
            row_ratio1 = Math.Sqrt((1 + e1) / (1 - e1));

            // The longitude change is tan(az12) times the ordinate difference, the rhumb relation
            // Δλ = tanα·Δψ.
            fshift = Math.Log(row_ratio1) - Math.Log(F);
            lam2_ret = PeMath.delta(lam1 + Math.Tan(az12) * fshift);
          }
        }
      }
      else
      {
        pole1 = PeMacros.PE_EQ((double)(PeMacros.PE_ABS(phi1)),
            PeDefs.PE_PI2);

        if (pole1)
        {
          // This mirrors the sphere's pole case, but the run is divided by rect_r(a, e2) and each
          // latitude passes through mu_to_phi.
          lam2_ret = (phi1 < 0) ? az12
                      : PeMath.delta(PeDefs.PE_PI - az12);

          fsub2 = distance / PeMath.rect_r(a, e2);
          fsub2 = PeMath.fmod(fsub2, PeDefs.PE_2PI);
          if (fsub2 <= PeDefs.PE_PI)
          {
            fsub1 = phi1 - PeMacros.PE_SGN(fsub2, phi1);
            phi2_ret = PeMath.mu_to_phi(e2, fsub1);
          }
          else
          {
            lam2_ret = PeMath.delta(lam2_ret + PeDefs.PE_PI);
            fsub1 = -phi1 + PeMacros.PE_SGN(fsub2 - PeDefs.PE_PI, phi1);
            phi2_ret = PeMath.mu_to_phi(e2, fsub1);
          }
        }
        else if (PeMacros.PE_EQ((double)(PeMacros.PE_ABS(az12)),
            PeDefs.PE_PI2))
        {
          // On the ellipsoid the east–west step is scaled by w(e2, phi1).
          lam2_ret
              = PeMath.delta(lam1 + PeMacros.PE_SGN(distance, az12) * PeMath.w(e2, phi1)
                  / (a * Math.Cos(phi1)));
          phi2_ret = phi1;
        }
        else
        {
          // Meridian progress distance·cos(az12) is added to q(a, e2, phi1), then scaled by
          // (π/2)/q90 into the argument of mu_to_phi, which is clamped to ±π/2.
          row_ratio1 = (distance) * Math.Cos(az12) + PeMath.q(a, e2, phi1);
          fsub1 = 1.5707963267948966 * row_ratio1 / PeMath.q90(a, e2);

          if ((double)(PeMacros.PE_ABS(fsub1)) > 1.5707963267948966)
          {
            fsub1 = PeMacros.PE_SGN(1.5707963267948966, fsub1);
          }

          phi2_ret = PeMath.mu_to_phi(e2, fsub1);

          if (PeMacros.PE_EQ((double)(PeMacros.PE_ABS(phi2_ret)),
              PeDefs.PE_PI2) && (PeMacros.PE_ZERO(az12)
              || PeMacros.PE_EQ((double)(PeMacros.PE_ABS(az12)),
              PeDefs.PE_PI)))
          {
            lam2_ret = lam1;
          }
          else
          {
            // Longitude uses phi_to_chi latitudes. If the end value is clamped below the limit,
            // phi2 is recomputed from it by chi_to_phi.
            chi1 = PeMath.phi_to_chi(e2, phi1);
            chi2 = PeMath.phi_to_chi(e2, phi2_ret);

            if ((double)(PeMacros.PE_ABS(chi2)) > 1.5707963162581844)
            {
              chi2 = PeMacros.PE_SGN(1.5707963162581844, chi2);
              phi2_ret = PeMath.chi_to_phi(e2, chi2);
            }

            Fsin = Math.Sin(chi1);
            e1 = Math.Sin(chi2);
            if (PeMacros.PE_EQ(1, PeMacros.PE_ABS(e1)))
            {
              e1 = PeMacros.PE_SGN(0.9999999999999999, e1);
            }
            F = Math.Sqrt((1 + Fsin) / (1 - Fsin));
            row_ratio1 = Math.Sqrt((1 + e1) / (1 - e1));
            fshift = Math.Log(row_ratio1) - Math.Log(F);
            lam2_ret = PeMath.delta(lam1 + Math.Tan(az12) * fshift);
          }
        }
      }

      if (lam2 != null) lam2.val = lam2_ret;
      if (phi2 != null) phi2.val = phi2_ret;
    }

    internal static int densify_segment(double a,
                                        double e2,
                                        double lam1,
                                        double phi1,
                                        double lam2,
                                        double phi2,
                                        /*_INOUT*/ double[,] coord,
                                        double interval,
                                        int numpts)
    {
      // Delegates to PeLineType.geodetic_densify_segment with a trailing argument of 1;
      // PeLineTypeNormalSection passes 3 in that place.
      return (PeLineType.geodetic_densify_segment(a, e2, lam1, phi1, lam2, phi2,
          coord, interval, numpts, 1));
    }
  }
}
