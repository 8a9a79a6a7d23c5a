/*
 * Projects longitude/latitude pairs in radians to planar x/y and back, on a sphere or an ellipsoid
 * as PE_SPHERE(e2) decides. constants precomputes a PeConstants holding 2 doubles for the sphere
 * or 123 for the ellipsoid, and forward and inverse read these by fixed offsets, building them
 * themselves when dconst is null. forward uses closed forms on the sphere and power series in the
 * longitude difference on the ellipsoid. inverse takes a series estimate and refines it by
 * Newton's method: pe_gauss_eqtn gives the residual, pe_gauss_jacobian the derivatives, pe_ludcmp
 * and pe_lubksb solve for the step, and pe_lnsrch backtracks along it.
 */
using System;
namespace ESRI.ArcGIS.PE {

  internal class PePrjGaussKruger {

    /// <summary>
    /// Slot indices into sph (0 and 1) and into parm (2, 5 and 6); forward, inverse and constants
    /// all read the same slots.
    /// </summary>
    private const int PE_SPH_MAJOR_AXIS = 0;
    private const int PE_SPH_E2 = 1;
    private const int PE_PARM_LONGITUDE_OF_CENTRAL_MERIDIAN = 2;
    private const int PE_PARM_SCALE_FACTOR = 5;
    private const int PE_PARM_LATITUDE_OF_ORIGIN = 6;

    // Forward projection function.
    //
    // \param sph array containing the major axis and eccentricity squared of the ellipsoid
    // \param parm array containing the projection's parameters
    // \param n_in number of coordinate pairs
    // \param coord array of x and y coordinate values
    // \param iconst integer constants
    // \param dconst double constants
    //
    internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
      // Set only when the caller supplies no precomputed constants and they must be built from sph
      // and parm.
      PeConstants pJunkConstants = null;

      double a = sph[PE_SPH_MAJOR_AXIS];
      double e2 = sph[PE_SPH_E2];
      double lambda0 = parm[PE_PARM_LONGITUDE_OF_CENTRAL_MERIDIAN];
      double phi0 = parm[PE_PARM_LATITUDE_OF_ORIGIN];
      double k0 = parm[PE_PARM_SCALE_FACTOR];

      double phi, lambda_minus_lambda0, N, cos_phi, sin_2_phi, cos_2_phi, mu;
      double Rr = 0.0, ep2 = 0.0, mu0 = 0.0, rec_lat_scale_factor = 0.0, rec_lon_scale_factor = 0.0;
      double A2, B2, C2, D2;
      double X, Y;
      // Sizes follow the ellipsoid layout of dvals: three leading scalars, then 102 series
      // coefficients, then 18 values for the phi_to_mu_wconst conversion, 123 in all.
      double[] T = new double[102];
      double[] mu_const = new double[18];

      if (dconst == null) {
        // A null result makes the function report zero converted points without touching coord.
        pJunkConstants = constants(sph, parm);
        if (pJunkConstants == null)
          return 0;
        dconst = pJunkConstants.getDvals();
        iconst = pJunkConstants.getIvals();
      }

      if (PeMacros.PE_SPHERE(e2)) {
        rec_lat_scale_factor = dconst[0];
        rec_lon_scale_factor = dconst[1];
      } else {
        ep2 = dconst[0];
        mu0 = dconst[1];
        Rr = dconst[2];
        // T takes dvals[3..104] and mu_const takes dvals[105..122], mirroring the offsets
        // constants writes to.
        Array.Copy(dconst, 3, T, 0, 102);
        Array.Copy(dconst, 3 + 102, mu_const, 0, 18);
      }

      // Incremented once per pair with no early exit, so for non-negative n_in the return value
      // equals n_in.
      int m = 0;
      for (int i = 0; i < n_in; i++) {
        phi = coord[i, 1];
        // Longitude is taken relative to the central meridian and passed through PeMath.delta
        // before either branch uses it.
        lambda_minus_lambda0 = PeMath.delta(coord[i, 0] - lambda0);

        if (PeMacros.PE_SPHERE(e2)) {
          // A latitude equal to the pole value is moved just inside it before tan or the series
          // terms are evaluated.
          if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi), 1.5707963267948966))
            phi = PeMacros.PE_SGN(1.570796326794891, phi);
          double tempD = System.Math.Cos(phi) * System.Math.Sin(lambda_minus_lambda0);
          // B = cos φ·sin Δλ reaches ±1 on the equator 90° from the central meridian; it is pulled
          // just below 1 so the log's denominator 1 − B never becomes zero.
          if (PeMacros.PE_EQ(PeMacros.PE_ABS(tempD), 1.0))
            tempD = PeMacros.PE_SGN((1.0 - 0.0000000000000036), tempD);
          // dconst[1] is half of a·k0, so X = a·k0·½·ln((1+B)/(1−B)); for example B = 0.5 gives
          // ½·ln 3 ≈ 0.549, X ≈ 0.549·a·k0.
          X = rec_lon_scale_factor * System.Math.Log((1 + tempD) / (1.0 - tempD));
          // dconst[0] is a·k0 here; at φ = 0 and Δλ = 0 the atan2 is 0, so Y = −a·k0·φ0 and points
          // on the latitude of origin get Y = 0 on the central meridian.
          Y = rec_lat_scale_factor * (System.Math.Atan2(System.Math.Tan(phi), System.Math.Cos(lambda_minus_lambda0)) - phi0);
        } else {

          if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi), 1.5707963267948966))
            phi = PeMacros.PE_SGN(1.570796326794891, phi);

          // Every series coefficient below scales with N, which is k0 times PeMath.n(a, e2, φ).
          N = k0 * PeMath.n(a, e2, phi);

          // x holds Δλ², so both coordinates below are polynomials in it evaluated in nested
          // (Horner) form.
          double x = lambda_minus_lambda0 * lambda_minus_lambda0;
          cos_phi = System.Math.Cos(phi);
          sin_2_phi = System.Math.Sin(2 * phi);
          cos_2_phi = System.Math.Cos(2 * phi);

          mu = PeMath3.phi_to_mu_wconst(e2, phi, mu_const);
          // Meridian term: k0·Rr times the difference from mu0, the value of phi_to_mu_wconst at
          // the latitude of origin, so A2 is 0 when φ equals φ0.
          A2 = k0 * Rr * (mu - mu0);

          B2 = (N / 4) * sin_2_phi;
          // C2 uses T[0..3], D2 uses T[4..10] and D4 uses T[11..16], all precomputed from n in
          // constants; A4 and E4 use fixed integer coefficients.
          C2 = N / 192 * sin_2_phi * (T[0] + cos_2_phi * (T[1] + cos_2_phi * (T[2] + cos_2_phi * T[3])));
          D2 = N / 23040 * sin_2_phi * (T[4] + cos_2_phi * (T[5] + cos_2_phi * (T[6] + cos_2_phi * (T[7] + cos_2_phi * (T[8] + cos_2_phi * (T[9] + cos_2_phi * T[10]))))));

          double A4 = N / 80640 * sin_2_phi * (-148 + cos_2_phi * (63 + cos_2_phi * (840 + cos_2_phi * 630)));
          double B3 = N * cos_phi;
          double C3 = (N / 24) * cos_phi * (ep2 + cos_2_phi * (4 + ep2 * (2 + cos_2_phi)));
          double D4 = N / 1920 * cos_phi * (T[11] + cos_2_phi * (T[12] + cos_2_phi * (T[13] + cos_2_phi * (T[14] + cos_2_phi * (T[15] + cos_2_phi * T[16])))));
          double E4 = N / 5040 * cos_phi * (-30 + cos_2_phi * (-59 + cos_2_phi * (60 + cos_2_phi * 90)));

          // Northing uses even powers of Δλ (A2 + B2Δλ² + C2Δλ⁴ + D2Δλ⁶ + A4Δλ⁸) and easting odd
          // powers (B3Δλ + C3Δλ³ + D4Δλ⁵ + E4Δλ⁷); on the central meridian Δλ = 0 gives X = 0 and
          // Y = A2.
          Y = A2 + x * (B2 + x * (C2 + x * (D2 + x * A4)));
          X = lambda_minus_lambda0 * (B3 + x * (C3 + x * (D4 + x * E4)));
        }

        // Results overwrite the input in place: column 0 goes from longitude to x, column 1 from
        // latitude to y.
        coord[i, 0] = X;
        coord[i, 1] = Y;
        m++;
      }
      return m;
    }

    // Inverse projection function.
    //
    // \param sph array containing the major axis and eccentricity squared of the ellipsoid
    // \param parm array containing the projection's parameters
    // \param n_in number of coordinate pairs
    // \param coord array of x and y coordinate values
    // \param iconst integer constants
    // \param dconst double constants
    static internal int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
      PeConstants pJunkConstants = null;

      double a = sph[PE_SPH_MAJOR_AXIS];
      double e2 = sph[PE_SPH_E2];
      double lambda0 = parm[PE_PARM_LONGITUDE_OF_CENTRAL_MERIDIAN];
      double phi0 = parm[PE_PARM_LATITUDE_OF_ORIGIN];
      double k0 = parm[PE_PARM_SCALE_FACTOR];

      double lambda = 0.0, phi = 0.0, X, Y;
      double mu;
      double Rr = 0.0, ep2 = 0.0, mu0 = 0.0, rec_lat_scale_factor = 0.0;
      double R, cos_phi, sin_phi, sin2_phi, cos2_phi, tan_phi, tan2_phi, ep2cos2_phi;
      double A2, B2, C2, D2, A3, B3, C3, D3;
      double[] T = new double[102];
      double[] mu_const = new double[18];
      int i, k;
      // One COEFFS instance is reused for every point; its fields are reassigned per point before
      // the Newton iteration reads them.
      COEFFS cC = new COEFFS();
      int mN, kk;
      double[] znal1 = new double[2];
      double[] znal2 = new double[2];
      double[] delta_vctr = new double[2];
      double[,] jacobian_mtrx = new double[2, 2];
      int[] indx_vctr = new int[2];

      // Newton runs at most 75 steps; the three tolerances are 1e-16 and ALF scales the largest
      // step the line search may take.
      int ITMAX = 75;
      double EPS = 0.0000000000000001;
      double TOLERANCE = 0.0000000000000001;
      double TOLERANCE_F = 0.0000000000000001;
      double ALF = 0.03665191429188092;
      PeInteger deo = new PeInteger();
      double fval;
      PeDouble fvalO = new PeDouble();
      double delta_f, global_maximum_g;
      double[] root_vctr = new double[2];
      double[] old_root_vctr = new double[2];

      int kg;
      bool is_valid_result, is_ok;
      PeBoolean is_local_min = new PeBoolean();

      if (dconst == null) {
        pJunkConstants = constants(sph, parm);
        if (pJunkConstants == null)
          return 0;
        dconst = pJunkConstants.getDvals();
        iconst = pJunkConstants.getIvals();
      }

      if (PeMacros.PE_SPHERE(e2)) {
        rec_lat_scale_factor = dconst[0];
      } else {
        ep2 = dconst[0];
        mu0 = dconst[1];
        Rr = dconst[2];
        Array.Copy(dconst, 3, T, 0, 102);
        Array.Copy(dconst, 3 + 102, mu_const, 0, 18);
      }

      int j = 0;
      // j counts only points that receive a result; a point whose first residual is infinite is
      // written as NaN and skipped by continue, so j can be less than n_in.
      for (i = 0; i < n_in; i++) {
        X = coord[i, 0];
        Y = coord[i, 1];

        if (PeMacros.PE_SPHERE(e2)) {
          // tempX + tempY is 2·cosh and tempX − tempY is 2·sinh of X/(a·k0), since dconst[0] is
          // a·k0.
          double tempX = System.Math.Exp(X / rec_lat_scale_factor);
          double tempY = System.Math.Exp(-X / rec_lat_scale_factor);
          double y0Y = Y / rec_lat_scale_factor + phi0;
          double sinY0Y = 2.0 * System.Math.Sin(y0Y) / (tempX + tempY);
          // Rounding can push the sine just past ±1, so it is clamped before Asin, which would
          // otherwise return NaN.
          sinY0Y = PeMacros.PE_ABS(sinY0Y) <= 1.0 ? sinY0Y : sinY0Y > 0 ? 1.0 : -1.0;
          phi = System.Math.Asin(sinY0Y);
          lambda = System.Math.Atan2(tempX - tempY, 2 * System.Math.Cos(y0Y));
        } else {
          // Inverts the forward meridian term Y = k0·Rr·(mu − mu0) with the series terms dropped,
          // giving the starting (footpoint) value.
          mu = Y / (k0 * Rr) + mu0;

          // A mu within the tiny tolerance of zero maps straight to φ = 0; otherwise
          // mu_to_phi_wconst uses the same mu_const as the forward direction.
          phi = PeMacros.PE_ZERO_EPS(mu, 1.1102230246251565e-16) ? 0.0 : PeMath3.mu_to_phi_wconst(e2, mu, mu_const);

          cos_phi = System.Math.Cos(phi);
          cos2_phi = cos_phi * cos_phi;

          sin_phi = System.Math.Sin(phi);
          sin2_phi = sin_phi * sin_phi;

          tan_phi = System.Math.Tan(phi);
          tan2_phi = tan_phi * tan_phi;

          ep2cos2_phi = ep2 * cos2_phi;

          // R is the easting scaled by a·k0; the closed-form start below is a series in it.
          R = X / (a * k0);
          double RR = R * R;
          double one_minus_e2 = 1 - e2;
          // ESph = 1 − e2·sin²φ evaluated at the footpoint latitude; its powers and square root
          // scale each series coefficient.
          double ESph = 1 - e2 * sin2_phi;
          double rootESph = System.Math.Sqrt(ESph);
          double ESph_sqr = ESph * ESph;
          double ESph_cube = ESph_sqr * ESph;
          double ESph_quad = ESph_sqr * ESph_sqr;
          double ESph_quin = ESph_quad * ESph;

          A2 = ESph_sqr / (2 * one_minus_e2) * tan_phi;
          B2 = ESph_cube / (24 * one_minus_e2) * tan_phi * (5 + 3 * tan2_phi + ep2cos2_phi * (1 - 4 * ep2cos2_phi - 9 * tan2_phi));
          C2 = ESph_quad / (720 * one_minus_e2) * tan_phi * (61 + tan2_phi * (90 + 45 * tan2_phi) + ep2cos2_phi * (46 + ep2cos2_phi * (-3 + ep2cos2_phi * (100 + 88 * ep2cos2_phi)) + tan2_phi * (-252 + ep2cos2_phi * (-66 + ep2cos2_phi * (84 - 192 * ep2cos2_phi)) + tan2_phi * (-90 + 225 * ep2cos2_phi))));
          D2 = ESph_quin / (40320 * one_minus_e2) * tan_phi * (1385 + tan2_phi * (3633 + tan2_phi * (4095 + 1575 * tan2_phi)));

          A3 = rootESph / cos_phi;
          B3 = rootESph * ESph / (6 * cos_phi) * (1 + 2 * tan2_phi + ep2cos2_phi);
          C3 = rootESph * ESph_sqr / (120 * cos_phi) * (5 + tan2_phi * (28 + 24 * tan2_phi) + ep2cos2_phi * (6 + ep2cos2_phi * (-3 - 4 * ep2cos2_phi) + tan2_phi * (8 + ep2cos2_phi * (4 + 24 * ep2cos2_phi))));
          D3 = rootESph * ESph_cube / (5020 * cos_phi) * (61 + tan2_phi * (662 + tan2_phi * (1320 + 720 * tan2_phi)));

          // Latitude gets even-power corrections in R and longitude odd powers; with X = 0, R = 0
          // gives λ = 0 and φ stays the footpoint value.
          phi = phi - RR * (A2 - RR * (B2 - RR * (C2 - RR * D2)));
          lambda = R * (A3 - RR * (B3 - RR * (C3 - RR * D3)));
          // Kept so a failed line search can fall back to this series estimate.
          double phi_start = phi;
          double lambda_start = lambda;
          // The unknown vector is ordered [λ, φ]; pe_gauss_eqtn and pe_gauss_jacobian read index 0
          // as the longitude difference and index 1 as latitude.
          znal1[0] = lambda;
          znal1[1] = phi;
          cC.a = a;
          cC.e2 = e2;
          cC.k0 = k0;
          cC.mu0 = mu0;
          cC.Rr = Rr;
          cC.x = X;
          cC.y = Y;
          cC.ep2 = ep2;
          // These are reference assignments, so the equation and Jacobian functions read the same
          // T and mu_const arrays filled above.
          cC.p_T_coeffs = T;
          cC.p_mu_const = mu_const;

          mN = 2;
          is_local_min.val = false;
          // delta_vctr receives the residual F, the forward series at the start estimate minus the
          // target (X, Y).
          pe_gauss_eqtn(mN, znal1, cC, delta_vctr);

          bool isValid = true;
          for (kk = 0; kk < mN; kk++) {
            // An infinite residual component makes the point unusable; it is written as NaN in
            // both columns and not counted.
            if (PeDouble.isInfinity(delta_vctr[kk])) {
              isValid = false;
            }
          }

          if (!isValid) {
            coord[i, 1] = PeDouble.NaN();
            coord[i, 0] = PeDouble.NaN();

            continue;
          }

          // f = ½·|F|², the objective the line search must decrease; fvalO carries it between
          // iterations.
          fvalO.val = 0.0;
          for (kk = 0; kk < mN; kk++)
            fvalO.val += delta_vctr[kk] * delta_vctr[kk];
          fvalO.val *= 0.5;
          global_maximum_g = 0.0;
          for (kk = 0; kk < mN; kk++)
            if (PeMacros.PE_ABS(delta_vctr[kk]) > global_maximum_g)
              global_maximum_g = PeMacros.PE_ABS(delta_vctr[kk]);

          is_valid_result = true;
          // If the largest residual is already below 1e-18 the start estimate is kept and no
          // Newton step is taken.
          if (global_maximum_g < TOLERANCE_F * .01) {
            is_local_min.val = false;
            is_valid_result = false;
          }

          if (is_valid_result) {
            // mu is reused for the Euclidean length of [λ, φ]; e.g. (0.05, 0.9) has length ≈
            // 0.901, max with mN gives 2, so stpmax = 2·ALF.
            mu = 0.0;
            for (kg = 0; kg < mN; kg++)
              mu = mu + znal1[kg] * znal1[kg];
            mu = System.Math.Sqrt(mu);

            double stpmax = ALF * PeMacros.PE_MAX(mu, (double)mN);

            for (k = 0; k < ITMAX; k++) {
              // F and J are recomputed each pass because pe_ludcmp overwrites jacobian_mtrx with
              // its factors.
              pe_gauss_eqtn(mN, znal1, cC, delta_vctr);
              pe_gauss_jacobian(mN, znal1, cC, jacobian_mtrx);
              // root_vctr becomes Jᵀ·F, the gradient of f, which the line search uses for the
              // slope along the step.
              for (kg = 0; kg < mN; kg++) {
                mu = 0.0;
                for (kk = 0; kk < mN; kk++)
                  mu += jacobian_mtrx[kk, kg] * delta_vctr[kk];
                root_vctr[kg] = mu;
              }
              // f at the current point, set by the previous line search or by the initial
              // evaluation.
              fval = fvalO.val;
              for (kg = 0; kg < mN; kg++) {
                old_root_vctr[kg] = znal1[kg];
                znal2[kg] = -delta_vctr[kg];
              }

              // LU factorisation then substitution solve J·p = −F; znal2 ends up holding the full
              // Newton step p.
              pe_ludcmp(mN, jacobian_mtrx, indx_vctr, deo);
              pe_lubksb(mN, jacobian_mtrx, indx_vctr, znal2);
              // On return znal1 holds the accepted point, delta_vctr its residual, fvalO its f,
              // and is_local_min says whether the search fell back to the old point.
              is_ok = pe_lnsrch(mN, old_root_vctr, root_vctr, cC, fval, stpmax, znal1, delta_vctr, znal2, fvalO, is_local_min);

              if (is_ok == false) {
                // Failure resets the unknowns to the series start; the assignments after the loop
                // still run and take these values.
                znal1[0] = lambda_start;
                znal1[1] = phi_start;
                is_valid_result = false;
                break;
              }

              global_maximum_g = 0.0;
              for (kg = 0; kg < mN; kg++)
                if (PeMacros.PE_ABS(delta_vctr[kg]) > global_maximum_g)
                  global_maximum_g = PeMacros.PE_ABS(delta_vctr[kg]);

              // Converged when every residual component is below EPS.
              if (global_maximum_g < EPS) {
                is_local_min.val = false;
                break;
              }

              if (is_local_min.val) {
                global_maximum_g = 0.0;
                // When the line search fell back, a scaled gradient measure
                // |g_k|·max(|z_k|,1)/max(f, mN/2) is computed and the loop then stops in either
                // case.
                delta_f = PeMacros.PE_MAX(fvalO.val, mN * 0.5);
                for (kg = 0; kg < mN; kg++) {
                  fval = PeMacros.PE_ABS(root_vctr[kg]) * PeMacros.PE_MAX(PeMacros.PE_ABS(znal1[kg]), 1.0) / delta_f;
                  if (fval > global_maximum_g)
                    global_maximum_g = fval;
                }
                break;
              }

              global_maximum_g = 0.0;
              for (kg = 0; kg < mN; kg++) {
                // Relative change of each unknown this step; stops when the largest falls below
                // TOLERANCE.
                fval = PeMacros.PE_ABS(znal1[kg] - old_root_vctr[kg]) / PeMacros.PE_MAX(PeMacros.PE_ABS(znal1[kg]), 1.0);
                if (fval > global_maximum_g)
                  global_maximum_g = fval;
              }
              if (global_maximum_g < TOLERANCE) {
                is_local_min.val = false;
                break;
              }
            }
            lambda = znal1[0];
            phi = znal1[1];
          }
        }
        coord[i, 1] = phi;
        // The central meridian is added back, through PeMath.delta, before storing the longitude.
        coord[i, 0] = PeMath.delta(lambda + lambda0);
        j++;
      }
      return j;
    }

    /// <summary>
    /// Builds the per-parameter constants; ivals holds the two array lengths. For the sphere dvals
    /// is [a·k0, a·k0/2]. For the ellipsoid dvals[0..2] hold n, mu0 and Rr, dvals[3..104] become
    /// T[0..101] in forward and inverse, and dvals[105..122] hold the 18 phi_to_mu_wconst values.
    /// </summary>
    static internal PeConstants constants(double[] sph, double[] parm) {
      double a = sph[PE_SPH_MAJOR_AXIS];
      double e2 = sph[PE_SPH_E2];
      double k0 = parm[PE_PARM_SCALE_FACTOR];
      double phi0 = parm[PE_PARM_LATITUDE_OF_ORIGIN];

      double lat_scale_factor, lon_scale_factor;
      PeConstants pPrjConstants = null;

      int nInts = 2;
      // The ellipsoid count 123 must match the 3 + 102 + 18 split that forward and inverse copy
      // out.
      int nFloats = PeMacros.PE_SPHERE(e2) ? 2 : 123;

      pPrjConstants = new PeConstants();
      pPrjConstants.ivals = new int[nInts];
      pPrjConstants.dvals = new double[nFloats];

      pPrjConstants.ivals[0] = nInts;
      pPrjConstants.ivals[1] = nFloats;

      if (PeMacros.PE_SPHERE(e2)) {
        lat_scale_factor = a * k0;
        lon_scale_factor = 0.5 * lat_scale_factor;
        pPrjConstants.dvals[0] = lat_scale_factor;
        pPrjConstants.dvals[1] = lon_scale_factor;
      } else {
        double[] mu_const = new double[18];
        double n, n_2, n_3, n_4;
        double[] Tnum = new double[9];
        double[] ENUM = new double[9];

        // n = e2/(1 − e2); forward and inverse read it back as ep2. E.g. e2 = 0.00669438 gives n ≈
        // 0.0067395.
        n = e2 / (1 - e2);
        PeMath3.mu_rectifying_constants(e2, mu_const, 0);
        // mu_const is filled and stored first because mu0 on the next line is computed from it.
        Array.Copy(mu_const, 0, pPrjConstants.dvals, 105, 18);
        double mu0 = PeMath3.phi_to_mu_wconst(e2, phi0, mu_const);
        double Rr = PeMath.rect_r(a, e2);
        n_2 = n * n;
        n_3 = n_2 * n;
        n_4 = n_2 * n_2;

        Tnum[0] = 8 + 9 * n + 2 * n_2;
        Tnum[1] = 12 + 18 * n + 6 * n_2;
        Tnum[2] = 9 * n + 6 * n_2;
        Tnum[3] = 2 * n_2;
        // dvals[3..6] become T[0..3], the C2 coefficients of the forward and residual series.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 3, 4);
        Tnum[0] = 16 - 120 * n - 235 * n_2 - 138 * n_3 - 26 * n_4;
        Tnum[1] = 480 + 960 * n + 420 * n_2 - 90 * n_3 - 60 * n_4;
        Tnum[2] = 480 + 2280 * n + 2670 * n_2 + 1020 * n_3 + 90 * n_4;
        Tnum[3] = 1200 * n + 3140 * n_2 + 2220 * n_3 + 440 * n_4;
        Tnum[4] = 1125 * n_2 + 1710 * n_3 + 570 * n_4;
        Tnum[5] = 462 * n_3 + 324 * n_4;
        Tnum[6] = 70 * n_4;
        // dvals[7..13] become T[4..10], the D2 coefficients.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 7, 7);
        Tnum[0] = -48 - 88 * n - 51 * n_2 - 10 * n_3;
        Tnum[1] = 32 - 32 * n - 76 * n_2 - 26 * n_3;
        Tnum[2] = 96 + 200 * n + 78 * n_2 - 4 * n_3;
        Tnum[3] = 144 * n + 180 * n_2 + 44 * n_3;
        Tnum[4] = 77 * n_2 + 46 * n_3;
        Tnum[5] = 14 * n_3;
        // dvals[14..19] become T[11..16], the D4 coefficients.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 14, 6);
        Tnum[0] = 8 + 9 * n + 2 * n_2;
        Tnum[1] = 12 + 18 * n + 6 * n_2;
        Tnum[2] = 9 * n + 6 * n_2;
        Tnum[3] = 2 * n_2;
        // dvals[20..23] become T[17..20], used for dy_dR4 in the Jacobian; they equal the T[0..3]
        // values.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 20, 4);
        Tnum[0] = -48 - 72 * n - 24 * n_2;
        Tnum[1] = 32 - 36 * n - 40 * n_2;
        Tnum[2] = 96 + 144 * n + 24 * n_2;
        Tnum[3] = 108 * n + 72 * n_2;
        Tnum[4] = 32 * n_2;
        // dvals[24..28] become T[21..25], the plain part of dy_dphi4; the next block adds its e2
        // part.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 24, 5);
        ENUM[0] = (8 + 9 * n + 2 * n_2) * e2;
        ENUM[1] = (12 + 18 * n + 6 * n_2) * e2;
        ENUM[2] = (-8 + 4 * n_2) * e2;
        ENUM[3] = (-12 - 18 * n - 4 * n_2) * e2;
        ENUM[4] = (-9 * n - 6 * n_2) * e2;
        ENUM[5] = -2 * n_2 * e2;
        // dvals[29..34] become T[26..31]; the Jacobian divides these e2-scaled values by N2.
        Array.Copy(ENUM, 0, pPrjConstants.dvals, 29, 6);
        Tnum[0] = 16 - 120 * n - 235 * n_2 - 138 * n_3 - 26 * n_4;
        Tnum[1] = 480 + 960 * n + 420 * n_2 - 90 * n_3 - 60 * n_4;
        Tnum[2] = 480 + 2280 * n + 2670 * n_2 + 1020 * n_3 + 90 * n_4;
        Tnum[3] = 1200 * n + 3140 * n_2 + 2220 * n_3 + 440 * n_4;
        Tnum[4] = 1125 * n_2 + 1710 * n_3 + 570 * n_4;
        Tnum[5] = 462 * n_3 + 324 * n_4;
        Tnum[6] = 70 * n_4;
        // dvals[35..41] become T[32..38] for dy_dR6, equal to the D2 coefficients.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 35, 7);
        Tnum[0] = -1920 - 3840 * n - 1680 * n_2 + 360 * n_3 + 240 * n_4;
        Tnum[1] = -3776 - 18720 * n - 22300 * n_2 - 8712 * n_3 - 824 * n_4;
        Tnum[2] = 3840 - 6720 * n - 34320 * n_2 - 27360 * n_3 - 5760 * n_4;
        Tnum[3] = 5760 - 27360 * n + 14040 * n_2 - 15120 * n_3 - 8040 * n_4;
        Tnum[4] = 19200 * n + 50420 * n_2 + 26280 * n_3 + 560 * n_4;
        Tnum[5] = 22500 * n_2 + 34200 * n_3 + 9720 * n_4;
        Tnum[6] = 11088 * n_3 + 7776 * n_4;
        Tnum[7] = 1960 * n_4;
        // dvals[42..49] become T[39..46], plain part of dy_dphi6.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 42, 8);
        ENUM[0] = (16 - 120 * n - 235 * n_2 - 138 * n_3 - 26 * n_4) * e2;
        ENUM[1] = (480 + 960 * n + 420 * n_2 - 90 * n_3 - 60 * n_4) * e2;
        ENUM[2] = (464 + 2400 * n + 2905 * n_2 + 1158 * n_3 + 116 * n_4) * e2;
        ENUM[3] = (-480 + 240 * n + 2720 * n_2 + 2310 * n_3 + 500 * n_4) * e2;
        ENUM[4] = (-480 - 2280 * n - 1545 * n_2 + 690 * n_3 + 480 * n_4) * e2;
        ENUM[5] = (-1200 * n - 3140 * n_2 - 1758 * n_3 - 116 * n_4) * e2;
        ENUM[6] = (-1125 * n_2 - 1710 * n_3 - 500 * n_4) * e2;
        ENUM[7] = (-462 * n_3 - 324 * n_4) * e2;
        ENUM[8] = -70 * n_4 * e2;
        // dvals[50..58] become T[47..55], the e2 part of dy_dphi6.
        Array.Copy(ENUM, 0, pPrjConstants.dvals, 50, 9);
        Tnum[0] = -252;
        Tnum[1] = -7312;
        Tnum[2] = -7056;
        Tnum[3] = 10080;
        Tnum[4] = 10080;
        // dvals[59..63] become T[56..60], plain part of dy_dphi8; only the first five Tnum entries
        // are copied, so leftovers from earlier fills are ignored.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 59, 5);
        ENUM[0] = -148 * e2;
        ENUM[1] = 63 * e2;
        ENUM[2] = 988 * e2;
        ENUM[3] = 567 * e2;
        ENUM[4] = -840 * e2;
        ENUM[5] = -630 * e2;
        // dvals[64..69] become T[61..66], the e2 part of dy_dphi8.
        Array.Copy(ENUM, 0, pPrjConstants.dvals, 64, 6);
        Tnum[0] = -16 - 10 * n;
        Tnum[1] = -24 - 20 * n;
        Tnum[2] = -10 * n;
        // dvals[70..72] and, next, dvals[73..76] become T[67..69] and T[70..73] for dx_dphi3.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 70, 3);
        ENUM[0] = n * e2;
        ENUM[1] = (4 + 3 * n) * e2;
        ENUM[2] = (4 + 3 * n) * e2;
        ENUM[3] = n * e2;
        Array.Copy(ENUM, 0, pPrjConstants.dvals, 73, 4);
        Tnum[0] = -48 - 88 * n - 51 * n_2 - 10 * n_3;
        Tnum[1] = 32 - 32 * n - 76 * n_2 - 26 * n_3;
        Tnum[2] = 96 + 200 * n + 78 * n_2 - 4 * n_3;
        Tnum[3] = 144 * n + 180 * n_2 + 44 * n_3;
        Tnum[4] = 77 * n_2 + 46 * n_3;
        Tnum[5] = 14 * n_3;
        // dvals[77..82] become T[74..79] for dx_dR5, equal to the D4 coefficients.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 77, 6);
        Tnum[0] = -80 + 216 * n + 355 * n_2 + 114 * n_3;
        Tnum[1] = -928 - 1440 * n - 244 * n_2 + 162 * n_3;
        Tnum[2] = -864 - 3528 * n - 2862 * n_2 - 492 * n_3;
        Tnum[3] = -1872 * n - 3572 * n_2 - 1308 * n_3;
        Tnum[4] = -1309 * n_2 - 1062 * n_3;
        Tnum[5] = -294 * n_3;
        // dvals[83..88] become T[80..85] and, next, dvals[89..95] become T[86..92], the two parts
        // of dx_dphi5.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 83, 6);
        ENUM[0] = (-48 - 88 * n - 51 * n_2 - 10 * n_3) * e2;
        ENUM[1] = (-16 - 120 * n - 127 * n_2 - 36 * n_3) * e2;
        ENUM[2] = (128 + 168 * n + 2 * n_2 - 30 * n_3) * e2;
        ENUM[3] = (96 + 344 * n + 258 * n_2 + 40 * n_3) * e2;
        ENUM[4] = (144 * n + 257 * n_2 + 90 * n_3) * e2;
        ENUM[5] = (77 * n_2 + 60 * n_3) * e2;
        ENUM[6] = 14 * n_3 * e2;
        Array.Copy(ENUM, 0, pPrjConstants.dvals, 89, 7);
        Tnum[0] = 296;
        Tnum[1] = -126;
        Tnum[2] = -1680;
        Tnum[3] = -1260;
        // dvals[96..99] and, next, dvals[100..104] become T[93..96] and T[97..101] for dx_dphi7.
        Array.Copy(Tnum, 0, pPrjConstants.dvals, 96, 4);
        ENUM[0] = -30 * e2;
        ENUM[1] = -89 * e2;
        ENUM[2] = e2;
        ENUM[3] = 150 * e2;
        ENUM[4] = 90 * e2;
        Array.Copy(ENUM, 0, pPrjConstants.dvals, 100, 5);
        // Slots 0–2 are written last; none of the copies above reach them since all start at
        // offset 3 or later.
        pPrjConstants.dvals[0] = n;
        pPrjConstants.dvals[1] = mu0;
        pPrjConstants.dvals[2] = Rr;
      }

      return pPrjConstants;
    }

    /// <summary>
    /// Evaluates the same ellipsoid series as forward at root_vctr = [λ, φ] and subtracts the
    /// target (x, y), so both outputs are zero at the exact inverse. The T slices are copied into
    /// T_coeffs so the shared formulas index from zero.
    /// </summary>
    static void pe_gauss_eqtn(int n_dimensions, double[] root_vctr, COEFFS coeffs, double[] eqtn_vctr) {
      double a = coeffs.a;
      double e2 = coeffs.e2;
      double k0 = coeffs.k0;
      double mu0 = coeffs.mu0;
      double Rr = coeffs.Rr;
      double x = coeffs.x;
      double y = coeffs.y;
      double ep2 = coeffs.ep2;
      double[] T = coeffs.p_T_coeffs;
      double[] mu_const = coeffs.p_mu_const;

      double N, cos_phi, sin_2_phi, cos_2_phi;
      double A2, B2, C2, D2, R_square;
      double lambda = root_vctr[0];
      double phi = root_vctr[1];
      double mu;
      double[] T_coeffs = new double[10];

      N = k0 * PeMath.n(a, e2, phi);
      cos_phi = System.Math.Cos(phi);
      sin_2_phi = System.Math.Sin(2 * phi);
      cos_2_phi = System.Math.Cos(2 * phi);

      R_square = lambda * lambda;

      mu = PeMath3.phi_to_mu_wconst(e2, phi, mu_const);

      A2 = k0 * Rr * (mu - mu0);
      B2 = N / 4.0 * sin_2_phi;
      Array.Copy(T, 0, T_coeffs, 0, 4);
      C2 = N / 192.0 * sin_2_phi * (T_coeffs[0] + cos_2_phi * (T_coeffs[1] + cos_2_phi * (T_coeffs[2] + cos_2_phi * T_coeffs[3])));
      Array.Copy(T, 4, T_coeffs, 0, 7);
      D2 = N / 23040.0 * sin_2_phi * (T_coeffs[0] + cos_2_phi * (T_coeffs[1] + cos_2_phi * (T_coeffs[2] + cos_2_phi * (T_coeffs[3] + cos_2_phi * (T_coeffs[4] + cos_2_phi * (T_coeffs[5] + cos_2_phi * T_coeffs[6]))))));
      double A4 = N / 80640.0 * sin_2_phi * (-148 + cos_2_phi * (63 + cos_2_phi * (840 + cos_2_phi * 630)));

      double B3 = N * cos_phi;
      double C3 = N / 24.0 * cos_phi * (ep2 + cos_2_phi * (4 + ep2 * (2 + cos_2_phi)));
      Array.Copy(T, 11, T_coeffs, 0, 6);
      double D4 = N / 1920.0 * cos_phi * (T_coeffs[0] + cos_2_phi * (T_coeffs[1] + cos_2_phi * (T_coeffs[2] + cos_2_phi * (T_coeffs[3] + cos_2_phi * (T_coeffs[4] + cos_2_phi * T_coeffs[5])))));
      double E4 = N / 5040.0 * cos_phi * (-30 + cos_2_phi * (-59 + cos_2_phi * (60 + cos_2_phi * 90)));

      // Index 0 is the easting residual and index 1 the northing residual; the Jacobian rows
      // follow the same order.
      eqtn_vctr[0] = lambda * (B3 + R_square * (C3 + R_square * (D4 + R_square * E4))) - x;
      eqtn_vctr[1] = A2 + R_square * (B2 + R_square * (C2 + R_square * (D2 + R_square * A4))) - y;
    }

    /// <summary>
    /// Fills the 2×2 matrix of partial derivatives of the residual: column 0 with respect to λ,
    /// column 1 with respect to φ. The λ-derivatives multiply each series term by its power, e.g.
    /// dx_dR3 = 3·C3·λ² turns N/24 into N/8 and dy_dR4 = 4·C2·λ³ turns N/192 into N/48.
    /// </summary>
    static void pe_gauss_jacobian(int n_dimensions, double[] root_vctr, COEFFS coeffs, double[,] jacobian_mtrx) {
      double a = coeffs.a;
      double e2 = coeffs.e2;
      double k0 = coeffs.k0;
      double ep2 = coeffs.ep2;
      double[] T = coeffs.p_T_coeffs;

      double N, W, N2, cos_phi, sin_phi, sin_2_phi, cos_2_phi;
      double R_square, R_cube, R_quad, R_quin, R_sext, R_sept, R_oct;
      double[] T_coeffs = new double[10];
      double[] ENUM = new double[10];
      double[] toCalculate = new double[9];
      double dx_dR1, dx_dR3, dx_dR5, dx_dR7;
      double dx_dphi1, dx_dphi3, dx_dphi5, dx_dphi7;
      double dy_dR2, dy_dR4, dy_dR6, dy_dR8;
      double dy_dphi0, dy_dphi2, dy_dphi4, dy_dphi6, dy_dphi8;
      double lambda = root_vctr[0];
      double phi = root_vctr[1];
      int i;

      N = k0 * PeMath.n(a, e2, phi);
      W = PeMath.w(e2, phi);
      // N2 is the square of PeMath.w(e2, φ); each φ-derivative adds its e2-scaled coefficients
      // divided by N2 to the plain ones.
      N2 = W * W;
      cos_phi = System.Math.Cos(phi);
      sin_phi = System.Math.Sin(phi);
      sin_2_phi = System.Math.Sin(2 * phi);
      cos_2_phi = System.Math.Cos(2 * phi);

      R_square = lambda * lambda;
      R_cube = R_square * lambda;
      R_quad = R_square * R_square;
      R_quin = R_quad * lambda;
      R_sext = R_quad * R_square;
      R_sept = R_quad * R_cube;
      R_oct = R_quad * R_quad;

      // derivatives of the northing equation
      dy_dphi0 = N / N2 * (1 - e2);
      // From B2·λ²: 2·λ·N/4·sin 2φ = N/2·λ·sin 2φ.
      dy_dR2 = N / 2.0 * lambda * sin_2_phi;
      dy_dphi2 = N / 8.0 / N2 * R_square * (e2 + cos_2_phi * (4 - 2 * e2 + cos_2_phi * e2));
      Array.Copy(T, 17, T_coeffs, 0, 4);
      dy_dR4 = N / 48.0 * R_cube * sin_2_phi * (T_coeffs[0] + cos_2_phi * (T_coeffs[1] + cos_2_phi * (T_coeffs[2] + cos_2_phi * T_coeffs[3])));
      Array.Copy(T, 21, T_coeffs, 0, 5);
      Array.Copy(T, 26, ENUM, 0, 6);

      for (i = 0; i < 6; i++)
        toCalculate[i] = ENUM[i] / N2;
      dy_dphi4 = N / 384.0 * R_quad * (T_coeffs[0] + toCalculate[0] + cos_2_phi * (T_coeffs[1] + toCalculate[1] + cos_2_phi * (T_coeffs[2] + toCalculate[2]
                        + cos_2_phi * (T_coeffs[3] + toCalculate[3] + cos_2_phi * (T_coeffs[4] + toCalculate[4] + cos_2_phi * toCalculate[5])))));
      Array.Copy(T, 32, T_coeffs, 0, 7);

      dy_dR6 = N / 3840.0 * R_quin * sin_2_phi * (T_coeffs[0] + cos_2_phi * (T_coeffs[1] + cos_2_phi * (T_coeffs[2] + cos_2_phi * (T_coeffs[3] + cos_2_phi * (T_coeffs[4]
                        + cos_2_phi * (T_coeffs[5] + cos_2_phi * T_coeffs[6]))))));
      Array.Copy(T, 39, T_coeffs, 0, 8);
      Array.Copy(T, 47, ENUM, 0, 9);

      for (i = 0; i < 9; i++)
        toCalculate[i] = ENUM[i] / N2;

      dy_dphi6 = N / 46080.0 * R_sext * (T_coeffs[0] + toCalculate[0] + cos_2_phi * (T_coeffs[1] + toCalculate[1] + cos_2_phi * (T_coeffs[2] + toCalculate[2] + cos_2_phi * (T_coeffs[3] + toCalculate[3] + cos_2_phi * (T_coeffs[4] + toCalculate[4] + cos_2_phi * (T_coeffs[5] + toCalculate[5] + cos_2_phi * (T_coeffs[6] + toCalculate[6] + cos_2_phi * (T_coeffs[7] + toCalculate[7] + cos_2_phi * toCalculate[8]))))))));
      // From A4·λ⁸: 8/80640 reduces to 1/10080.
      dy_dR8 = N / 10080.0 * R_sept * sin_2_phi * (-148 + cos_2_phi * (63 + cos_2_phi * (840 + cos_2_phi * 630)));

      Array.Copy(T, 56, T_coeffs, 0, 5);
      Array.Copy(T, 61, ENUM, 0, 6);

      for (i = 0; i < 6; i++)
        toCalculate[i] = ENUM[i] / N2;
      dy_dphi8 = N / 161280.0 * R_oct * (T_coeffs[0] + toCalculate[0] + cos_2_phi * (T_coeffs[1] + toCalculate[1] + cos_2_phi * (T_coeffs[2] + toCalculate[2] + cos_2_phi * (T_coeffs[3] + toCalculate[3] + cos_2_phi * (T_coeffs[4] + toCalculate[4] + cos_2_phi * toCalculate[5])))));

      // derivatives of the easting equation
      dx_dR1 = N * cos_phi;
      dx_dphi1 = N / N2 * lambda * -sin_phi * (1 - e2);
      dx_dR3 = N / 8.0 * R_square * cos_phi * (ep2 + cos_2_phi * (4 + ep2 * (2 + cos_2_phi)));
      Array.Copy(T, 67, T_coeffs, 0, 3);
      Array.Copy(T, 70, ENUM, 0, 4);

      for (i = 0; i < 4; i++)
        toCalculate[i] = ENUM[i] / N2;
      dx_dphi3 = N / 2.0 * R_cube * sin_phi * (T_coeffs[0] + toCalculate[0] + cos_2_phi * (T_coeffs[1] + toCalculate[1] + cos_2_phi * (T_coeffs[2] + toCalculate[2] + cos_2_phi * toCalculate[3])));
      Array.Copy(T, 74, T_coeffs, 0, 6);

      dx_dR5 = N / 384.0 * R_quad * cos_phi * (T_coeffs[0] + cos_2_phi * (T_coeffs[1] + cos_2_phi * (T_coeffs[2] + cos_2_phi * (T_coeffs[3] + cos_2_phi * (T_coeffs[4] + cos_2_phi * T_coeffs[5])))));
      Array.Copy(T, 80, T_coeffs, 0, 6);
      Array.Copy(T, 86, ENUM, 0, 7);

      for (i = 0; i < 7; i++)
        toCalculate[i] = ENUM[i] / N2;

      dx_dphi5 = N / 3840.0 * R_quin * sin_phi * (T_coeffs[0] + toCalculate[0] + cos_2_phi * (T_coeffs[1] + toCalculate[1] + cos_2_phi * (T_coeffs[2] + toCalculate[2] + cos_2_phi * (T_coeffs[3] + toCalculate[3] + cos_2_phi * (T_coeffs[4] + toCalculate[4] + cos_2_phi * (T_coeffs[5] + toCalculate[5] + cos_2_phi * toCalculate[6]))))));

      // From E4·λ⁷: 7/5040 reduces to 1/720.
      dx_dR7 = N / 720.0 * R_sext * cos_phi * (-30 + cos_2_phi * (-59 + cos_2_phi * (60 + cos_2_phi * 90)));

      Array.Copy(T, 93, T_coeffs, 0, 4);
      Array.Copy(T, 97, ENUM, 0, 5);
      for (i = 0; i < 5; i++)
        toCalculate[i] = ENUM[i] / N2;
      dx_dphi7 = N / 10080.0 * R_sept * sin_phi * (T_coeffs[0] + toCalculate[0] + cos_2_phi * (T_coeffs[1] + toCalculate[1] + cos_2_phi * (T_coeffs[2] + toCalculate[2] + cos_2_phi * (T_coeffs[3] + toCalculate[3] + cos_2_phi * toCalculate[4]))));

      // Row 0 sums the easting derivatives and row 1 the northing derivatives, matching the order
      // of pe_gauss_eqtn's outputs.
      jacobian_mtrx[0, 0] = dx_dR1 + dx_dR3 + dx_dR5 + dx_dR7;
      jacobian_mtrx[0, 1] = dx_dphi1 + dx_dphi3 + dx_dphi5 + dx_dphi7;
      jacobian_mtrx[1, 0] = dy_dR2 + dy_dR4 + dy_dR6 + dy_dR8;
      jacobian_mtrx[1, 1] = dy_dphi0 + dy_dphi2 + dy_dphi4 + dy_dphi6 + dy_dphi8;
    }

    /// <summary>
    /// Factors the matrix in place into unit-lower L below the diagonal and U on and above it, with
    /// row pivoting chosen by each entry's size relative to its row's largest value. indx_vctr
    /// records the row swapped in at each column and deo flips sign per swap. The scale array has
    /// room for at most 8 rows.
    /// </summary>
    static void pe_ludcmp(int n_dimensions, double[,] row_ptrs, int[] indx_vctr, PeInteger deo) {
      int i, j;
      int imax = 0;
      int k;
      double nsum, aamax, dtmp;
      double temp;
      double[] ABS_of_row_maxima = new double[8];

      deo.val = 1;

      for (i = 0; i < n_dimensions; i++) {
        aamax = 0.0;

        for (j = 0; j < n_dimensions; j++) {
          if ((temp = PeMacros.PE_ABS(row_ptrs[i, j])) > aamax) aamax = temp;
        }

        // A row of all zeros makes it return at once, before any entry is changed and before
        // indx_vctr is written.
        if (aamax == 0.0) return;
        ABS_of_row_maxima[i] = 1.0 / aamax;
      }

      for (j = 0; j < n_dimensions; j++) {
        // Entries above the diagonal of column j: subtract products with already finished L and U
        // entries.
        for (i = 0; i < j; i++) {
          nsum = row_ptrs[i, j];
          for (k = 0; k < i; k++) nsum -= row_ptrs[i, k] * row_ptrs[k, j];
          row_ptrs[i, j] = nsum;
        }

        aamax = 0.0;
        // Entries on and below the diagonal; the pivot is the one with the largest scaled
        // magnitude, and >= sends ties to the later row.
        for (i = j; i < n_dimensions; i++) {
          nsum = row_ptrs[i, j];
          for (k = 0; k < j; k++) nsum -= row_ptrs[i, k] * row_ptrs[k, j];
          row_ptrs[i, j] = nsum;
          dtmp = ABS_of_row_maxima[i] * PeMacros.PE_ABS(nsum);
          if (dtmp >= aamax) {
            aamax = dtmp;
            imax = i;
          }
        }

        if (j != imax) {
          for (k = 0; k < n_dimensions; k++) {
            dtmp = row_ptrs[imax, k];
            row_ptrs[imax, k] = row_ptrs[j, k];
            row_ptrs[j, k] = dtmp;
          }
          deo.val = -(deo.val);
          // The swapped rows' scale factors move with them; the old row's factor is no longer
          // needed.
          ABS_of_row_maxima[imax] = ABS_of_row_maxima[j];
        }
        indx_vctr[j] = imax;
        // A zero pivot becomes 1e-20 so the division below and in pe_lubksb does not divide by
        // zero.
        if (row_ptrs[j, j] == 0.0) row_ptrs[j, j] = 1E-20;

        if (j != n_dimensions - 1) {
          dtmp = 1.0 / (row_ptrs[j, j]);
          for (i = j + 1; i < n_dimensions; i++) row_ptrs[i, j] *= dtmp;
        }
      }
    }

    /// <summary>
    /// Solves A·x = b using the factors from pe_ludcmp, overwriting delta_vctr (b) with x. The
    /// first loop applies the recorded row swaps and forward-substitutes with L; the second
    /// back-substitutes with U.
    /// </summary>
    static void pe_lubksb(int n_dimensions, double[,] row_ptrs, int[] indx_vctr, double[] delta_vctr) {
      double sum;
      int i, ii, j;
      int ip;

      // ii marks the first nonzero entry of the permuted right side so the inner sum skips leading
      // zeros; −1 means none seen yet.
      ii = -1;
      for (i = 0; i < n_dimensions; i++) {
        ip = indx_vctr[i];
        sum = delta_vctr[ip];
        delta_vctr[ip] = delta_vctr[i];
        if (ii >= 0) {
          for (j = ii; j <= i - 1; j++) sum -= row_ptrs[i, j] * delta_vctr[j];
        }
        else if (sum != 0.0) ii = i;
        delta_vctr[i] = sum;
      }

      for (i = n_dimensions - 1; i >= 0; i--) {
        sum = delta_vctr[i];
        for (j = i + 1; j < n_dimensions; j++) sum -= row_ptrs[i, j] * delta_vctr[j];
        // Divides by U's diagonal, including any 1e-20 substituted during factorisation.
        delta_vctr[i] = sum / row_ptrs[i, i];
      }
    }

    /// <summary>
    /// Backtracking search along delta_vctr from old_root_vctr until f = ½·|F|² drops enough. It
    /// writes the accepted point to root_vctr, its residual to eqtn_vctr and f to fval. It returns
    /// false on a negative cubic discriminant or when trials run out.
    /// </summary>
    static bool pe_lnsrch(int n_dimensions, double[] old_root_vctr, double[] g_vctr, COEFFS coeffs,
        double old_fval, double stpmax, double[] root_vctr, double[] eqtn_vctr, double[] delta_vctr, PeDouble fval, PeBoolean is_local_min) {
      int i, it;
      int ITMAX = 200;
      double discriminant, lambda_diff, a, b;
      double slope = 0.0;
      double prev_fval = 0.0;
      double prev_lambda = 0.0;
      double temp_var;
      double denominator;
      double tmp;
      double global_maximum_delta = 0.0;
      double TOLERANCE = 0.0000000000000001;
      double ALF = 0.0000000001;
      bool isValidResult = true;

      is_local_min.val = false;
      global_maximum_delta = 0.0;
      for (i = 0; i < n_dimensions; i++) {
        global_maximum_delta += delta_vctr[i] * delta_vctr[i];
      }
      global_maximum_delta = System.Math.Sqrt(global_maximum_delta);

      // A step longer than stpmax is scaled down to that length; e.g. length 4 with stpmax 2
      // halves every component.
      if (global_maximum_delta > stpmax) {
        for (i = 0; i < n_dimensions; i++) {
          delta_vctr[i] *= stpmax / global_maximum_delta;
        }
      }

      // slope = g·p, the rate of change of f along the step; the acceptance test and both models
      // below depend on it.
      slope = 0.0;
      for (i = 0; i < n_dimensions; i++) {
        slope += g_vctr[i] * delta_vctr[i];
      }

      tmp = 0.0;
      for (i = 0; i < n_dimensions; i++) {
        temp_var = PeMacros.PE_ABS(delta_vctr[i]) / PeMacros.PE_MAX(PeMacros.PE_ABS(old_root_vctr[i]), 1.0);
        if (temp_var > tmp) tmp = temp_var;
      }
      // The smallest fraction that still moves some unknown by a relative TOLERANCE; a zero step
      // gives tmp = 0 and an infinite limit, so the first trial returns the old point flagged as a
      // local minimum.
      double min_lambda = TOLERANCE / tmp;

      double local_lambda = 1.0;
      for (it = 0; ; it++) {
        for (i = 0; i < n_dimensions; i++) {
          root_vctr[i] = old_root_vctr[i] + local_lambda * delta_vctr[i];
        }
        pe_gauss_eqtn(n_dimensions, root_vctr, coeffs, eqtn_vctr);

        fval.val = 0.0;
        for (i = 0; i < n_dimensions; i++) {
          fval.val += eqtn_vctr[i] * eqtn_vctr[i];
        }
        fval.val *= 0.5;

        // Below that fraction the old point is restored and is_local_min is set, which stops the
        // Newton loop.
        if (local_lambda < min_lambda) {
          for (i = 0; i < n_dimensions; i++) {
            root_vctr[i] = old_root_vctr[i];
          }
          is_local_min.val = true;

          return isValidResult;

        } else if (fval.val <= old_fval + ALF * local_lambda * slope) {
          return isValidResult;
        }
        else if (local_lambda == 1.0) {
          // First backtrack minimises a quadratic through f_old, slope and f(1); e.g. f_old = 1,
          // slope = −2, f(1) = 1.5 gives 2/(2·2.5) = 0.4.
          tmp = -slope / (2.0 * (fval.val - old_fval - slope));
        }
        else {
          // Later backtracks fit a cubic through the last two trials and take its minimiser.
          temp_var = fval.val - old_fval - local_lambda * slope;
          denominator = prev_fval - old_fval - prev_lambda * slope;
          double rhs1 = temp_var / (local_lambda * local_lambda);
          double rhs2 = denominator / (prev_lambda * prev_lambda);
          lambda_diff = local_lambda - prev_lambda;
          a = (rhs1 - rhs2) / lambda_diff;
          b = (local_lambda * rhs2 - prev_lambda * rhs1) / lambda_diff;
          if (a == 0.0) {
            tmp = -slope / (2 * b);
          } else {

            discriminant = b * b - 3 * a * slope;
            // No real minimiser exists for a negative discriminant, so the search fails and the
            // caller reverts to its start values.
            if (discriminant < 0.0) {
              isValidResult = false;
              return isValidResult;
            }

            tmp = (-b + System.Math.Sqrt(discriminant)) / (3 * a);

          }
          // Each new fraction is capped at half the previous one and, below, floored at a tenth of
          // it.
          if (tmp > local_lambda * 0.5)
            tmp = local_lambda * 0.5;
        }
        prev_lambda = local_lambda;

        prev_fval = fval.val;
        local_lambda = PeMacros.PE_MAX(tmp, local_lambda * 0.1);

        // Checked after the update, so more than ITMAX failed trials end the search with false.
        if (it > ITMAX) {
          isValidResult = false;
          break;
        }
      }
      return isValidResult;
    }

    #region vector

    /// <summary>
    /// Registers forward, inverse and constants as delegates in one PeProjListEntry under the
    /// listed code and name.
    /// </summary>
    internal static PeProjListEntry vector = new PeProjListEntry(
      43005,
      "ESRI", "10.1.0",
      "Gauss_Kruger",
      new PeProjectionFunction(forward),
      new PeProjectionFunction(inverse),
      new PePCSConstFunction(constants)
    );
    #endregion

    /// <summary>
    /// Carries the ellipsoid values, the target point and the coefficient arrays into
    /// pe_gauss_eqtn, pe_gauss_jacobian and pe_lnsrch, which otherwise share no state.
    /// </summary>
    private class COEFFS {
      internal double a;
      internal double e2;
      internal double k0;
      internal double mu0;
      internal double Rr;
      internal double x;
      internal double y;
      internal double ep2;
      internal double[] p_T_coeffs;
      internal double[] p_mu_const;
    }
  }
}
