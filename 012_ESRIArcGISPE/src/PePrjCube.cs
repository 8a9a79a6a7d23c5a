/*
 * Projects the sphere onto the unfolded faces of a cube. Latitudes within 45° of the equator go to
 * a band of four faces, drawn as plain scaled longitude and latitude. Each polar cap goes to one
 * square face attached above or below one of the four band columns. The facet value parm[15]
 * chooses those attachments: 0–15 encode a column for the north face (f / 4) and one for the south
 * face (f % 4), while 901 and 902 instead lay everything out around the north or south pole.
 * forward and inverse convert the first n_in rows of coord in place and use only sph[0] as the
 * radius. inverse writes NaN for points off the polar faces and counts only the rows it converted.
 */
using System;

using PeMath = ESRI.ArcGIS.PE.PeMath;
using PeMacros = ESRI.ArcGIS.PE.PeMacros;

namespace ESRI.ArcGIS.PE
{
    class PePrjCube
    {
        /// <summary>
        /// Registers code 43055 with null as the constants function; forward and inverse never read
        /// iconst or dconst.
        /// </summary>
        static internal PeProjListEntry vector = new PeProjListEntry
            (43055,
             "ESRI",
             "10.1.0",
             "Cube",
             new PeProjectionFunction(forward),
             new PeProjectionFunction(inverse),
             null);

        static internal int forward(double[] sph, double[] parm,
            int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double x, y, a;
            double x1 = 0.0, y1 = 0.0, sgnt, phdd2;
            double lat, lon;
            int i, j;
            int f, side, sgnty1, nh, nv, side1;
            double latc, latarg, p, p1, lambda, lambda1;
            double F_Init = 0.001;
            double PI_2 = 1.5707963267948966;
            double PI_4 = 0.7853981633974483;
            double P3PI_4 = 2.356194490192345;

            a = sph[0];
            double lonc = parm[2];
            double mFacet = parm[15];
            //Solving Floating Point Precision Problem

            f = (int)(mFacet + F_Init);
            // Negative facets become 0, values 0–15 and 901/902 pass through, and anything else
            // becomes 15. The 0.001 nudge makes a stored 3.9999999 truncate to 4 rather than 3.
            f = (f < 0) ? 0 : f < 16 ? f : (f == 901 || f == 902) ? f : 15;

            //If center on poles

            if (f == 901 || f == 902)
            {
                // latc is the x of the face centre in radians: −3π/4 for the north pole and −π/4
                // for the south. phdd2 is the sign of the chosen pole.
                if (f == 901)//North Pole center
                {
                    latc = -P3PI_4;
                    phdd2 = 1.0;
                }
                else  //South Pole center
                {
                    latc = -P3PI_4 + PI_2;
                    phdd2 = -1.0;
                }
                latarg = PI_2;
                j = 0;
                for (i = 0; i < n_in; i++)
                {
                    lat = coord[i, 1];
                    lon = PeMath.delta(
                           coord[i, 0] - lonc);
                    // Longitude quadrants relative to the central meridian are numbered 1 (0 to
                    // 90° east), 3 (0 to 90° west), and 2 and 4 (beyond 90° east and west).
                    // lambda1 is the quadrant's middle meridian, ±45° or ±135°.
                    if (Math.Abs(lon) <= PI_2)
                    {
                        side1 = (lon < 0) ? 3 : 1;
                        lambda1 = PI_4 * PeMacros.PE_SGN(1, lon);
                    }
                    else
                    {
                        side1 = (lon < 0) ? 4 : 2;
                        lambda1 = P3PI_4 * PeMacros.PE_SGN(1, lon);
                    }

                    // lambda scales the offset from the quadrant's middle meridian by the angular
                    // distance from the chosen pole over 45°, so it shrinks to 0 at the pole. p is
                    // the signed latitude distance from that pole. Unlike the facet branch, no
                    // point is diverted to an equatorial band here.
                    lambda = (lon - lambda1) * ((Math.Abs(PI_2 * phdd2 - lat)) / PI_4);
                    p = lat - PI_2 * phdd2;

                    switch (side1)
                    {
                        case 1:
                            x1 = lambda;
                            y1 = p;
                            break;
                        case 2:
                            x1 = -1.0 * p * phdd2;
                            y1 = lambda * phdd2;
                            break;
                        case 3:
                            x1 = p * phdd2;
                            y1 = -1.0 * lambda * phdd2;
                            break;
                        case 4:
                            x1 = -1.0 * lambda;
                            y1 = -1.0 * p;
                            break;
                    }
                    // A north-centred layout turns the face half a turn, and a south-centred one a
                    // quarter turn, before it is placed.
                    sgnty1 = (phdd2 > 0.0) ? 0 : 1;
                    switch (sgnty1)
                    {
                        case 0:
                            lambda = -1.0 * x1;
                            p = -1.0 * y1;
                            break;
                        case 1:
                            lambda = -1.0 * y1 * phdd2;
                            p = x1 * phdd2;
                            break;
                    }

                    x = a * (lambda + latc);
                    y = a * (p + (PI_2 * phdd2));
                    coord[i, 0] = x;
                    coord[i, 1] = y;
                    j++;
                }
                return j;
            }

            //Else middle of the faces

            nv = f / 4;
            // Example: f = 6 puts the north face over column nv = 1 and the south face over column
            // nh = 2. latc = −π/4 and latarg = π/4 are those faces' centre x values in radians.
            nh = f % 4;

            latc = -P3PI_4 + PI_2 * nv;
            latarg = -P3PI_4 + PI_2 * nh;

            j = 0;
            for (i = 0; i < n_in; i++)
            {
                lat = coord[i, 1];
                lon = PeMath.delta(coord[i, 0] - lonc);
                // The band is plain scaled longitude and latitude; a latitude of exactly ±45°
                // still lands here.
                if (Math.Abs(lat) <= PI_4)
                {
                    x = a * lon;
                    y = a * lat;
                }
                else
                {
                    // sgnt is +1 north and −1 south, and selects which face centre p1 uses.
                    sgnt = PeMacros.PE_SGN(1, lat);
                    p1 = (sgnt > 0.0) ? latc : latarg;
                    if (Math.Abs(lon) <= PI_2)
                    {
                        side = (lon < 0) ? 3 : 1;
                        lambda1 = PI_4 * PeMacros.PE_SGN(1, lon);
                    }
                    else
                    {
                        side = (lon < 0) ? 4 : 2;
                        lambda1 = P3PI_4 * PeMacros.PE_SGN(1, lon);
                    }
                    // lambda shrinks the meridian offset to 0 at the pole. p is the distance from
                    // the pole, negative in the north and positive in the south, so the first
                    // switch needs one formula per quadrant.
                    lambda = (lon - lambda1) * ((PI_2 - Math.Abs(lat)) / PI_4);
                    p = (Math.Abs(lat) - PI_2) * sgnt;

                    switch (side)
                    {
                        case 1:  //Reduce p (case 6)
                            x1 = lambda;
                            y1 = p;
                            break;
                        case 2:  //From case 4
                            x1 = -1.0 * p * sgnt;
                            y1 = lambda * sgnt;
                            break;
                        case 3:  //From case 5
                            x1 = p * sgnt;
                            y1 = -1.0 * lambda * sgnt;
                            break;
                        case 4:  //Reduce lambda (case 7)
                            x1 = -1.0 * lambda;
                            y1 = -1.0 * p;
                            break;
                    }

                    // Turns the quadrant's piece by the number of quarter turns that matches the
                    // column the face sits over: nv for north, nh for south.
                    sgnty1 = (sgnt > 0.0) ? nv : nh;
                    switch (sgnty1)
                    {
                        case 0:
                            lambda = -1.0 * x1;
                            p = -1.0 * y1;
                            break;
                        case 1:
                            lambda = -1.0 * y1 * sgnt;
                            p = x1 * sgnt;
                            break;
                        case 2:
                            lambda = x1;
                            p = y1;
                            break;
                        case 3:
                            lambda = y1 * sgnt;
                            p = -1 * x1 * sgnt;
                            break;
                    }
                    // Example with f = 0 and a = 1: latitude 60° at 45° east of centre gives side
                    // 1, lambda = 0 and p = −π/6. A half turn then gives p = π/6, so the point
                    // lands at x = −3π/4, y = 2π/3, which is π/6 above the north face's centre at
                    // height π/2.
                    x = a * (lambda + p1);
                    y = a * (p + (PI_2 * sgnt));
                }
                coord[i, 0] = x;
                coord[i, 1] = y;
                j++;
            }

            return j;
        }

        static internal int inverse(double[] sph, double[] parm,
            int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double x, y, a, lat, lon;
            double lt, ln, sgnt;
            double lonc, mFacet, theta;
            int i, f, nv, j;
            double PI_2 = 1.5707963267948966;
            double PI_4 = 0.7853981633974483;
            double P3PI_4 = 2.356194490192345;
            double EDGE_TOL = 2.0e-7;
            double latcon, latmax, q;
            double Init_F = 0.001;
            double latc, latt, latp, ppp, qqq;

            a = sph[0];
            lonc = parm[2];
            mFacet = parm[15];

            //Solving Floating Point Precision Problem

            f = (int)(mFacet + Init_F);
            f = (f < 0) ? 0 : f < 16 ? f : (f == 901 || f == 902) ? f : 15;

            if (f < 16)
            {
                j = 0;
                for (i = 0; i < n_in; i++)
                {
                    x = coord[i, 0];
                    y = coord[i, 1];

                    lon = x / a;
                    lat = y / a;
                    // Rows within ±45° in y, allowing the PE_EQ tolerance, belong to the band and
                    // are unscaled directly. A longitude just past ±π, within tolerance, is
                    // snapped to ±π.
                    if (Math.Abs(lat) <= PI_4
                        || PeMacros.PE_EQ(Math.Abs(lat), PI_4))
                    {
                        if (Math.Abs(lon) > Math.PI)
                        {
                            lon = PeMacros.PE_EQ(Math.Abs(lon), Math.PI) ?
                                PeMacros.PE_SGN(Math.PI, lon) : lon;
                        }
                        coord[i, 1] = lat;
                        coord[i, 0] = PeMath.delta(lon + lonc);
                        j++;
                        continue;
                    }
                    sgnt = PeMacros.PE_SGN(1, lat);
                    // Picks the column of this hemisphere's polar face. lt to ln is that column's
                    // x range, and latp is its centre, matching the p1 that forward used.
                    nv = (y > 0.0) ? f / 4 : f % 4;
                    lt = (-3.141592653589793 + (nv * 1.5707963267948966));
                    ln = lt + PI_2;
                    latp = lt + PI_4;

                    if (lon <= ln && lon >= lt
                        || PeMacros.PE_EQ(lon, ln)
                        || PeMacros.PE_EQ(lon, lt))
                    {
                        //From case 6 (Correct)	
                        ppp = lon - latp;
                        qqq = lat - PI_2 * sgnt;
                        // theta is the point's angle around the pole position on the face, and the
                        // square-root term below is its distance from that position.
                        theta = Math.Atan2(qqq, ppp);
                        lon = PeMath.delta(theta * sgnt - PI_4 + PI_2 * nv);
                        latt = (lon >= 0.0) ?
                            (lon <= PI_2 ? PI_4 : P3PI_4) :
                            (lon >= -PI_2 ? -PI_4 : -P3PI_4);
                        // Folding theta into [−45°, 45°] measures it from the quadrant's axis.
                        // r·cos θ then gives the distance from the pole, which becomes the
                        // latitude, and tan θ·45° gives the longitude offset from the quadrant's
                        // middle meridian latt.
                        theta = Math.Abs(PeMath.fmod(theta, PI_2));
                        theta = (theta <= PI_4) ? theta : theta - PI_2;
                        lat = (PI_2 - Math.Cos(theta) * Math.Sqrt(ppp * ppp + qqq * qqq)) * sgnt;
                        q = PeMacros.PE_SGN(Math.Tan(theta) * PI_4, lon - latt);
                        lon = latt + q;
                        // Longitude is undefined at the pole; setting lon to π − lonc makes the
                        // returned longitude delta(π).
                        if (PeMacros.PE_EQ(Math.Abs(lat), PI_2))
                        {
                            lon = Math.PI - lonc;
                        }
                    }
                    else
                    {
                        // Points outside the face's column are not on the map. They get NaN and
                        // are left out of the returned count.
                        coord[i, 1] = Double.NaN;
                        coord[i, 0] = Double.NaN;
                        continue;
                    }
                    coord[i, 1] = lat;
                    coord[i, 0] = PeMath.delta(lon + lonc);
                    j++;
                }
            }
            else
            {
                // Pole-centred layouts: latc matches forward's face centre, and latcon to latmax
                // is a range 2π wide around it, pulled in by EDGE_TOL at each end.
                sgnt = (f == 901) ? 1.0 : -1.0;
                nv = (f == 901 ? 0 : 1);
                latc = -P3PI_4 + PI_2 * nv;
                latcon = latc - Math.PI + EDGE_TOL;
                latmax = latc + Math.PI - EDGE_TOL;
                j = 0;
                for (i = 0; i < n_in; i++)
                {
                    x = coord[i, 0];
                    y = coord[i, 1];
                    lon = x / a;
                    lat = y / a;
                    if (lon <= latmax && lon >= latcon
                        || PeMacros.PE_EQ(lon, latmax)
                        || PeMacros.PE_EQ(lon, latcon))
                    {
                        //From case 8 (CORRECT)
                        ppp = lon - latc;
                        qqq = lat - PI_2 * sgnt;
                        theta = Math.Atan2(qqq, ppp);
                        lon = PeMath.delta(theta * sgnt - PI_4 + PI_2 * nv);
                        latt = (lon >= 0.0) ?
                            (lon <= PI_2 ? PI_4 : P3PI_4) :
                            (lon >= -PI_2 ? -PI_4 : -P3PI_4);
                        theta = Math.Abs(PeMath.fmod(theta, PI_2));
                        theta = (theta <= PI_4) ? theta : theta - PI_2;
                        lat = (PI_2 - Math.Cos(theta) * Math.Sqrt(ppp * ppp + qqq * qqq)) * sgnt;
                        q = PeMacros.PE_SGN(Math.Tan(theta) * PI_4, lon - latt);
                        lon = latt + q;
                        if (PeMacros.PE_EQ(Math.Abs(lat), PI_2))
                        {
                            lon = Math.PI - lonc;
                        }
                    }
                    else
                    {
                        coord[i, 1] = Double.NaN;
                        coord[i, 0] = Double.NaN;
                        continue;
                    }
                    coord[i, 1] = lat;
                    coord[i, 0] = PeMath.delta(lon + lonc);
                    j++;
                }
            }
            return j;
        }
    }
}
