/*
 * Spherical two-point equidistant projection. forward maps longitude/latitude pairs in coord to
 * planar x/y in place, and inverse maps them back. Both use the radius in sph[0] and two control
 * points with longitudes in parm[8] and parm[9] and latitudes in parm[3] and parm[4], all in
 * radians. Each first measures the angular distance between the control points with
 * PeLineType.geodesic_distance. It returns a count of 0 when the points are antipodal, and hands
 * the work to the azimuthal equidistant projection centred on the first point when they coincide.
 */
namespace ESRI.ArcGIS.PE
{
using System;


/* Two Point Equidistant projection function(s) */
//########################################################################
internal class PePrjTwoPointEquidistant
{
//forward() --
internal static int forward(
  double[]     sph,
  double[]    parm,
  int              n_in,
  double[,] coord,
  int[]           iconst,
  double[]           dconst)
{
  double   a,
       lam1,
       phi1,
       lam2,
       phi2,
       lam,
       phi,
       x,
       y,
       cos_phi1,
       sin_phi1,
       cos_phi2,
       sin_phi2,
       p,
       sin_dlam,
       cos_phi,
       side,
       diff,
       sum;

  int     i,
      n_out;

  PeDouble zen = new PeDouble();
  PeDouble dist1 = new PeDouble();
  PeDouble dist2 = new PeDouble();

  a             = sph[0];
  lam1          = parm[8];
  phi1          = parm[3];
  lam2          = parm[9];
  phi2          = parm[4];

  //get distance...
  PeLineType.geodesic_distance(a, 0.0, lam1, phi1, lam2, phi2,
                  zen, null, null);

  // Geodesic length divided by the radius gives the central angle, from 0 to π, and zen holds that
  // angle from here on.
  zen.val = zen.val/a;

  // Antipodal control points fix no unique great circle, so nothing is projected and coord is left
  // untouched.
  if (PeMacros.PE_EQ(zen.val, System.Math.PI)) {
      n_out = 0;
      return n_out;
  }

  if (PeMacros.PE_ZERO(zen.val)) {    //points are the same...
    double[]      sph_parms   = new double[2];
    double[]       ae_parms   = new double[16];

    sph_parms[0] = a;
    sph_parms[1] = 0;

    // Only the centre longitude (slot 2) and latitude (slot 6) of the azimuthal equidistant
    // parameters are filled; the other slots stay 0.
    ae_parms[2] = lam1;
    ae_parms[6] = phi1;

    n_out = PePrjAzimuthalEquidistant.forward(sph_parms, ae_parms, n_in, coord,iconst,dconst);
    return(n_out);
  }

  // At a pole the cosine is forced to exactly 0 instead of the tiny residue that Math.Cos gives
  // for π/2.
  cos_phi1  = (PeMacros.PE_ABS(phi1)==System.Math.PI/2) ? 0 : System.Math.Cos(phi1);
  sin_phi1  = System.Math.Sin(phi1);
  cos_phi2  = (PeMacros.PE_ABS(phi2)==System.Math.PI/2) ? 0 : System.Math.Cos(phi2);
  sin_phi2  = System.Math.Sin(phi2);

  // With p = a/(2·zen), x = a(d1² − d2²)/(2·zen), so the control points land on the x axis at
  // ±a·zen/2. For the first point, d1 = 0 and d2 = zen, which gives x = −a·zen/2; the factor (−zen
  // − diff) is then 0, so y = 0.
  p         = a/(2.0*zen.val);
  sin_dlam  = System.Math.Sin(PeMath.delta(lam2-lam1));

  n_out   = 0;

  for (i=0;  i < n_in;  i++)
  {
    phi = coord[i,1];
    lam = coord[i,0];

    PeLineType.geodesic_distance(a, 0.0, lam, phi, lam1, phi1, dist1, null, null);
    dist1.val = dist1.val/a;

    PeLineType.geodesic_distance(a, 0.0, lam, phi, lam2, phi2, dist2, null, null);
    dist2.val = dist2.val/a;

    cos_phi      = System.Math.Cos(phi);
    // side is a triple product of the point with the two control points. Its sign tells on which
    // side of their great circle the point lies, and it becomes the sign of y.
    side         = cos_phi1*cos_phi2*System.Math.Sin(phi)*sin_dlam
                 - cos_phi1*sin_phi2*cos_phi*System.Math.Sin(PeMath.delta(lam-lam1))
                 + sin_phi1*cos_phi2*cos_phi*System.Math.Sin(PeMath.delta(lam-lam2));
    diff         = dist1.val - dist2.val;
    sum          = dist1.val + dist2.val;

    x            = p*diff*sum;
    y            = p*System.Math.Sqrt(PeMacros.PE_ABS((diff-zen.val)*(-zen.val-diff)*(sum-zen.val)*(zen.val+sum)));
    y            = PeMacros.PE_SGN(y, side);

    coord[i , 0]   = x;
    coord[i , 1]   = y;

    n_out++;
  }

  return(n_out);

}
/*###################################################################*/

//inverse() --
internal static int inverse(
  double[]     sph,
  double[]    parm,
  int              n_in,
  double[,] coord,
  int[]           iconst,
  double[]           dconst)
{
  double   a,
       lam1,
       phi1,
       lam2,
       phi2,
       x,
       y,
       half_zen,
       tan_half,
       sin_phi1,
       cos_phi1,
       sin_phi2,
       cos_phi2,
       sin_pole,
       cos_pole,
       az_offset,
       lam_offset,
       d1,
       d2,
       sum,
       diff,
       az,
       cos_c,
       c,
       sin_c,
       sin_lat;

  int     i,
      n_out;

  PeDouble zen = new PeDouble();
  PeDouble az12 = new PeDouble();

  a             = sph[0];
  lam1          = parm[8];
  phi1          = parm[3];
  lam2          = parm[9];
  phi2          = parm[4];

  //get distance...
  PeLineType.geodesic_distance(a, 0.0, lam1, phi1, lam2, phi2,
                  zen, az12, null);

  zen.val = zen.val/a;

  if (PeMacros.PE_EQ(zen.val, System.Math.PI)) {
    n_out = 0;
    return n_out;
  }
  if (PeMacros.PE_ZERO(zen.val)) {    //points are the same...
    double[]      sph_parms   = new double[2];
    double[]       ae_parms   = new double[16];

    sph_parms[0] = a;
    sph_parms[1] = 0;

    ae_parms[2] = lam1;
    ae_parms[6] = phi1;

    n_out = PePrjAzimuthalEquidistant.inverse(sph_parms, ae_parms, n_in, coord,iconst,dconst);
    return(n_out);
  }

  half_zen     = zen.val/2;
  tan_half     = System.Math.Tan(half_zen);
  sin_phi1     = System.Math.Sin(phi1);
  cos_phi1     = System.Math.Cos(phi1);
  sin_phi2     = System.Math.Sin(phi2);
  cos_phi2     = System.Math.Cos(phi2);

  sin_pole     = cos_phi1*System.Math.Sin(az12.val);
  // Here and below, sines and cosines are clamped to [−1, 1] before Asin or Acos, because rounding
  // can push them just outside that range and produce NaN.
  sin_pole     = sin_pole > 1.0 ? 1.0 : sin_pole < -1.0 ? -1.0 : sin_pole;
  cos_pole     = System.Math.Cos(System.Math.Asin(sin_pole));
  az_offset    = PeMath.delta(System.Math.Atan2(cos_phi1*System.Math.Cos(az12.val), sin_phi1) - half_zen);
  lam_offset   = System.Math.Atan2(cos_phi1*sin_phi2*System.Math.Cos(lam1) - sin_phi1*cos_phi2*System.Math.Cos(lam2),
           sin_phi1*cos_phi2*System.Math.Sin(lam2) - cos_phi1*sin_phi2*System.Math.Sin(lam1));
  n_out        = 0;
  for (i=0;  i < n_in;  i++)
  {
    x        = coord[i , 0];
    y        = coord[i , 1];

    // Dividing by the radius puts x and y in radians, where the control points sit at (∓half_zen,
    // 0). d1 and d2 are therefore the planar distances to them, which equal the spherical
    // distances being recovered.
    x       /= a;
    y       /= a;

    d1       = System.Math.Sqrt(y*y + (x+half_zen)*(x+half_zen));
    d2       = System.Math.Sqrt(y*y + (x-half_zen)*(x-half_zen));

    sum      = System.Math.Cos(d2) + System.Math.Cos(d1);
    diff     = System.Math.Cos(d2) - System.Math.Cos(d1);
    az       = System.Math.Atan2(diff, sum*tan_half);

    cos_c    = System.Math.Sqrt(tan_half*sum*(tan_half*sum) + diff*diff)/(2*System.Math.Sin(half_zen));
    cos_c    = cos_c > 1.0 ? 1.0 : cos_c < -1.0 ? -1.0 : cos_c;

    // The sign of y picks the side of the control points' great circle, mirroring the side test in
    // forward.
    c        = (y >= 0) ? System.Math.Acos(cos_c) : -System.Math.Acos(cos_c);
    sin_c    = System.Math.Sin(c);

    sin_lat  = sin_pole*sin_c + cos_pole*cos_c*System.Math.Cos(az - az_offset);
    sin_lat  = sin_lat > 1.0 ? 1.0 : sin_lat < -1.0 ? -1.0 : sin_lat;

    coord[i , 1]  = System.Math.Asin(sin_lat);
    coord[i , 0]  = PeMath.delta(System.Math.Atan2(cos_c*System.Math.Sin(az - az_offset),
                        sin_pole*cos_c*System.Math.Cos(az - az_offset) - cos_pole*sin_c) + lam_offset);
    n_out++;
  }

  return(n_out);

}

/// <summary>
/// Registers both functions under the two-point equidistant code; the last slot of the entry is
/// null.
/// </summary>
internal static PeProjListEntry vector = 
      new PeProjListEntry(
            (int)(PeProjectionDefs.PE_PRJ_TWO_POINT_EQUIDISTANT),
            "ESRI",
            "10.1.0",
            "Two_Point_Equidistant",
            new PeProjectionFunction(forward),
            new PeProjectionFunction(inverse),
            null);

}

//########################################################################
}
