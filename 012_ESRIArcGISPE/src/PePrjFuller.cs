#if ! CORECLR 
using System;
using System.Runtime.InteropServices;
#endif

namespace ESRI.ArcGIS.PE
{
#if ! CORECLR 
  [ComVisible(false)]
#endif
  internal class PePrjFuller
  {
    internal static PeProjListEntry vector = new PeProjListEntry(
      43052,
      "ESRI",
      "10.1.0",
      "Fuller",                               /* projection name               */
      new PeProjectionFunction(forward),          /* projection forward func       */
      new PeProjectionFunction(inverse),          /* projection inverse func       */
      null);                                      /* projection constants func     */

    private const double COS_30 = .86602540378443864676;
    private const double COS_60 = .5;
    private const double SIN_30 = .5;
    private const double SIN_60 = .86602540378443864676;
    private const double TAN_30 = .57735026918962576450;
    private const double SQRT3  = 1.73205080756887719318;
    private const double PI_D_3 = 1.04719755119659774615;
    private const double TWO_PI_D_3 = 2.09439510239319549231;
    private const double FACET_EDGE_ARC = 1.1071487177940904;
    private const double VERTEX_CENTROID_ARC = 0.65235813978436815523;
    private const double SIN_TEMP_VERTEX_LAT = 0.79465447229176608472;
    private const double CENTROID_MIDEDGE_ARC = 0.36486382811348317173;
    private const double EL = 1.0514622242382671575;
    private const double DVE = 0.85065080835203993218;

    internal static int forward(double[] sph, double[] parm, int n_in,
      double[,] coord, int[] iconst, double[] dconst)
    {
      // Resample settings
      int iResampleMode;

      // Good results count
      int icount;

      // Loops
      int ix;
      int iLoop;

      // Centroid temps
      int iclosestFaceletIndex;
      double ddistance = 0;
      double dmindistance;
      PeDouble pddistance = new PeDouble();
      PeDouble paz12      = new PeDouble();
      PeDouble paz21      = new PeDouble();

      // Cartesian temps
      PeDouble pcx = new PeDouble();
      PeDouble pcy = new PeDouble();
      PeDouble pcz = new PeDouble();
      double hyp_a, hyp_b, hyp_c;
      double ecx, ecy, ecz;
      double angle_y_sin, angle_y_cos;
      double ratio;

      // Facet temps
      double full_arc, fgamma, fphi, fe, fk;
      double delta_n, delta_s, arc_offset;
      double h1, h2, h3, g1, g2, g3;
      double cos_r, sin_r, rotx, roty;
      double angle;
      bool bInTriangle;

      // Input/output temps
      double lat, lon, x, y;

      // Arguments
      double a = sph[0];

      /* resample mode */
      iResampleMode = (int)(parm[15] + .001);
      if (iResampleMode < 0)
      {
        iResampleMode = 0;
      }
      else if (iResampleMode > 20)
      {
        // Handle non-contiguous modes
        if ( (iResampleMode != 106) && (iResampleMode != 206) &&
             (iResampleMode != 117) && (iResampleMode != 217) )
        {
          iResampleMode = 0;
        }
      }

      /* calculate the arc defining the edge of a facet */
      full_arc = FACET_EDGE_ARC * a;
      fgamma = CENTROID_MIDEDGE_ARC * a;
      fphi   = VERTEX_CENTROID_ARC  * a;

      /* calculate width of bounding triangle of facets */
      fe = full_arc / SQRT3;
      fk = fe * SIN_30;

      delta_n = .52573111211913360603;
      delta_s = TAN_30 * delta_n;
      arc_offset = 0.5535743588970452;

      icount = 0;
      for (ix = 0; ix < n_in; ++ix)
      {
        lon = PeMath.delta(coord[ix, 0]);
        lat = coord[ix, 1];

        /* find the face whose centroid is closest */
        iclosestFaceletIndex = 0;
        dmindistance = 1e60;
        for (iLoop = 1; iLoop <= 20; ++iLoop)
        {
          pddistance.val = ddistance;
          paz12.val = 0;
          paz21.val = 0;
          PeLineType.geodesic_distance(a, 0, gcentroid[iLoop, 0], gcentroid[iLoop, 1],
            lon, lat, pddistance, paz12, paz21);
          ddistance = pddistance.val;

          if (ddistance < fgamma - 1e-6)
          {
            // Inside the circle inscribed in this face
            iclosestFaceletIndex = iLoop;
            dmindistance = -999;
            break;
          }

          if (ddistance < dmindistance)
          {
            iclosestFaceletIndex = iLoop;
            dmindistance = ddistance;
          }
        }

        if ((iResampleMode != 0) && !PeMacros.PE_EQ(dmindistance, -999) &&
            (iclosestFaceletIndex != iResampleMode % 100))
        {
          // A point within reach of the resample face is put on it
          PeLineType.geodesic_distance(a, 0, gcentroid[iResampleMode % 100, 0],
            gcentroid[iResampleMode % 100, 1], lon, lat, pddistance, paz12, paz21);
          if (pddistance.val < fphi || PeMacros.PE_EQ(pddistance.val, fphi))
          {
            iclosestFaceletIndex = iResampleMode % 100;
          }
        }

        /* rotate the face into its temporary position */
        lon = PeMath.delta(lon + rotation[iclosestFaceletIndex, 0]);
        PeMath.curv_to_cart(a, 0, lat, lon, 0, pcx, pcy, pcz);
        hyp_a = pcx.val;
        hyp_b = pcy.val;
        hyp_c = pcz.val;

        angle_y_sin = Math.Sin(rotation[iclosestFaceletIndex, 1]);
        angle_y_cos = Math.Cos(rotation[iclosestFaceletIndex, 1]);

        ecx = hyp_a;
        ecy = angle_y_cos * hyp_b + angle_y_sin * hyp_c;
        ecz = -angle_y_sin * hyp_b + angle_y_cos * hyp_c;

        // Convert back to lat/lon
        PeMath.cart_to_curv(a, 0, ecx, ecy, ecz, pcx, pcy, pcz);
        lat = pcx.val;
        lon = pcy.val;

        lon = PeMath.delta(lon + rotation[iclosestFaceletIndex, 2]);
        PeMath.curv_to_cart(a, 0, lat, lon, 0, pcx, pcy, pcz);
        ecx = pcx.val / a;
        ecy = pcy.val / a;
        ecz = pcz.val / a;

        /* project onto the plane of the face */
        ratio = SIN_TEMP_VERTEX_LAT / ecz;
        ecx *= ratio;
        ecy *= ratio;

        /* distances to the three edges, converted to arcs */
        h1 = (ecy + delta_s) / COS_30;
        h2 = ecx + (EL - h1) / 2.0;
        h3 = EL - h1 - h2;
        g1 = arc_offset + Math.Atan((h1 - delta_n) / DVE);
        g2 = arc_offset + Math.Atan((h2 - delta_n) / DVE);
        g3 = arc_offset + Math.Atan((h3 - delta_n) / DVE);

        x = 0.5 * (g2 - g3);
        y = TAN_30 * (2.0 * g1 - g2 - g3) / 2.0;
        x *= a;
        y *= a;

        /* faces 6 and 17 are split in two parts */
        if (iclosestFaceletIndex == 6)
        {
          bInTriangle = PeMath.intriangle(0, fe, 0, -fk, full_arc / 2.0, -fk, x, y);
          if (bInTriangle)
            iclosestFaceletIndex = 21;
          else
            iclosestFaceletIndex = (x > 0) ? 21 : 6;
        }
        else if (iclosestFaceletIndex == 17)
        {
          bInTriangle = PeMath.intriangle(0, fe, -full_arc / 2.0, -fk, 0, 0, x, y);
          if (bInTriangle)
          {
            iclosestFaceletIndex = 22;
          }
          else if (x == 0 && y == 0)
          {
            iclosestFaceletIndex = 17;
          }
          else
          {
            angle = Math.Atan2(y, x);
            iclosestFaceletIndex =
              (angle <= Math.PI / 2.0 && angle >= -5.0 * Math.PI / 6.0) ? 17 : 22;
          }
        }

        /* move split parts according to the resample mode */
        switch (iResampleMode)
        {
          case 6:
            if (iclosestFaceletIndex == 6 || iclosestFaceletIndex == 21)
              iclosestFaceletIndex = 23;
            break;
          case 17:
            if (iclosestFaceletIndex == 22)
              iclosestFaceletIndex = 17;
            break;
          case 106:
            if (iclosestFaceletIndex == 21)
              iclosestFaceletIndex = 6;
            break;
          case 117:
            if (iclosestFaceletIndex == 22)
              iclosestFaceletIndex = 17;
            break;
          case 206:
            if (iclosestFaceletIndex == 6)
              iclosestFaceletIndex = 21;
            break;
          case 217:
            if (iclosestFaceletIndex == 17)
              iclosestFaceletIndex = 22;
            break;
        }

        /* place the face on the map */
        cos_r = Math.Cos(plane_rotation[iclosestFaceletIndex]);
        sin_r = Math.Sin(plane_rotation[iclosestFaceletIndex]);
        rotx = cos_r * x - sin_r * y;
        roty = sin_r * x + cos_r * y;
        x = rotx + xy_shift[iclosestFaceletIndex, 0] * a;
        y = roty + xy_shift[iclosestFaceletIndex, 1] * a;

        coord[ix, 0] = x;
        coord[ix, 1] = y;
        ++icount;
      }

      return icount;
    }

    internal static int inverse(double[] sph, double[] parm, int n_in,
      double[,] coord, int[] iconst, double[] dconst)
    {
      // Resample settings
      int iResampleMode;

      // Good results count
      int icount;

      // Loops
      int ix, iy;
      int p;
      int count;

      // Facet search temps
      int iFacet;
      int nFacets;
      int nAltFacets;
      int iTargetFacet = 0;
      int[] iAltFacets = new int[2];
      int index1, index2, index3;
      bool bInTriangle = false;
      double p2x, p2y, p3x, p3y, p4x, p4y;
      double dMaxDot, mindot;
      double[] results = new double[3];
      PeInteger pccw  = new PeInteger();
      PeInteger pccw2 = new PeInteger();

      // Facet arc temps
      double arc_offset, cos_arc, sin_arc, tan_arc;
      double sin_tvl_sq, sin_arc_tan30;
      double rotx, roty, cos_r, sin_r;
      double gammax, gammay, gammaz, gamz, gamma2, gamma3;
      double fsum, sec1, sec2, sec3, ddenom, delta;
      double edge1, edge2, a1x, a1y, tempmag;

      // Cartesian temps
      PeDouble pcx = new PeDouble();
      PeDouble pcy = new PeDouble();
      PeDouble pcz = new PeDouble();
      double ecx, ecy, ecz;
      double hyp_a, hyp_b, hyp_c;
      double sin_azimuth, cos_azimuth;

      // Input/output temps
      double x, y, lat, lon;

      // Arguments
      double a = sph[0];

      /* resample mode */
      iResampleMode = (int)(parm[15] + .001);
      if (iResampleMode < 0)
      {
        iResampleMode = 0;
      }
      else if (iResampleMode > 20)
      {
        // Handle non-contiguous modes
        if ( (iResampleMode != 106) && (iResampleMode != 206) &&
             (iResampleMode != 117) && (iResampleMode != 217) )
        {
          iResampleMode = 0;
        }
      }

      arc_offset = 0.5535743588970452;
      cos_arc = Math.Cos(arc_offset);
      sin_arc = Math.Sin(arc_offset);
      tan_arc = Math.Tan(arc_offset);
      sin_tvl_sq = 0.6314757303333053;  /* SIN_TEMP_VERTEX_LAT squared */
      sin_arc_tan30 = sin_arc * TAN_30;

      icount = 0;
      for (ix = 0; ix < n_in; ++ix)
      {
        x = coord[ix, 0] / a;
        y = coord[ix, 1] / a;

        /* find the facet containing the point */
        iFacet = 0;
        nFacets = (iResampleMode == 0) ? 24 : 26;
        for (p = 1; p < nFacets; ++p)
        {
          index1 = pfacet_vertices[p, 0];
          index2 = pfacet_vertices[p, 1];
          index3 = pfacet_vertices[p, 2];
          p2x = pvertex[index1, 0];
          p2y = pvertex[index1, 1];
          p3x = pvertex[index2, 0];
          p3y = pvertex[index2, 1];
          p4x = pvertex[index3, 0];
          p4y = pvertex[index3, 1];

          bInTriangle = PeMath.intriangle(p2x, p2y, p3x, p3y, p4x, p4y, x, y);
          if (bInTriangle)
          {
            iFacet = p;
            break;
          }
        }

        /* not inside any facet, take the one it misses by the least */
        if (iFacet == 0)
        {
          dMaxDot = -1e20;
          for (p = 1; p < nFacets; ++p)
          {
            index1 = pfacet_vertices[p, 0];
            index2 = pfacet_vertices[p, 1];
            index3 = pfacet_vertices[p, 2];
            p2x = pvertex[index1, 0];
            p2y = pvertex[index1, 1];
            p3x = pvertex[index2, 0];
            p3y = pvertex[index2, 1];
            p4x = pvertex[index3, 0];
            p4y = pvertex[index3, 1];

            PeMath.isccw(p2x, p2y, p3x, p3y, p4x, p4y, pccw, pccw2);
            results[0] = (((p2x - x) * (p3y - y)) -
                          ((p2y - y) * (p3x - x))) / 2.0;
            results[1] = (((p3x - x) * (p4y - y)) -
                          ((p3y - y) * (p4x - x))) / 2.0;
            results[2] = (((p4x - x) * (p2y - y)) -
                          ((p4y - y) * (p2x - x))) / 2.0;
            mindot = 0;
            for (iy = 0; iy < 3; iy++)
            {
              results[iy] *= pccw.val;
              if (results[iy] < mindot)
              {
                mindot = results[iy];
              }
            }

            if (mindot > dMaxDot)
            {
              dMaxDot = mindot;
              iFacet = p;
            }
          }

          if (dMaxDot <= -5e-5 * a / 6378137.0)
          {
            iFacet = 0;
          }
        }

        if (iFacet == 0)
        {
          coord[ix, 0] = double.NaN;
          coord[ix, 1] = double.NaN;
          continue;
        }

        if (iFacet == 23)
        {
          iFacet = 17;
        }

        /* map the split facets according to the resample mode */
        nAltFacets = 0;
        if (iResampleMode != 0)
        {
          if (iFacet == 24 && iResampleMode == 6)
          {
            iFacet = 23;
          }
          else if (iFacet == 25 && iResampleMode == 17)
          {
            iFacet = 17;
          }
          else
          {
            if ((iFacet == 24 && iResampleMode == 106) ||
                (iFacet == 6 && iResampleMode == 6))
            {
              coord[ix, 0] = double.NaN;
              coord[ix, 1] = double.NaN;
              continue;
            }

            if (iFacet == 24 && iResampleMode == 206)
            {
              nAltFacets = 1;
              iAltFacets[0] = 21;
              iTargetFacet = 21;
            }
            else if (iFacet == 21 && iResampleMode == 6)
            {
              nAltFacets = 1;
              iAltFacets[0] = 24;
              iTargetFacet = 23;
            }
            else if (iFacet == 25 && iResampleMode == 117)
            {
              nAltFacets = 2;
              iAltFacets[0] = 17;
              iAltFacets[1] = 23;
              iTargetFacet = 17;
            }
            else if (iFacet == 25 && iResampleMode == 217)
            {
              nAltFacets = 1;
              iAltFacets[0] = 22;
              iTargetFacet = 22;
            }
            else if (iFacet == 22 && iResampleMode == 17)
            {
              nAltFacets = 1;
              iAltFacets[0] = 25;
              iTargetFacet = 17;
            }
          }
        }

        if (nAltFacets > 0)
        {
          for (p = 0; p < nAltFacets; ++p)
          {
            index1 = pfacet_vertices[iAltFacets[p], 0];
            index2 = pfacet_vertices[iAltFacets[p], 1];
            index3 = pfacet_vertices[iAltFacets[p], 2];
            p2x = pvertex[index1, 0];
            p2y = pvertex[index1, 1];
            p3x = pvertex[index2, 0];
            p3y = pvertex[index2, 1];
            p4x = pvertex[index3, 0];
            p4y = pvertex[index3, 1];

            bInTriangle = PeMath.intriangle(p2x, p2y, p3x, p3y, p4x, p4y, x, y);
            if (bInTriangle)
            {
              iFacet = iTargetFacet;
              break;
            }
          }

          if (!bInTriangle)
          {
            dMaxDot = -1e20;
            for (p = 0; p < nAltFacets; ++p)
            {
              index1 = pfacet_vertices[iAltFacets[p], 0];
              index2 = pfacet_vertices[iAltFacets[p], 1];
              index3 = pfacet_vertices[iAltFacets[p], 2];
              p2x = pvertex[index1, 0];
              p2y = pvertex[index1, 1];
              p3x = pvertex[index2, 0];
              p3y = pvertex[index2, 1];
              p4x = pvertex[index3, 0];
              p4y = pvertex[index3, 1];

              PeMath.isccw(p2x, p2y, p3x, p3y, p4x, p4y, pccw, pccw2);
              results[0] = (((p2x - x) * (p3y - y)) -
                            ((p2y - y) * (p3x - x))) / 2.0;
              results[1] = (((p3x - x) * (p4y - y)) -
                            ((p3y - y) * (p4x - x))) / 2.0;
              results[2] = (((p4x - x) * (p2y - y)) -
                            ((p4y - y) * (p2x - x))) / 2.0;
              mindot = 0;
              for (iy = 0; iy < 3; iy++)
              {
                results[iy] *= pccw.val;
                if (results[iy] < mindot)
                {
                  mindot = results[iy];
                }
              }

              if (mindot > dMaxDot)
              {
                dMaxDot = mindot;
                iFacet = iTargetFacet;
              }
            }

            if (dMaxDot <= -5e-5 * a / 6378137.0)
            {
              coord[ix, 0] = double.NaN;
              coord[ix, 1] = double.NaN;
              continue;
            }
          }
        }

        if (iFacet > 23)
        {
          coord[ix, 0] = double.NaN;
          coord[ix, 1] = double.NaN;
          continue;
        }

        /* undo the placement of the facet on the map */
        cos_r = Math.Cos(-plane_rotation[iFacet]);
        sin_r = Math.Sin(-plane_rotation[iFacet]);
        x -= xy_shift[iFacet, 0];
        y -= xy_shift[iFacet, 1];
        rotx = cos_r * x - sin_r * y;
        roty = sin_r * x + cos_r * y;

        /* split parts share the rotation of their face */
        if (iFacet == 21 || iFacet == 23)
          iFacet = 6;
        else if (iFacet == 22)
          iFacet = 17;

        /* Newton-Raphson iteration for the edge arcs */
        gammax = -arc_offset + SQRT3 * roty - rotx;
        gammay = -arc_offset - 2.0 * rotx;
        gammaz = rotx + arc_offset;
        for (count = 0; count < 100; count++)
        {
          fsum = Math.Tan(gammaz + gammax) + Math.Tan(gammaz - arc_offset) +
                 Math.Tan(gammaz + gammay) + tan_arc;
          sec1 = 1.0 / Math.Cos(gammaz + gammax);
          sec2 = 1.0 / Math.Cos(gammaz - arc_offset);
          sec3 = 1.0 / Math.Cos(gammaz + gammay);

          ddenom = sec1 * sec1 + sec2 * sec2 + sec3 * sec3;
          delta = fsum / ddenom;

          gamz = gammaz - delta;
          if (PeMacros.PE_EQ(gammaz, gamz))
          {
            gammaz = gamz;
            break;
          }
          gammaz = gamz;
        }

        gamma2 = gammaz - 2.0 * rotx;
        gamma3 = SQRT3 * roty + (gammaz + gamma2) / 2.0;
        edge2 = (Math.Tan(gamma3 - arc_offset) + tan_arc) * cos_arc;
        edge1 = (Math.Tan(gammaz - arc_offset) + tan_arc) * cos_arc;

        a1x = edge1 - sin_arc + edge2 * 0.5;
        a1y = edge2 * COS_30 - sin_arc_tan30;

        /* put the point back on the sphere */
        tempmag = SIN_TEMP_VERTEX_LAT / Math.Sqrt(a1x * a1x + a1y * a1y + sin_tvl_sq);
        ecx = tempmag / SIN_TEMP_VERTEX_LAT;
        ecy = ecx;
        ecx *= a1x;
        ecy *= a1y;
        ecx *= a;
        ecy *= a;
        ecz = tempmag * a;

        /* transform x,y,z to temporary lat,lon */
        PeMath.cart_to_curv(a, 0, ecx, ecy, ecz, pcx, pcy, pcz);
        lat = pcx.val;
        lon = pcy.val;

        lon = PeMath.delta(lon - rotation[iFacet, 2]);

        // Rotate back
        sin_azimuth = Math.Sin(-rotation[iFacet, 1]);
        cos_azimuth = Math.Cos(-rotation[iFacet, 1]);

        PeMath.curv_to_cart(a, 0, lat, lon, 0, pcx, pcy, pcz);
        hyp_a = pcx.val;
        hyp_b = pcy.val;
        hyp_c = pcz.val;

        ecx = hyp_a;
        ecy = cos_azimuth * hyp_b + sin_azimuth * hyp_c;
        ecz = -sin_azimuth * hyp_b + cos_azimuth * hyp_c;

        /* go back to spherical */
        PeMath.cart_to_curv(a, 0, ecx, ecy, ecz, pcx, pcy, pcz);
        lat = pcx.val;
        lon = pcy.val;

        lon = PeMath.delta(lon - rotation[iFacet, 0]);

        if (PeMacros.PE_EQ(PeMacros.PE_ABS(lat), Math.PI / 2.0))
        {
          lon = Math.PI;
        }

        coord[ix, 0] = lon;
        coord[ix, 1] = lat;
        ++icount;
      }

      return icount;
    }

    /* rotation angle of each facet in the plane */
    private static double[] plane_rotation = new double[]
    {
      0, -PI_D_3, 0, PI_D_3, 0, 0, 0, Math.PI,
      0, Math.PI, 0, Math.PI, 0, Math.PI, 0, Math.PI,
      -TWO_PI_D_3, Math.PI, Math.PI, Math.PI, TWO_PI_D_3, PI_D_3, -TWO_PI_D_3, 0
    };

    /* planar offset of each facet */
    private static double[,] xy_shift = new double[,]
    {
      {0.0, 0.0}, /* 0  */
      {-1.3839358972426132, 1.1186220679398926}, /* 1  */
      {-0.8303615383455679, 0.7990157628142089}, /* 2  */
      {-0.2767871794485226, 1.1186220679398926}, /* 3  */
      {1.3839358972426132, 0.7990157628142089}, /* 4  */
      {2.4910846150367036, 0.7990157628142089}, /* 5  */
      {3.044658973933749, -0.15980315256284178}, /* 6  */
      {-1.9375102561396584, 0.15980315256284178}, /* 7  */
      {-1.3839358972426132, -0.15980315256284178}, /* 8  */
      {-0.8303615383455679, 0.15980315256284178}, /* 9  */
      {-0.2767871794485226, -0.15980315256284178}, /* 10 */
      {0.2767871794485226, 0.15980315256284178}, /* 11 */
      {0.8303615383455679, -0.15980315256284178}, /* 12 */
      {1.3839358972426132, 0.15980315256284178}, /* 13 */
      {1.9375102561396584, -0.15980315256284178}, /* 14 */
      {2.4910846150367036, 0.15980315256284178}, /* 15 */
      {-1.9375102561396584, -1.1186220679398926}, /* 16 */
      {-1.3839358972426132, -0.7990157628142089}, /* 17 */
      {-0.2767871794485226, -0.7990157628142089}, /* 18 */
      {0.8303615383455679, -0.7990157628142089}, /* 19 */
      {1.3839358972426132, -1.1186220679398926}, /* 20 */
      {-2.4910846150367036, -0.7990157628142089}, /* 21 */
      {-0.8303615383455679, -1.1186220679398926}, /* 22 */
      {-2.4910846150367036, -0.15980315256284178} /* 23 */
    };

    /* longitude/latitude of each face centroid */
    private static double[,] gcentroid = new double [,]
    {
      {0, 0}, /* 0  */
      {0.5064955821866585, -0.2309616470581348}, /* 1  */
      {0.4019881984816286, 0.4917154256877437}, /* 2  */
      {-0.4506039126914772, 0.6001915946468012}, /* 3  */
      {-0.7334295185659687, -0.07906611869194431}, /* 4  */
      {-0.187669330297767, -0.6059293230963856}, /* 5  */
      {1.794075293757429, -1.054751254964798}, /* 6  */
      {1.252716448838791, -0.4273705207445582}, /* 7  */
      {1.678146879941444, 0.1727453257194}, /* 8  */
      {1.248397413390763, 0.803582647298159}, /* 9  */
      {2.536944995020629, 1.307747883944323}, /* 10 */
      {-1.347517359832363, 1.054751254964799}, /* 11 */
      {-1.888876204751, 0.4273705207445587}, /* 12 */
      {-1.463445773648349, -0.1727453257194}, /* 13 */
      {-1.89319524019903, -0.8035826472981589}, /* 14 */
      {-0.6046476585691638, -1.307747883944323}, /* 15 */
      {2.690988740898316, -0.6001915946468012}, /* 16 */
      {2.408163135023824, 0.07906611869194431}, /* 17 */
      {2.953923323292026, 0.6059293230963855}, /* 18 */
      {-2.635097071403135, 0.230961647058135}, /* 19 */
      {-2.739604455108165, -0.4917154256877436} /* 20 */
    };

    /* rotation angles of each face */
    private static double[,] rotation = new double[,]
    {
      { 0, 0, 0 }, /* 0  */
      { -2.077291908981555, 1.801757973853031, -1.185576034523458 }, /* 1  */
      { -1.972784525276525, 1.079080901107153, -2.247311285091269 }, /* 2  */
      { -1.120192414103419, 0.9706047321480954, 2.524864469470249 }, /* 3  */
      { -0.8373668082289278, 1.649862445486841, 1.399909904577838 }, /* 4  */
      { -1.38312699649713, 2.176725649891282, 0.1586296528331375 }, /* 5  */
      { 2.91831368662726, 2.625547581759695, -1.827411210233713 }, /* 6  */
      { -2.823512775633688, 1.998166847539455, 1.703075751850868 }, /* 7  */
      { 3.034242100443246, 1.398051001075497, -1.495912500396974 }, /* 8  */
      { -2.819193740185659, 0.7672136794967376, 1.43116806199316 }, /* 9  */
      { 2.175443985364061, 0.2630484428505735, -0.5228462357039394 }, /* 10 */
      { -0.2232789669625335, 0.516045071830098, -1.314181443356081 }, /* 11 */
      { 0.3180798779561054, 1.143425806050338, 1.438516901738925 }, /* 12 */
      { -0.1073505531465477, 1.743541652514296, -1.645680153192819 }, /* 13 */
      { 0.3223989134041336, 2.374378974093055, 1.710424591596633 }, /* 14 */
      { -0.9661486682257328, 2.87854421073922, -2.618746417885854 }, /* 15 */
      { 2.021400239486374, 2.170987921441698, 0.6167281841195429 }, /* 16 */
      { 2.304225845360865, 1.491730208102952, 1.741682749011956 }, /* 17 */
      { 1.758465657092664, 0.9648670036985111, 2.982963000756656 }, /* 18 */
      { 1.064300744608238, 1.339834679736762, -1.956016619066336 }, /* 19 */
      { 1.168808128313268, 2.06251175248264, -0.8942813684985254 } /* 20 */
    };


    /* table giving the planar vertices of the facets */
    private static double[,] pvertex = new double[,]
    {
      {0, 0}, /* 0  */
      {-1.9375102561396584, 1.438228373065576}, /* 1  */
      {-0.8303615383455679, 1.438228373065576}, /* 2  */
      {0.2767871794485226, 1.438228373065576}, /* 3  */
      {1.3839358972426132, 1.438228373065576}, /* 4  */
      {2.4910846150367036, 1.438228373065576}, /* 5  */
      {-2.4910846150367036, 0.4794094576885254}, /* 6  */
      {-1.3839358972426132, 0.4794094576885254}, /* 7  */
      {-0.2767871794485226, 0.4794094576885254}, /* 8  */
      {0.8303615383455679, 0.4794094576885254}, /* 9  */
      {1.9375102561396584, 0.4794094576885254}, /* 10 */
      {3.044658973933749, 0.4794094576885254}, /* 11 */
      {-3.044658973933749, -0.4794094576885254}, /* 12 */
      {-1.9375102561396584, -0.4794094576885254}, /* 13 */
      {-0.8303615383455679, -0.4794094576885254}, /* 14 */
      {0.2767871794485226, -0.4794094576885254}, /* 15 */
      {1.3839358972426132, -0.4794094576885254}, /* 16 */
      {2.4910846150367036, -0.4794094576885254}, /* 17 */
      {3.044658973933749, -0.4794094576885254}, /* 18 */
      {-2.214297435588181, -0.9588189153770508}, /* 19 */
      {-1.3839358972426132, -0.7990157628142089}, /* 20 */
      {-0.8303615383455679, -1.1186220679398926}, /* 21 */
      {-2.4910846150367036, -1.438228373065576}, /* 22 */
      {-1.3839358972426132, -1.438228373065576}, /* 23 */
      {-0.2767871794485226, -1.438228373065576}, /* 24 */
      {0.8303615383455679, -1.438228373065576}, /* 25 */
      {1.9375102561396584, -1.438228373065576} /* 26 */
    };

    /* table giving triangle vertex numbers for each facet */
    private static int[,] pfacet_vertices = new int[,]
    {
      {0, 0, 0}, /* 0  */
      {2, 1, 7}, /* 1  */
      {2, 7, 8}, /* 2  */
      {2, 8, 3}, /* 3  */
      {4, 9, 10}, /* 4  */
      {5, 10, 11}, /* 5  */
      {11, 17, 18}, /* 6  */
      {13, 7, 6}, /* 7  */
      {7, 13, 14}, /* 8  */
      {14, 8, 7}, /* 9  */
      {8, 14, 15}, /* 10 */
      {15, 9, 8}, /* 11 */
      {9, 15, 16}, /* 12 */
      {16, 10, 9}, /* 13 */
      {10, 16, 17}, /* 14 */
      {17, 11, 10}, /* 15 */
      {23, 13, 22}, /* 16 */
      {23, 13, 20}, /* 17 */
      {24, 15, 14}, /* 18 */
      {25, 16, 15}, /* 19 */
      {25, 26, 16}, /* 20 */
      {12, 19, 13}, /* 21 */
      {24, 21, 14}, /* 22 */
      {20, 14, 13}, /* 23 */
      {6, 12, 13}, /* 24 */
      {13, 14, 23} /* 25 */
    };

    /* longitude/latitude of the icosahedron vertices */
    private static double[,] gvertex = new double[,]
    {
      {2.408163135023824, 0.07906611869194431},
      {-0.09154933611831, 0.04015796681551356},
      {0.6374205915920295, -0.8744658343327059},
      {1.015043447221943, 0.1823405689792388},
      {0.1838913627782051, 1.129228026040331},
      {-1.17168013348672, 0.413955888742599},
      {-1.007054978400728, -0.6824237375297829},
      {-2.957701290811588, -1.129228026040331},
      {1.969912520103073, -0.4139558887425988},
      {2.134537675189065, 0.6824237375297829},
      {-2.504172061997763, 0.8744658343327061},
      {-2.126549206367851, -0.1823405689792385},
      {3.050043317471483, -0.04015796681551367},
      {2.363005911721598, -0.8754529085432856}
    };

    private static int[] facet_list0 = new int[] {
      1, 2, 3, 4, 5, 106, 7, 8, 9, 11, 12, 13, 14, 117, 217, 206, 16, 18, 19, 
      20, 10, 15
    };

    private static int[,] facet_vertices_normal = new int[,]
    {
      {4, 2, 1, 3, 2, 99},
      {4, 1, 4, 3, 1, 99},
      {4, 1, 5, 4, 1, 99},
      {4, 1, 6, 5, 1, 99},
      {4, 1, 2, 6, 1, 99},
      {4, 2, 3, 8, 2, 99},
      {4, 3, 9, 8, 3, 99},
      {4, 3, 4, 9, 3, 99},
      {4, 4, 5, 10, 4, 99},
      {4, 5, 11, 10, 5, 99},
      {4, 5, 6, 11, 5, 99},
      {4, 6, 7, 11, 6, 99},
      {4, 2, 8, 13, 2, 99},
      {5, 8, 9, 0, 12, 8},
      {4, 9, 12, 0, 9, 99},
      {4, 8, 9, 12, 8, 99}
    };

    private static int[,] facet_vertices_180 = new int[,]
    {
      {5, 14, 19, 2, 13, 14},
      {4, -19, -14, 7, -19, 99},
      {5, 15, 14, 8, 12, 15},
      {4, -14, -15, 7, -14, 99},
      {5, 16, 17, 12, 9, 16},
      {4, -17, -16, 10, -17, 99},
      {4, 17, 18, 12, 17, 99},
      {5, -18, -17, 10, 11, -18},
      {4, 18, 15, 12, 18, 99},
      {5, -15, -18, 11, 7, -15},
      {5, 14, 19, 2, 8, 14},
      {4, -19, -14, 7, -19, 99}
    };

    private static int[,] facet_vertices_polar = new int[,]
    {
      {5, 20, 16, 9, 4, 20, 99},
      {5, 20, 4, 10, -16, -20, 99},
      {4, 21, 2, 19, 21, 99, 99},
      {6, -21, -19, 7, 6, 2, 21}
    };

    private static int[,] vlines = new int[,]
    {
      {1, 2}, {1, 5}, {2, 13}, {12, 0}, {7, 12}, {7, 13}, {1, 6},
      {2, 3}, {2, 8}, {5, 4}, {7, 11}, {0, 9}, {12, 10}
    };
  }
}
