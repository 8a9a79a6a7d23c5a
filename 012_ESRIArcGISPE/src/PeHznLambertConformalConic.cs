/*
 * Builds horizon shapes and projection-info flags for a conic projection. Its parameter array
 * holds, in radians, the origin longitude at parm[2], two standard parallels at parm[3] and
 * parm[4], and a latitude at parm[5]. horizonGCS, horizonPCS and pcsinfo test the parallels for
 * the same four cases, in this order: both equal to the same pole, equal and opposite, exactly one
 * at a pole, and the general case. The single-polar-parallel case yields a null horizon and a -1
 * info result. horizonPCS first builds its vertices as angles, then passes them to
 * PePrjLambertConformalConic.forward after zeroing parm[2]. The static vector field registers
 * these functions together with defaults.
 */
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// All members are static; the public constructor creates an instance with no state.
    /// </summary>
    internal class PeHznLambertConformalConic
    {
        #region Constructors
        public PeHznLambertConformalConic()
        {
        }
        #endregion
        #region Horizons

        #region GCS

        
        /// <summary>
        /// Returns a one-element horizon array or null. Each non-null result holds two (longitude,
        /// latitude) pairs, with nump 1, kind 0 and inclusive 1; only replicate and the coordinates
        /// differ by case. parm is only read here. parm[5] drives the polar case, but the general
        /// case uses the mean of the parallels in its place.
        /// </summary>
        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;
            double stdp1, stdp2, origin_lat;
            double HALFPI = Math.PI / 2.0;
            double PI2 = 2.0 * Math.PI;
            double FORTPI = Math.PI / 4.0;
            double ONEDEG = 0.017453292519943295;
            double EPSILON = 2.0e-7;
            double lat, south, north;
            lat = south = north = 0.0;
            stdp1 = parm[3];
            stdp2 = parm[4];
            origin_lat = parm[5];

            if (PeMacros.PE_EQ(stdp1, stdp2) &&
                 PeMacros.PE_EQ(Math.Abs(stdp1), Math.PI / 2.0))
            {
                double lat_offset;
                // The offset shrinks as parm[5] grows. parm[5] = 0 gives π, which is clamped to π
                // minus one degree (179°). parm[5] = π/2 gives π − π²/8 ≈ 1.908 rad ≈ 109.3°.
                lat_offset = Math.PI - FORTPI * origin_lat;

                /* Keep latitude extrema at least one degree away from the limits */
                double tHalfPi = Math.PI - ONEDEG;
                lat_offset = (lat_offset > tHalfPi) ? tHalfPi : lat_offset;
                lat_offset = (lat_offset < ONEDEG)
                          ? ONEDEG : lat_offset;

                // The band hangs from the pole named by stdp1's sign. For stdp1 = +90° and an
                // offset of 179°, it runs from 90° down to −89°.
                if (stdp1 > 0.0)
                {
                    north = Math.PI / 2.0;
                    south = Math.PI / 2.0 - lat_offset;
                }
                else
                {
                    north = -Math.PI / 2.0 + lat_offset;
                    south = -Math.PI / 2.0;
                }

                horizon = new PeHorizon[1];
                if (horizon != null)
                {
                    horizon[0] = new PeHorizon();
                    horizon[0].nump = 1;
                    horizon[0].kind = 0;
                    horizon[0].inclusive = 1;
                    horizon[0].replicate = 0;
                    horizon[0].size = 2;

                    horizon[0].coord = new double[(int)horizon[0].size, (int)2];

                    if (horizon[0].coord != null)
                    {
                        // The longitude limits sit just past ±2π, so the band spans more than a
                        // full turn in each direction.
                        horizon[0].coord[0, 0] = -PI2 - EPSILON;
                        horizon[0].coord[0, 1] = south;
                        horizon[0].coord[1, 0] = PI2 + EPSILON;
                        horizon[0].coord[1, 1] = north;
                    }
                    else
                        horizon = null;
                }
            }
            else if (PeMacros.PE_EQ(stdp1, -stdp2))
            {
                /* Horizon N/A for 1SP and Mercator case */
                horizon = PeHznMercator.horizonGCS(sph, parm);
            }
            else if (PeMacros.PE_EQ(Math.Abs(stdp1), Math.PI / 2.0)
                    || PeMacros.PE_EQ(Math.Abs(stdp2), Math.PI / 2.0))
            {
                // Only exactly one parallel at ±90° reaches here, because two polar parallels are
                // either equal or opposite and are caught above.
                horizon = null;
            }
            else
            {
                // Only this local copy of the origin longitude is adjusted; parm[2] keeps its
                // value.
                double origin_lon = parm[2];
                double delta_lon, west, east;
                int i_origin_lat;

                /* Latitude sign agrees with larger of stdp1 or stdp2 */
                if (Math.Abs(stdp1) > Math.Abs(stdp2))
                    i_origin_lat = PeMacros.PE_SGN(1, stdp1);
                else
                    i_origin_lat = PeMacros.PE_SGN(1, stdp2);

                // From here on, the mean of the two parallels is used instead of parm[5].
                origin_lat = (stdp1 + stdp2) / 2.0;

                /* account for pre-transformation into latituded-adjusted coords */
                lat = HALFPI - ONEDEG + 46.0 * ONEDEG
                    * Math.Abs(origin_lat) / HALFPI;

                // lat runs from 89° at a zero mean to just under 135° as the mean nears ±90°. With
                // parallels 30° and 60°, the mean is 45° and lat = 89° + 23° = 112°, so a northern
                // cone gets north = 90° and south = 45° − 112° = −67°.
                if (i_origin_lat == 1)
                {
                    north = HALFPI;
                    south = origin_lat - lat;
                }
                else
                {
                    north = origin_lat + lat;
                    south = -HALFPI;
                }

                origin_lon = PeMath.delta(origin_lon);

                /* account for pre-transformation into X-positive coords */
                delta_lon = (origin_lon > 0.0)
                    ? -Math.PI + origin_lon : +Math.PI + origin_lon;

                // delta_lon moves origin_lon half a turn toward zero: 30° gives −150° and −30°
                // gives 150°. Each branch spans 360° less 2·EPSILON, from east up to west. For
                // example, −150° gives east = −150° + ε and west = 210° − ε, while 150° gives east
                // = −210° + ε and west = 150° − ε. A near-zero delta_lon uses the negative-branch
                // formulas but marks replicate 2 instead of 3; i_origin_lat is reused to carry
                // that value.
                if (Math.Abs(delta_lon) <= EPSILON)
                {
                    east = delta_lon + EPSILON;
                    west = delta_lon - EPSILON + PI2;
                    i_origin_lat = 2;

                }
                else if (delta_lon < 0.0)
                {
                    east = delta_lon + EPSILON;
                    west = delta_lon - EPSILON + PI2;
                    i_origin_lat = 3;
                }
                else
                {
                    east = delta_lon + EPSILON - PI2;
                    west = delta_lon - EPSILON;
                    i_origin_lat = 3;
                }

                horizon = new PeHorizon[1];
                if (horizon != null)
                {
                    horizon[0] = new PeHorizon();
                    horizon[0].nump = 1;
                    horizon[0].kind = 0;
                    horizon[0].inclusive = 1;
                    horizon[0].replicate = i_origin_lat;
                    horizon[0].size = 2;

                    horizon[0].coord = new double[(int)horizon[0].size, (int)2];
                    if (horizon[0].coord != null)
                    {
                        // coord[0] pairs the smaller longitude with south and coord[1] pairs the
                        // larger with north, the same layout as the polar case.
                        horizon[0].coord[0, 0] = east;
                        horizon[0].coord[0, 1] = south;
                        horizon[0].coord[1, 0] = west;
                        horizon[0].coord[1, 1] = north;
                    }
                    else
                        horizon = null;
                }
            }
            return horizon;
        }
       #endregion


        #region PCS


        /* Use following circle when possible */
        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            // Returns a one-element horizon array or null. Unlike horizonGCS, this method writes
            // to parm: when a horizon exists, parm[2] is set to 0.0 before forward is called and
            // keeps that value after return. The polar shape comes from
            // PeHorizonPCSrtns.circleSetup; the other non-null shapes are built here as angle
            // vertices.
            PeHorizon[] horizon = null;

            double smajor = sph[0];
            double stdp1 = parm[3];
            double stdp2 = parm[4];
            double origin_lat = parm[5];
            // density is the step in degrees between ring vertices; it sets both the circle
            // density and the vertex count of the general ring.
            double density = 0.25;
            double ONEDEG = 0.017453292519943295;
            // PI_EDGE is about 2e-13 less than Math.PI, so edge longitudes stay just inside ±π.
            double PI_EDGE = 3.1415926535895933;

            int n, i;
            int sgn;

            double x, y;

            if (PeMacros.PE_EQ(stdp1, stdp2) &&
                 PeMacros.PE_EQ(Math.Abs(stdp1), Math.PI / 2.0))
            {
                /* In this case, stdp1 = stdp2 = +/-90 degrees and the
                * horizon is a small circle around the pole (SP form) */
                double FORTPI = Math.PI / 4.0;
                double halfPI = (Math.PI - ONEDEG);
                // This uses the same offset and 1°–179° clamp as horizonGCS, read directly from
                // parm[5] and passed to circleSetup with smajor and stdp1.
                origin_lat = Math.PI - FORTPI * parm[5];
                origin_lat = (origin_lat > halfPI) ? halfPI : origin_lat;
                origin_lat = (origin_lat < ONEDEG)
                          ? ONEDEG : origin_lat;

                horizon = PeHorizonPCSrtns.circleSetup(smajor, 0.0, 0.0, stdp1, origin_lat, density);
            }
            else if (PeMacros.PE_EQ(stdp1, -stdp2))
            {
                /* In this special case, stdp1 = -stdp2 and we
                * are looking at a Mercator projection.
                * Let's return the entire plane */
                if (!PeMacros.PE_EQ(Math.Abs(stdp1), Math.PI / 2.0))
                {
                    // Only reached when the parallels are not at ±90°; stdp1 = 90° with stdp2 =
                    // −90° leaves horizon null. The box spans ±PI_EDGE in longitude and −89° to
                    // 89° in latitude.
                    horizon = new PeHorizon[1];
                    if (horizon != null)
                    {
                        horizon[0] = new PeHorizon();
                        horizon[0].nump = 1;
                        horizon[0].kind = 0;
                        horizon[0].inclusive = 1;
                        horizon[0].size = 2;

                        horizon[0].coord = new double[(int)horizon[0].size, (int)2];
                        if (horizon[0].coord != null)
                        {
                            horizon[0].coord[0, 0] = -PI_EDGE;
                            horizon[0].coord[0, 1] = -Math.PI / 2.0 + ONEDEG;
                            horizon[0].coord[1, 0] = PI_EDGE;
                            horizon[0].coord[1, 1] = Math.PI / 2.0 - ONEDEG;
                            /* Avoid singularity at poles */
                        }
                        else
                            horizon = null;
                    }
                }
            }
            else if (PeMacros.PE_EQ(Math.Abs(stdp1), Math.PI / 2.0)
                    || PeMacros.PE_EQ(Math.Abs(stdp2), Math.PI / 2.0))
            {
                // As in horizonGCS, a single polar parallel gives null, and the forward call below
                // is skipped.
                horizon = null;
            }
            else
            {
                /* General 2SP form includes all points outside a latitude circle
                * defined by stdp1,stdp2 */

                double lat = 0;
                double delta_lon;

                /* Latitude sign agrees with larger of stdp1 or stdp2 */
                sgn = (Math.Abs(stdp1) > Math.Abs(stdp2))
                        ? PeMacros.PE_SGN(1, stdp1) : PeMacros.PE_SGN(1, stdp2);

                lat = (stdp1 + stdp2) / 2.0;

                /* adjust for forward() pre-coordinate adjustment */
                delta_lon = 1.5707963267948966 - 0.017453292519943295 +
                    46.0 * 0.017453292519943295 *
                    Math.Abs(lat) / (Math.PI / 2.0);

                // delta_lon is a latitude offset with the same formula as lat in horizonGCS.
                // Subtracting it on the pole's side gives the ring latitude: parallels 30° and 60°
                // give 45° − 112° = −67° for a northern cone.
                lat = lat - delta_lon * sgn;

                horizon = new PeHorizon[1];
                if (horizon != null)
                {
                    horizon[0] = new PeHorizon();
                    // With density 0.25, this is 1440 + 3 = 1443 vertices. Indices 0 to 1440 lie
                    // on the ring latitude, index 1441 is the pole, and index 1442 repeats the
                    // first vertex.
                    n = (int)(360.0 / density + 0.5) + 3;
                    horizon[0].nump = 1;
                    horizon[0].kind = 1;
                    horizon[0].inclusive = 1;
                    horizon[0].size = n;

                    horizon[0].coord = new double[(int)horizon[0].size, (int)2];
                    if (horizon[0].coord != null)
                    {

                        // sgn sets the direction: a northern cone runs from +PI_EDGE down toward
                        // −π, and a southern cone is the mirror image.
                        horizon[0].coord[0, 0] = PI_EDGE * sgn;
                        horizon[0].coord[0, 1] = lat;
                        double delta_angle;
                        delta_angle = density * 0.017453292519943295;
                        int num_points = n - 3;
                        for (i = 1; i < num_points; ++i)
                        {
                            // i = 1 gives 179.75° and the last pass, i = 1439, gives −179.75°,
                            // each multiplied by sgn.
                            x = (Math.PI - i * delta_angle) * sgn;
                            horizon[0].coord[i, 0] = x;
                            horizon[0].coord[i, 1] = lat;
                        }

                        horizon[0].coord[num_points, 0] = -PI_EDGE * sgn;
                        horizon[0].coord[num_points, 1] = lat;

                        /* close the polygon */
                        num_points++;
                        // This vertex sits at longitude 0 on the pole of sign sgn, joining the two
                        // ends of the latitude line.
                        horizon[0].coord[num_points, 0] = 0.0;
                        horizon[0].coord[num_points, 1] = Math.PI / 2.0 * sgn;

                        num_points++;
                        // The final slot, index 1442, copies vertex 0, so the ring starts and ends
                        // at the same point.
                        horizon[0].coord[num_points, 0] = horizon[0].coord[0, 0];
                        horizon[0].coord[num_points, 1] = lat;
                    }
                    else
                        horizon = null;
                }
            }

            if (horizon != null)
            {
                // forward receives the angular vertices with a zero origin longitude in parm[2];
                // the caller sees this change after return.
                parm[2] = 0.0;
                n = PePrjLambertConformalConic.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
            }

            return horizon;
        }



        #endregion
        #endregion

        #region defaults, pcsinfo

        /// <summary>
        /// Fills seven fixed slots of parms with parameters looked up by numeric id and returns 7,
        /// the count filled. Slots are assigned out of index order, but each slot from 0 through 6
        /// gets exactly one entry, so parms needs at least seven elements.
        /// </summary>
        internal static int defaults(PeParameter[] parms)
        {
            parms[0] = PeParmList.getParameter(100001);

            parms[1] = PeParmList.getParameter(100002);

            parms[5] = PeParmList.getParameter(100003);

            parms[2] = PeParmList.getParameter(100010);

            parms[6] = PeParmList.getParameter(100021);

            parms[3] = PeParmList.getParameter(100025);

            parms[4] = PeParmList.getParameter(100026);

            return 7;
        }


        /// <summary>
        /// Fills pcsinfo for the same four parallel cases as the horizon methods. It returns 0, or
        /// -1 when exactly one parallel is at a pole. is_horizon_edge_duplicated and
        /// is_entire_world are cleared first, so they are false even on the -1 path, where no other
        /// field is set.
        /// </summary>
        internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            double stdp1, stdp2;

            stdp1 = parm[3];
            stdp2 = parm[4];

            pcsinfo.is_horizon_edge_duplicated = false;
            pcsinfo.is_entire_world = false;
            if (PeMacros.PE_EQ(stdp1, stdp2) &&
                 PeMacros.PE_EQ(Math.Abs(stdp1), Math.PI / 2.0))
            {
                /* In this special case, stdp1 = stdp2 = +/-90 degrees
                * and we are looking at a polar stereographic projection */
                pcsinfo.is_horizon_convex_hull = true;
                // The pole named by stdp1's sign gets location 2 and geometry 1; the other pole
                // gets 0 and 0.
                if (stdp1 > 0.0)
                {
                    pcsinfo.north_pole_location = 2;
                    pcsinfo.north_pole_geometry = 1;
                    pcsinfo.south_pole_location = 0;
                    pcsinfo.south_pole_geometry = 0;
                }
                else
                {
                    pcsinfo.north_pole_location = 0;
                    pcsinfo.north_pole_geometry = 0;
                    pcsinfo.south_pole_location = 2;
                    pcsinfo.south_pole_geometry = 1;
                }

            }
            else if (PeMacros.PE_EQ(stdp1, -stdp2))
            {
                /* This special case matches the Mercator projection. */
                pcsinfo.north_pole_location = 0;
                pcsinfo.north_pole_geometry = 0;
                pcsinfo.south_pole_location = 0;
                pcsinfo.south_pole_geometry = 0;
                pcsinfo.is_horizon_convex_hull = true;
            }
            else if (PeMacros.PE_EQ(Math.Abs(stdp1), Math.PI / 2.0)
                    || PeMacros.PE_EQ(Math.Abs(stdp2), Math.PI / 2.0))
            {
                return -1;
            }
            else
            {
                double ratio;
                double fortpi = Math.PI / 4.0;
                int i_origin_lat;

                /* Latitude sign agrees with larger of stdp1 or stdp2 */
                if (Math.Abs(stdp1) > Math.Abs(stdp2))
                    i_origin_lat = PeMacros.PE_SGN(1, stdp1);
                else
                    i_origin_lat = PeMacros.PE_SGN(1, stdp2);

                // The pole on the side of the larger-magnitude parallel gets location 1 and
                // geometry 1, and the other pole gets 0 and 0. A zero parallel counts as positive.
                if (i_origin_lat == 1)
                {
                    pcsinfo.north_pole_location = 1;
                    pcsinfo.north_pole_geometry = 1;
                    pcsinfo.south_pole_location = 0;
                    pcsinfo.south_pole_geometry = 0;
                }
                else
                {
                    pcsinfo.north_pole_location = 0;
                    pcsinfo.north_pole_geometry = 0;
                    pcsinfo.south_pole_location = 1;
                    pcsinfo.south_pole_geometry = 1;
                }

                if (PeMacros.PE_EQ(stdp1, stdp2))
                {
                    // Equal parallels use sin(stdp1): 20° gives 0.342, which marks the hull convex
                    // below.
                    ratio = Math.Sin(stdp1);
                }
                else
                {
                    double e2, m1, m2, t1 = 0.0, t2 = 0.0;

                    e2 = sph[1];
                    if (PeMacros.PE_SPHERE(e2))
                    {
                        // On a sphere, parallels 30° and 60° give t1 = tan 30° ≈ 0.5774 and t2 =
                        // tan 15° ≈ 0.2679. The ratio is then (ln 0.8660 − ln 0.5)/(ln 0.5774 − ln
                        // 0.2679) ≈ 0.5493/0.7677 ≈ 0.716.
                        t1 = Math.Tan(fortpi - (stdp1 / 2.0));
                        t2 = Math.Tan(fortpi - (stdp2 / 2.0));
                        ratio = (Math.Log(Math.Cos(stdp1))
                                 - Math.Log(Math.Cos(stdp2)))
                                / (Math.Log(t1) - Math.Log(t2));
                    }
                    else
                    {
                        // The ellipsoid form replaces each latitude inside t with
                        // PeMath.phi_to_chi, and divides each cosine by PeMath.w, both using e2
                        // from sph[1].
                        t1 = Math.Tan(fortpi - (PeMath.phi_to_chi(e2, stdp1) / 2.0));
                        t2 = Math.Tan(fortpi - (PeMath.phi_to_chi(e2, stdp2) / 2.0));
                        m1 = Math.Cos(stdp1) / PeMath.w(e2, stdp1);
                        m2 = Math.Cos(stdp2) / PeMath.w(e2, stdp2);
                        ratio = (Math.Log(m1) - Math.Log(m2))
                                / (Math.Log(t1) - Math.Log(t2));
                    }
                }
                // Only |ratio| up to 0.5 marks the hull convex, so the 30°/60° sphere example
                // (0.716) gives false. Densification is requested only in this general case.
                pcsinfo.is_horizon_convex_hull = (Math.Abs(ratio) > 0.5) ? false : true;
                pcsinfo.is_densification_needed = true;
            }

            /* fall through for all cases */
            pcsinfo.is_central_meridian_vertical = true;
            // Every path that returns 0 sets the central meridian to parm[2] divided by ang.
            pcsinfo.central_meridian = parm[2] / ang;

            return 0;
        }

        #endregion

        /// <summary>
        /// Registers horizonGCS, horizonPCS, defaults and pcsinfo under code 43020 in one
        /// PeHorzListEntry, with the third and fourth slots null. The entry is created once, when
        /// the type is initialized.
        /// </summary>
        internal static PeHorzListEntry vector = new PeHorzListEntry(43020, new PeHorizonFunction(horizonGCS), new PeHorizonFunction(horizonPCS), null, null, new PePCSDefaultsFunction(defaults), new PePCSInfoFunction(pcsinfo));
    }
}
