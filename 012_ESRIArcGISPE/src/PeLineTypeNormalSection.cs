/*
 * Measures and steps along the curve that a plane cuts from the ellipsoid. The plane passes
 * through the axis point n = (0, 0, −e2·n(R,e2,φ1)·sinφ1), the start point, and either the end
 * point (distance) or a point offset along the start azimuth (coordinate). Both methods work on a
 * unit ellipsoid, put the start at longitude 0, and build the plane with
 * PeMath2.plane_equation_coefficients. They then intersect the plane with a vertical section to
 * get the center and axes of the cut ellipse, and measure or advance arc length on that ellipse,
 * scaled by a. Spheres go to PeLineTypeGreatCircle. Poles, the equator, meridians and antipodal
 * cases go to PeLineTypeGreatElliptic or are answered directly. distance calls coordinate to
 * settle which way the forward azimuth points.
 */
using System;

namespace ESRI.ArcGIS.PE
{
  internal class PeLineTypeNormalSection
  {
    /// <summary>
    /// Inverse problem. Each special case returns before the plane is built, and only outputs that
    /// are not null are written.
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
      double[] p1 = new double[3];
      double[] p2 = new double[3];
      double[] n = new double[3];
      double[] P = new double[4];
      double[] V = new double[3];
      double[] W = new double[3];
      double[] RC = new double[3];
      double[] uV = new double[3];
      double[] uW = new double[3];
      double[] uRC = new double[3];
      double[] uuksub1_ = new double[3];
      double[] uuksub2_ = new double[3];
      double[] axis = new double[3];
      double[] origin = new double[3];
      double[] apex = new double[3];
      double[] tangent = new double[3];
      double[] dir1 = new double[3];
      double[] dir2 = new double[3];
      double[] Pm = new double[4];
      double[] Pt = new double[4];
      PeDouble x = new PeDouble();
      PeDouble y = new PeDouble();
      PeDouble z = new PeDouble();
      PeDouble lam_ret = new PeDouble();
      PeDouble phi_ret = new PeDouble();

      double L; // lambda sub 2 - lambda sub 1 (i.e., difference in longitude)
      double R; // unit radius
      double m;
      double A1p;
      double A;
      double B;
      double C;
      double phi0;
      double lam0_rad;
      double e2p;
      double TanPhip;
      double denominator;
      double num;
      double den1;
      double den2;
      double squareroot;
      double r1;
      double node1;
      double node2;
      double q1;
      double q2;
      double lam0;
      double phi1_0;
      double A0p;
      double row_ratio1;
      double row_ratio2;
      double col_ratio;
      double Ne;
      double NesinTheta;
      double deltarc;
      double gamma0;
      double gamma3;
      double centerrc_dot_uV;
      double centerrc_dot_uW;
      double alpha;
      double beta;
      double gamma1;
      double gamma2;
      double C1;
      double cosK;
      double c1;
      double Np;
      double K1 = 0.0;
      double K2 = 0.0;
      int j;

      // If no output is requested, nothing is computed. The later null checks skip outputs that
      // are absent.
      if ((distance == null) && (az12 == null) && (az21 == null))
        return;

      const int X = 0; // P1 and P2 arrays
      const int Y = 1;
      const int Z = 2;

      if (PeMacros.PE_SPHERE(e2))
      {
        PeLineTypeGreatCircle.distance(a, lam1, phi1, lam2, phi2,
            distance, az12, az21);
        return;
      }

      lam2 = PeMath.delta((double)(lam2));
      lam1 = PeMath.delta((double)(lam1));
      L = PeMath.delta((double)(lam2 - lam1));

      // Coincident points, or two points at the same pole, give zero for all outputs.
      if (PeMacros.PE_EQ(phi1, phi2))
      {
        if (PeMacros.PE_EQ(lam1, lam2)
            || PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
        {
          if (distance != null) distance.val = 0;
          if (az12 != null) az12.val = 0;
          if (az21 != null) az21.val = 0;
          return;
        }
      }

      if (PeMacros.PE_EQ(phi1, -phi2))
      {
        // Pole to opposite pole gives length 2·q90(a, e2), with azimuths from the wrapped lam2 as
        // for a meridian leaving a pole. Opposite latitudes on meridians π apart get the same
        // length with zero azimuths.
        if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
        {
          if (distance != null) distance.val = 2 * PeMath.q90(a, e2);
          if (az12 != null)
            az12.val = phi1 > 0
                    ? PeMath.delta(PeDefs.PE_PI - PeMath.delta((double)(lam2)))
                    : PeMath.delta((double)(lam2));
          if (az21 != null)
            az21.val = phi1 > 0
                    ? PeMath.delta((double)(lam2))
                    : PeMath.delta(PeDefs.PE_PI - PeMath.delta((double)(lam2)));
          return;
        }
        if (PeMacros.PE_EQ(PeMacros.PE_ABS(L), PeDefs.PE_PI))
        {
          if (distance != null) distance.val = 2 * PeMath.q90(a, e2);
          if (az12 != null) az12.val = 0;
          if (az21 != null) az21.val = 0;
          return;
        }
      }

      // These cases go to PeLineTypeGreatElliptic. For example, with phi1 = 0, n[Z] is 0 and the
      // plane passes through the center.
      if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2)
          || PeMacros.PE_EQ(PeMacros.PE_ABS(phi2), PeDefs.PE_PI2)
          || PeMacros.PE_EQ(lam1, lam2)
          || PeMacros.PE_EQ(PeMacros.PE_ABS(L), PeDefs.PE_PI)
          || PeMacros.PE_ZERO(phi1))
      {
        PeLineTypeGreatElliptic.distance(a, e2, lam1, phi1, lam2, phi2,
            distance, az12, az21);
        return;
      }

      // R = 1 gives the unit ellipsoid; the quadratic below uses its section x² + z²/(1−e2) = 1,
      // and m = √(1−e2) is the semi-minor axis.
      R = 1;
      m = Math.Sqrt((double)(1 - e2));

      // Moving the start to lam1 = 0 keeps p1 in the x–z plane. L still carries the sign of the
      // original longitude difference.
      lam2 = PeMath.delta((double)(lam2 - lam1));
      lam1 = 0;

      PeMath.curv_to_cart(R, e2, phi1, lam1, 0, x, y, z);
      p1[X] = x.val;
      p1[Y] = y.val;
      p1[Z] = z.val;

      PeMath.curv_to_cart(R, e2, phi2, lam2, 0, x, y, z);
      p2[X] = x.val;
      p2[Y] = y.val;
      p2[Z] = z.val;

      n[X] = 0;
      n[Y] = 0;
      n[Z] = -e2 * PeMath.n(R, e2, phi1) * Math.Sin(phi1);

      // Swapping p1 and p2 by the sign of lam2 reverses the plane's normal, keeping its
      // orientation tied to the side the end lies on.
      if (lam2 < 0)
      {
        PeMath2.plane_equation_coefficients(n, p2, p1, P, true, 0);
      }
      else
      {
        PeMath2.plane_equation_coefficients(n, p1, p2, P, true, 0);
      }

      // With A1p fixed at 1, (A, B, C) is used as a unit normal. phi0 is its angle from the
      // z-axis, and lam0_rad is the direction of its horizontal part, used to rotate points below.
      A1p = 1;
      A = P[X];
      B = P[Y];
      C = P[Z];

      phi0 = Math.Acos(C / A1p);
      lam0_rad = Math.Atan2(-B, -A);

      // This is x² + (T·x + n[Z])²/e2p = 1 multiplied out, with T = tan(phi0). node1 and node2 are
      // its roots and q1, q2 their heights. Their midpoint (lam0, phi1_0) is the center of the cut
      // ellipse, and A0p, the zabs of the first root's offset from it, serves as one semi-axis.
      e2p = 1 - e2;
      TanPhip = Math.Tan(phi0);
      denominator = 1 + TanPhip * TanPhip / e2p;
      num = 2 * n[Z] * TanPhip / e2p;
      den1 = n[Z] * n[Z] / e2p - 1;

      squareroot = Math.Sqrt(num * num - 4 * denominator * den1);
      r1 = 2 * denominator;
      node1 = (-num + squareroot) / r1;
      node2 = (-num - squareroot) / r1;
      q1 = TanPhip * node1 + n[Z];
      q2 = TanPhip * node2 + n[Z];
      lam0 = (node1 + node2) / 2.0;
      phi1_0 = (q1 + q2) / 2.0;
      A0p = PeMath2.zabs(node1 - lam0, q1 - phi1_0);

      // Refines a latitude from a start of phi1_0/m·π/2, subtracting each step until PE_ZERO
      // reports it small or 100 passes are done; the last value is then used. Its den1 gives node2
      // = √(den1² − lam0²), used as the other semi-axis.
      row_ratio1 = phi1_0 / m * PeDefs.PE_PI2;
      for (j = 0; j < 100; j++)
      {
        Ne = PeMath.w(e2, row_ratio1);
        NesinTheta = Ne * Ne;
        deltarc = (NesinTheta / Math.Cos(row_ratio1)) * (Math.Sin(row_ratio1)
                  - (phi1_0 * Ne / (R * (1 - e2))));

        if (PeMacros.PE_ZERO(deltarc))
        {
          break;
        }
        row_ratio1 -= deltarc;
      }
      den1 = PeMath.n(R, e2, row_ratio1) * Math.Cos(row_ratio1);
      node2 = Math.Sqrt((den1 - lam0) * (den1 + lam0));

      // gamma0 = 1 − A0p/node2 acts as a flattening, and gamma3 = gamma0(2 − gamma0) as the
      // matching eccentricity squared. Example: A0p = 0.99 and node2 = 1 give gamma0 = 0.01 and
      // gamma3 = 0.0199.
      gamma0 = 1 - A0p / node2;
      gamma3 = gamma0 * (2 - gamma0);

      RC[X] = lam0;
      RC[Y] = -node2;
      RC[Z] = phi1_0;

      // Rotating p1 and p2 about z by −lam0_rad puts them in the frame where the center sits at
      // (lam0, 0, phi1_0). uV, uW and uRC are offsets from that center, with RC at the −y end of
      // the node2 axis.
      col_ratio = Math.Cos(-lam0_rad);
      row_ratio2 = Math.Sin(-lam0_rad);

      V[X] = col_ratio * p1[X] - row_ratio2 * p1[Y];
      V[Y] = row_ratio2 * p1[X] + col_ratio * p1[Y];
      V[Z] = p1[Z];

      W[X] = col_ratio * p2[X] - row_ratio2 * p2[Y];
      W[Y] = row_ratio2 * p2[X] + col_ratio * p2[Y];
      W[Z] = p2[Z];

      uV[X] = V[X] - lam0;
      uV[Y] = V[Y] - 0;
      uV[Z] = V[Z] - phi1_0;

      uW[X] = W[X] - lam0;
      uW[Y] = W[Y] - 0;
      uW[Z] = W[Z] - phi1_0;

      uRC[X] = RC[X] - lam0;
      uRC[Y] = RC[Y] - 0;
      uRC[Z] = RC[Z] - phi1_0;

      den1 = PeMath2.vector3d_magnitude(uV);
      den2 = PeMath2.vector3d_magnitude(uW);
      denominator = PeMath2.vector3d_magnitude(uRC);

      centerrc_dot_uV = PeMath2.vector3d_dot_product(uRC, uV);
      centerrc_dot_uW = PeMath2.vector3d_dot_product(uRC, uW);

      PeMath2.vector3d_cross_product(uRC, uV, uuksub1_);
      PeMath2.vector3d_cross_product(uRC, uW, uuksub2_);
      // alpha and beta are angles at the center from the uRC axis to each point. beta turns
      // negative when the two cross products point opposite ways, meaning the points lie on
      // opposite sides of that axis.
      alpha = Math.Acos(centerrc_dot_uV / (denominator * den1));
      beta = Math.Acos(centerrc_dot_uW / (denominator * den2));
      beta *= PeMacros.PE_SGN(1.0, PeMath2.vector3d_dot_product(uuksub1_, uuksub2_));

      if ((PeMacros.PE_ABS(alpha) >= PeDefs.PE_PI2)
          && (PeMacros.PE_ABS(beta) >= PeDefs.PE_PI2)
          || PeMacros.PE_ABS(alpha - beta) > PeDefs.PE_PI)
      {
        // If both angles pass π/2, or they differ by more than π, each is folded to π − |angle|
        // with its sign kept.
        alpha = (PeDefs.PE_PI - PeMacros.PE_ABS(alpha)) *
                PeMacros.PE_SGN(1.0, alpha);
        beta = (PeDefs.PE_PI - PeMacros.PE_ABS(beta)) * PeMacros.PE_SGN(1.0, beta);
      }

      // The angles pass through phig_to_phi with gamma3. The difference of q on the cut ellipse,
      // times a, gives the length C1.
      gamma1 = PeMath.phig_to_phi(gamma3, alpha);
      gamma2 = PeMath.phig_to_phi(gamma3, beta);
      q2 = PeMath.q(node2, gamma3, gamma1);
      q1 = PeMath.q(node2, gamma3, gamma2);
      C1 = PeMacros.PE_ABS(q1 - q2) * a;

      // acos of P[Y], signed by L, gives a start azimuth but cannot tell a course from its
      // reverse. coordinate is run with C1 and K1; if it misses the end point, it is run again
      // with K1 + π, and whichever lands closer by zabs of the misses wins.
      cosK = P[Y] / A1p;
      cosK *= -PeMacros.PE_SGN(1, L);
      K1 = Math.Acos(cosK) * PeMacros.PE_SGN(1, L);
      coordinate(a, e2, lam1, phi1, C1, K1, lam_ret, phi_ret);

      if ((!PeMacros.PE_EQ(lam2, lam_ret.val))
           || (!PeMacros.PE_EQ(phi2, phi_ret.val)))
      {
        c1 = PeMath2.zabs(PeMath.delta((double)(lam2 - lam_ret.val)),
            phi2 - phi_ret.val);
        coordinate(a, e2, lam1, phi1, C1,
            PeMath.delta((double)(K1 + PeDefs.PE_PI)), lam_ret, phi_ret);
        col_ratio = PeMath2.zabs(PeMath.delta((double)(lam2 - lam_ret.val)),
            phi2 - phi_ret.val);
        if (col_ratio < c1)
        {
          K1 = PeMath.delta((double)(K1 + PeDefs.PE_PI));
        }
      }

      // Meridian plane through the second point
      axis[X] = 0;
      axis[Y] = 0;
      axis[Z] = m;
      origin[X] = 0;
      origin[Y] = 0;
      origin[Z] = 0;
      PeMath2.plane_equation_coefficients(origin, axis, p2, Pm, true, 0);

      // Tangent plane at the second point
      if (PeMacros.PE_ZERO(phi2))
      {
        // At the equator the tangent plane is vertical, so a point straight above p2 at height R
        // serves as apex.
        apex[X] = p2[X];
        apex[Y] = p2[Y];
        apex[Z] = R;
        tangent[X] = R * Math.Cos(lam2) - R * Math.Sin(lam2);
        tangent[Y] = R * Math.Sin(lam2) + R * Math.Cos(lam2);
        tangent[Z] = p2[Z];
      }
      else
      {
        // Elsewhere the apex lies on the z-axis at p2[Z] ± tan(π/2 − |phi2|)·Np, where the tangent
        // cone at latitude phi2 meets it.
        Np = PeMath.n(R, e2, phi2) * Math.Cos(phi2);
        apex[X] = 0;
        apex[Y] = 0;
        apex[Z] = p2[Z] + Math.Tan(PeDefs.PE_PI2 - PeMacros.PE_ABS(phi2))
                  * Np * PeMacros.PE_SGN(1, phi2);
        tangent[X] = Np * Math.Cos(lam2) - Np * Math.Sin(lam2);
        tangent[Y] = Np * Math.Sin(lam2) + Np * Math.Cos(lam2);
        tangent[Z] = p2[Z];
      }
      PeMath2.plane_equation_coefficients(p2, tangent, apex, Pt, true, 1);

      // Cross products of the tangent plane with the meridian plane and with the cutting plane
      // give the two directions at p2. The angle between them, signed opposite to L, is K2.
      PeMath2.vector3d_cross_product(Pt, Pm, dir1);
      PeMath2.vector3d_cross_product(Pt, P, dir2);
      cosK = PeMath2.vector3d_dot_product(dir1, dir2)
             / (PeMath2.vector3d_magnitude(dir1) * PeMath2.vector3d_magnitude(dir2));
      cosK *= PeMacros.PE_SGN(1, L);
      K2 = Math.Acos(cosK) * -PeMacros.PE_SGN(1, L);

      // When K1 and K2 share a sign, K2 is turned by π through delta.
      if (K1 > 0 && K2 > 0)
      {
        K2 = PeMath.delta(K2 + PeDefs.PE_PI);
      }
      else if (K1 < 0 && K2 < 0)
      {
        K2 = PeMath.delta(K2 + PeDefs.PE_PI);
      }

      if (distance != null) distance.val = C1;
      if (az12 != null) az12.val = K1;
      if (az21 != null) az21.val = K2;
    }

    /// <summary>
    /// Direct problem. Builds the plane through n, p1 and a point V offset along az12, advances q
    /// along the cut ellipse by distance/a, and converts the result back to longitude and latitude.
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
      double[] p1 = new double[3];
      double[] p2_prime = new double[3];
      double[] p2 = new double[3];
      double[] n = new double[3];
      double[] V = new double[3];
      double[] RC = new double[3];
      double[] P = new double[4];
      double[] uV = new double[3];
      double[] uRC = new double[3];
      PeDouble lam_ret = new PeDouble();
      PeDouble phi_ret = new PeDouble();
      PeDouble h_ret = new PeDouble();
      PeDouble x = new PeDouble();
      PeDouble y = new PeDouble();
      PeDouble z = new PeDouble();

      double R;
      double N1;
      double cu;
      double su;
      double sinlamx;
      double phi2_ret;
      double lam2_ret;
      double A1p;
      double A;
      double B;
      double C;
      double e2p;
      double c1;
      double row_ratio2;
      double row_ratio1;
      double col_ratio;
      double m;
      double deltaK1;
      double deltaK2;
      double denominator;
      double num;
      double den1;
      double den2;
      double node2;
      double q1;
      double q2;
      double lam0;
      double phi1_0;
      double A0p;
      double Ne;
      double NesinTheta;
      double deltarc;
      double ar;
      double gamma0;
      double gamma3;
      double centerrc_dot_uV;
      double alpha;
      double gamma1;
      double gamma2;
      int j;

      const int X = 0; // P1 and P2 arrays
      const int Y = 1;
      const int Z = 2;

      if ((lam2 == null) && (phi2 == null))
        return;

      // Check if we have a sphere.
      if (PeMacros.PE_SPHERE(e2))
      {
        PeLineTypeGreatCircle.coordinate(a, lam1, phi1, distance, az12,
            lam2, phi2);
        return;
      }

      // A zero distance returns the start point unchanged.
      if (PeMacros.PE_ZERO(distance))
      {
        if (lam2 != null) lam2.val = lam1;
        if (phi2 != null) phi2.val = phi1;
        return;
      }

      az12 = PeMath.delta((double)(az12));
      if (distance < 0)
      {
        distance = PeMacros.PE_ABS(distance);
        az12 = PeMath.delta((double)(az12 + PeDefs.PE_PI));
      }

      lam1 = PeMath.delta(lam1);
      phi1 = PeMath.delta(phi1);
      // Latitudes past ±π/2 fold over the pole with longitude turned by π. Example: phi1 = 1.7453
      // (100°) becomes π − 1.7453 = 1.3963 (80°).
      if ((double)(PeMacros.PE_ABS(phi1)) > PeDefs.PE_PI2)
      {
        lam1 = PeMath.delta((double)(lam1 + PeDefs.PE_PI));
        phi1 = PeMacros.PE_SGN(PeDefs.PE_PI, phi1) - phi1;
      }

      // A pole or equator start, or a due north or south course, goes to PeLineTypeGreatElliptic.
      if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2)
          || PeMacros.PE_ZERO(phi1)
          || PeMacros.PE_ZERO(az12)
          || PeMacros.PE_EQ(PeMacros.PE_ABS(az12), PeDefs.PE_PI))
      {
        PeLineTypeGreatElliptic.coordinate(a, e2, lam1, phi1, distance, az12,
            lam2, phi2);
        return;
      }

      R = 1;
      m = Math.Sqrt((double)(1 - e2));

      // deltaK1 is the arc length on the unit ellipsoid.
      deltaK1 = distance / a;
      row_ratio1 = 0;

      PeMath.curv_to_cart(R, e2, phi1, row_ratio1, 0, x, y, z);
      p1[X] = x.val;
      p1[Y] = y.val;
      p1[Z] = z.val;

      n[X] = 0;
      n[Y] = 0;
      n[Z] = -e2 * PeMath.n(R, e2, phi1) * Math.Sin(phi1);

      col_ratio = PeMath.n(R, e2, phi1);

      // sin(π/2 − az12) = cos(az12) and cos(π/2 − az12) = sin(az12). So V moves the
      // col_ratio-based point cos(az12) along (−sinφ1, 0, cosφ1) and sin(az12) along y.
      lam2_ret = PeMath.delta((double)(PeDefs.PE_PI2 - az12));
      sinlamx = Math.Sin(lam2_ret);
      cu = Math.Cos(phi1);

      su = Math.Sin(phi1);
      V[X] = col_ratio * cu - su * sinlamx;
      V[Y] = Math.Cos(lam2_ret);
      V[Z] = (1.0 - e2) * col_ratio * su + cu * sinlamx;

      // Point order depends on the sign of az12, as lam2 does in distance.
      if (az12 < 0)
      {
        PeMath2.plane_equation_coefficients(n, V, p1, P, true, 0);
      }
      else
      {
        PeMath2.plane_equation_coefficients(n, p1, V, P, true, 0);
      }

      A1p = 1;
      A = P[X];
      B = P[Y];
      C = P[Z];

      // phi2_ret and lam2_ret hold the plane's tilt and direction until the end. The quadratic and
      // refining loop repeat those in distance.
      phi2_ret = Math.Acos(C / A1p);
      lam2_ret = Math.Atan2(-B, -A);

      e2p = 1 - e2;
      row_ratio2 = Math.Tan(phi2_ret);
      denominator = 1 + row_ratio2 * row_ratio2 / e2p;
      num = 2 * n[Z] * row_ratio2 / e2p;
      den1 = n[Z] * n[Z] / e2p - 1;
      row_ratio2 = Math.Sqrt(num * num - 4 * denominator * den1);
      den2 = 2 * denominator;
      row_ratio1 = (-num + row_ratio2) / den2;
      node2 = (-num - row_ratio2) / den2;

      row_ratio2 = Math.Tan(phi2_ret);
      q1 = row_ratio2 * row_ratio1 + n[Z];
      q2 = row_ratio2 * node2 + n[Z];
      lam0 = (row_ratio1 + node2) / 2.0;
      phi1_0 = (q1 + q2) / 2.0;

      A0p = PeMath2.zabs(row_ratio1 - lam0, q1 - phi1_0);

      c1 = phi1_0 / m * PeDefs.PE_PI2;
      for (j = 0; j < 100; j++)
      {
        Ne = PeMath.w(e2, c1);
        NesinTheta = Ne * Ne;
        deltarc = (NesinTheta / Math.Cos(c1))
                  * (Math.Sin(c1) - (phi1_0 * Ne / (R * (1 - e2))));

        if (PeMacros.PE_ZERO(deltarc))
        {
          break;
        }
        c1 -= deltarc;
      }

      row_ratio1 = PeMath.n(R, e2, c1) * Math.Cos(c1);
      ar = Math.Sqrt((row_ratio1 - lam0) * (row_ratio1 + lam0));

      gamma0 = 1 - A0p / ar;
      gamma3 = gamma0 * (2 - gamma0);

      RC[X] = lam0;
      RC[Y] = -ar;
      RC[Z] = phi1_0;

      row_ratio1 = Math.Cos(-lam2_ret);
      row_ratio2 = Math.Sin(-lam2_ret);

      V[X] = row_ratio1 * p1[X] - row_ratio2 * p1[Y];
      V[Y] = row_ratio2 * p1[X] + row_ratio1 * p1[Y];
      V[Z] = p1[Z];

      uV[X] = V[X] - lam0;
      uV[Y] = V[Y] - 0;
      uV[Z] = V[Z] - phi1_0;

      uRC[X] = RC[X] - lam0;
      uRC[Y] = RC[Y] - 0;
      uRC[Z] = RC[Z] - phi1_0;

      centerrc_dot_uV = PeMath2.vector3d_dot_product(uRC, uV);

      den1 = PeMath2.vector3d_magnitude(uV);
      den2 = PeMath2.vector3d_magnitude(uRC);
      alpha = Math.Acos(centerrc_dot_uV / (den2 * den1));
      // alpha takes the sign of uV[X], the side of the center on which the start lies.
      alpha *= PeMacros.PE_SGN(1.0, uV[X]);

      // The start becomes q1 on the cut ellipse. Adding deltaK1 in the direction of az12's sign
      // and dividing by q90 gives a fraction of a quarter arc, turned into an angle by delta and
      // mu_to_phi. Example: q2 equal to q90 gives row_ratio1 = 1 and deltaK2 = π/2.
      gamma1 = PeMath.phig_to_phi(gamma3, alpha);
      q1 = PeMath.q(ar, gamma3, gamma1);
      q2 = q1 + (deltaK1 * PeMacros.PE_SGN(1, az12));
      row_ratio1 = q2 / PeMath.q90(ar, gamma3);
      deltaK2 = PeMath.delta((double)(row_ratio1 * PeDefs.PE_PI2));
      gamma2 = PeMath.mu_to_phi(gamma3, deltaK2);
      // num and den1 place the new point in the cut ellipse's own frame. V tilts it by phi2_ret;
      // the center shift and rotation by lam2_ret + lam1 restore the original longitude frame
      // before cart_to_curv.
      N1 = PeMath.n(ar, gamma3, gamma2);
      num = N1 * Math.Sin(gamma2) * (1 - gamma3);
      den1 = N1 * Math.Cos(gamma2) * -1;

      V[X] = num * Math.Cos(phi2_ret);
      V[Y] = den1;
      V[Z] = num * Math.Sin(phi2_ret);

      p2_prime[X] = V[X] + lam0;
      p2_prime[Y] = V[Y] + 0;
      p2_prime[Z] = V[Z] + phi1_0;

      den2 = PeMath.delta((double)(lam2_ret + lam1));
      row_ratio1 = Math.Cos(den2);
      row_ratio2 = Math.Sin(den2);

      p2[X] = p2_prime[X] * row_ratio1 + p2_prime[Y] * -row_ratio2;
      p2[Y] = p2_prime[X] * row_ratio2 + p2_prime[Y] * row_ratio1;
      p2[Z] = p2_prime[Z];

      PeMath.cart_to_curv(R, e2, p2[X], p2[Y], p2[Z], phi_ret, lam_ret, h_ret);

      if (lam2 != null) lam2.val = lam_ret.val;
      if (phi2 != null) phi2.val = phi_ret.val;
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
      // Delegates to PeLineType.geodetic_densify_segment with a trailing argument of 3, where
      // PeLineTypeLoxodrome passes 1.
      return (PeLineType.geodetic_densify_segment(a, e2, lam1, phi1, lam2, phi2,
          coord, interval, numpts, 3));
    }
  }
}
