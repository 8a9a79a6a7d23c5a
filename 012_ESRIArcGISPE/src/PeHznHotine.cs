/*
 * Builds a horizon polygon and fills projection info for Hotine-type oblique projections.
 * horizonPCS asks either the azimuth or the two-point horizon generator for a horizon, depending
 * on whether parm[15] is zero. It then turns the first horizon returned into one closed, inclusive
 * polygon: a rectangle is densified along its four edges, and any other shape is copied in reverse
 * vertex order. pcsinfo reads the projection code and the GCS horizon of projcs, and from them
 * sets the pole location and geometry, the central meridian and whether that meridian is vertical.
 * Both methods are static and share no state.
 */
namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// The PeHznHotine class defines the projection horizon function for Hotine Oblique Mercator
    /// projections.
    /// </summary>
    internal class PeHznHotine
    {
        /// <summary>
        /// Projection codes compared against projcs.getProjection().getCode() in pcsinfo to choose
        /// how the central meridian and its verticality are worked out.
        /// </summary>
        private const int PRJ_HOTINE_TWO_POINT_NATURAL_ORIGIN = 43025;
        private const int PRJ_TWO_POINT_EQUIDISTANT = 43031;
        private const int PRJ_HOTINE_TWO_POINT_CENTER = 43035;
        private const int PRJ_HOTINE_AZIMUTH_NATURAL_ORIGIN = 43036;
        private const int PRJ_HOTINE_AZIMUTH_CENTER = 43037;
        private const int PRJ_RECTIFIED_SKEW_NATURAL_ORIGIN = 43053;
        private const int PRJ_RECTIFIED_SKEW_CENTER = 43054;

        #region Internal static functions

        ///<summary>The horizonPCS function generates the PCS space horizon for Hotine Oblique Mercator projections.
        ///</summary>

        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            // hznh is the result; pcs_hznh is the intermediate horizon, dropped before returning.
            // If the generator returns null, the method returns null as well.
            PeHorizon[] hznh = null;
            PeHorizon[] pcs_hznh = null;
            int i;
            int j, k, num;

            // A zero parm[15] selects the azimuth form of the projection; any nonzero value
            // selects the two-point form.
            if (PeMacros.PE_ZERO(parm[15]))
            {
                pcs_hznh = PeHznHotineAzimuth.horizonGCS(sph, parm);
            }
            else
            {
                pcs_hznh = PeHznHotineTwoPoint.horizonGCS(sph, parm);
            }

            if (pcs_hznh != null)
            {
                // Only element 0 of the generated horizon is read. Its kind decides whether the
                // output is built from two corners or from the source vertices.
                if (pcs_hznh[0].kind == (int)PeDefs.PE_HORIZON_RECT)
                {
                    // Row 0 of a rectangle horizon is the minimum corner and row 1 the maximum,
                    // stored as (lon, lat).
                    double lon_min = pcs_hznh[0].coord[0, 0];
                    double lat_min = pcs_hznh[0].coord[0, 1];
                    double lon_max = pcs_hznh[0].coord[1, 0];
                    double lat_max = pcs_hznh[0].coord[1, 1];
                    double incr = .25;
                    // The size is fixed by a quarter-degree step over edges of 178 and 358
                    // degrees, not by the actual corner values. (178 + 358) * 2 / 0.25 = 4288,
                    // plus one closing vertex gives 4289.
                    num = (int)((178.0 + 358.0) * 2 / incr + 0.5) + 1;
                    double incr_rad;
                    double cood;
                    // Vertices advance in radians, so the rectangle corners are treated as radians
                    // too.
                    incr_rad = PeDefs.PE_PI180 * incr;
                    hznh = new PeHorizon[1];
                    if (hznh != null)
                    {
                        hznh[0] = new PeHorizon();
                        hznh[0].nump = 1;
                        hznh[0].kind = (int)PeDefs.PE_HORIZON_POLY;
                        hznh[0].inclusive = 1;
                        hznh[0].replicate = 0;
                        hznh[0].size = num;
                        hznh[0].coord = new double[hznh[0].size, 2];
                        if (hznh[0].coord != null)
                        {
                            // Left edge: 712 points going up from lat_min, i = 0..711. The
                            // explicit corner written after the loop makes 713.
                            k = (int)(178.0 / incr + 0.5);
                            i = 0; j = 0;
                            while (i < k)
                            {
                                cood = lat_min + i * incr_rad;
                                hznh[0].coord[j, 0] = lon_min;
                                hznh[0].coord[j, 1] = cood;
                                i++; j++;
                            }
                            // Each edge ends with its exact corner value instead of the last
                            // stepped value, so corners match the rectangle even if the steps do
                            // not land on them.
                            hznh[0].coord[j, 0] = lon_min;
                            hznh[0].coord[j, 1] = lat_max;
                            // Top edge: i starts at 1 because the corner was just written, giving
                            // 1431 stepped points plus the corner, 2145 in total so far. The right
                            // and bottom edges follow the same pattern, reaching 2857 and then
                            // 4289.
                            k = (int)(358 / incr + 0.5);
                            i = 1; j++;
                            while (i < k)
                            {
                                cood = lon_min + i * incr_rad;
                                hznh[0].coord[j, 0] = cood;
                                hznh[0].coord[j, 1] = lat_max;
                                i++; j++;
                            }
                            hznh[0].coord[j, 0] = lon_max;
                            hznh[0].coord[j, 1] = lat_max;
                            k = (int)(178.0 / incr + 0.5);
                            i = 1; j++;
                            while (i < k)
                            {
                                cood = lat_max - i * incr_rad;
                                hznh[0].coord[j, 0] = lon_max;
                                hznh[0].coord[j, 1] = cood;
                                i++; j++;
                            }
                            hznh[0].coord[j, 0] = lon_max;
                            hznh[0].coord[j, 1] = lat_min;
                            k = (int)(358 / incr + 0.5);
                            i = 1; j++;
                            while (i < k)
                            {
                                cood = lon_max - i * incr_rad;
                                hznh[0].coord[j, 0] = cood;
                                hznh[0].coord[j, 1] = lat_min;
                                i++; j++;
                            }
                            // Closes the ring by repeating (lon_min, lat_min). This is index 4288,
                            // the last slot of the array.
                            hznh[0].coord[j, 0] = lon_min;
                            hznh[0].coord[j, 1] = lat_min;
                        }
                    }
                }
                else
                {
                    // For a non-rectangle horizon the array is sized to the source, but size is
                    // reduced below once pole vertices have been skipped.
                    num = pcs_hznh[0].size;
                    hznh = new PeHorizon[1];
                    if (hznh != null)
                    {
                        hznh[0] = new PeHorizon();
                        hznh[0].nump = 1;
                        hznh[0].kind = (int)PeDefs.PE_HORIZON_POLY;
                        hznh[0].inclusive = 1;
                        hznh[0].replicate = 0;
                        hznh[0].size = num;
                        hznh[0].coord = new double[hznh[0].size, 2];
                        if (hznh[0].coord != null)
                        {
                            // Copies source vertices from index num-1 down to index 1. Source
                            // vertex 0 is never copied, and the ring is closed with the first
                            // copied vertex instead. For example, with num = 5, source 4,3,2,1 go
                            // to slots 0..3 and slot 4 repeats slot 0.
                            j = num - 1;
                            k = 0;
                            while (j > 0)
                            {
                                hznh[0].coord[k, 0] = pcs_hznh[0].coord[j, 0];
                                hznh[0].coord[k, 1] = pcs_hznh[0].coord[j, 1];
                                j--;
                                // When a copied vertex lies on a pole and the next source vertex
                                // has the same latitude, j is decremented again to skip that
                                // duplicate, so a pole edge of two vertices keeps only the first.
                                if (PeMacros.PE_EQ(PeMacros.PE_ABS(hznh[0].coord[k, 1]), PeDefs.PE_PI / 2.0) && PeMacros.PE_EQ(hznh[0].coord[k, 1], pcs_hznh[0].coord[j, 1]))
                                    j--;
                                k++;
                            }
                            // k is the number of vertices copied, so slot k exists only because
                            // the skip step made k at most num-1.
                            hznh[0].coord[k, 0] = hznh[0].coord[0, 0];
                            hznh[0].coord[k, 1] = hznh[0].coord[0, 1];
                            // size counts the closing vertex, so it is smaller than num by the
                            // number of pole vertices skipped.
                            hznh[0].size = k + 1;
                        }
                    }
                }
                // The intermediate horizon is released here; only the new polygon is returned.
                pcs_hznh[0].coord = null;
                pcs_hznh = null;
            }
            return hznh;
        }

        ///<summary>The pcsinfo function generates Hotine Oblique Mercator projection information.
        ///</summary>
        internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs,
                double[] sph, double ang, double[] parm)
        {
            int prj_code;
            bool vertex_north_pole = false, vertex_south_pole = false;
            PeHorizon[] gcs_hrzn = null;
            double lat;
            int i;

            // Fails with -1 before any pcsinfo field is set when projcs produces no GCS horizon.
            prj_code = projcs.getProjection().getCode();
            gcs_hrzn = projcs.horizonGcsGenerate();

            if (gcs_hrzn == null)
                return -1;

            // Scans every vertex of the first horizon and stops early once both poles are found.
            for (i = 0; i < gcs_hrzn[0].size; i++)
            {
                // Multiplying by ang brings the latitude into the units of PE_PI / 2, so a vertex
                // counts as on a pole when it equals ±PE_PI/2 after scaling.
                lat = gcs_hrzn[0].coord[i, 1] * ang;
                if (PeMacros.PE_EQ(lat, PeDefs.PE_PI / 2.0))
                    vertex_north_pole = true;
                else if (PeMacros.PE_EQ(lat, -PeDefs.PE_PI / 2.0))
                    vertex_south_pole = true;
                if (vertex_north_pole && vertex_south_pole)
                    break;
            }

            // A pole is inside when having a vertex on it matches the inclusive flag. With
            // inclusive = 1 and no vertex at the north pole, 0 != 1 gives OUTSIDE_PCS. With
            // inclusive = 0 and no such vertex, 0 == 0 gives INSIDE_PCS as a POINT.
            if ((vertex_north_pole ? 1 : 0) != gcs_hrzn[0].inclusive)
            {
                pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
            }
            else
            {
                pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
            }
            // Same rule as the north pole, applied to the south-pole flag.
            if ((vertex_south_pole ? 1 : 0) != gcs_hrzn[0].inclusive)
            {
                pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
            }
            else
            {
                pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
            }

            gcs_hrzn = null;

            switch (prj_code)
            {
                case PRJ_HOTINE_TWO_POINT_NATURAL_ORIGIN:
                case PRJ_HOTINE_TWO_POINT_CENTER:
                case PRJ_HOTINE_AZIMUTH_NATURAL_ORIGIN:
                case PRJ_HOTINE_AZIMUTH_CENTER:
                case PRJ_RECTIFIED_SKEW_NATURAL_ORIGIN:
                case PRJ_RECTIFIED_SKEW_CENTER:
                    PeConstants constants;
                    // Hotine and rectified skew codes take the central meridian from element 2 of
                    // the computed constants. The two-point codes use the two-point constants and
                    // the rest use the azimuth constants.
                    if (prj_code == PRJ_HOTINE_TWO_POINT_NATURAL_ORIGIN || prj_code == PRJ_HOTINE_TWO_POINT_CENTER)
                        constants = PePrjHotineTwoPoint.constants(sph, parm);
                    else
                        constants = PePrjHotineAzimuth.constants(sph, parm);
                    if (constants != null)
                    {
                        double[] dpnt = constants.dvals;
                        // Dividing by ang converts back from the scaled units to those of the
                        // caller. The constants are then released with Delete.
                        pcsinfo.central_meridian = dpnt[2] / ang;
                        constants.Delete();
                    };
                    break;
                case PRJ_TWO_POINT_EQUIDISTANT:
                    PeDouble lat_X = new PeDouble();
                    PeDouble lon_X = new PeDouble();
                    PeDouble dist_X = new PeDouble();
                    PeDouble az_R = new PeDouble();
                    double lon_center;
                    double a, lon_0, lat_0, lat_1, lon_1, dist;
                    // Two-point equidistant uses a sphere of radius sph[0] (eccentricity argument
                    // 0.0), with the points (parm[8], parm[3]) and (parm[9], parm[4]).
                    a = sph[0];
                    lon_0 = parm[8];
                    lat_0 = parm[3];
                    lon_1 = parm[9];
                    lat_1 = parm[4];
                    PeLineType.geodesic_distance(a, 0.0, lon_0, lat_0, lon_1, lat_1, dist_X, az_R, null);
                    dist = dist_X.val / a;
                    // A separation of PE_PI radians means the points are antipodal. The method
                    // then returns -1, after the pole fields have already been set.
                    if (PeMacros.PE_EQ(dist, PeDefs.PE_PI))
                        return -1;
                    // Coincident points have no midpoint direction, so the first point's longitude
                    // is used.
                    if (PeMacros.PE_ZERO(dist_X.val))
                    {
                        lon_center = lon_0;
                    }
                    else
                    {
                        // The midpoint is found by walking half the geodesic distance from the
                        // first point along the azimuth az_R.
                        dist_X.val /= 2;
                        PeLineType.geodesic_coordinate(a, 0.0, lon_0, lat_0, dist_X.val, az_R.val, lon_X, lat_X);
                        // When the points share a latitude, are PE_PI apart in longitude and the
                        // midpoint lands on a pole, the midpoint longitude is undefined. A
                        // meridian 90 degrees east of one point is chosen instead: lon_1 for a
                        // north-pole midpoint, lon_0 for a south-pole one.
                        if (PeMacros.PE_EQ(lat_0, lat_1)
                            && PeMacros.PE_EQ(PeMacros.PE_ABS(PeMath.delta(lon_0 - lon_1)), PeDefs.PE_PI)
                            && PeMacros.PE_EQ(PeMacros.PE_ABS(lat_X.val), PeDefs.PE_PI / 2.0))
                        {
                            if (lat_X.val > 0.0)
                                lon_center = PeMath.delta(lon_1 + PeDefs.PE_PI / 2.0);
                            else
                                lon_center = PeMath.delta(lon_0 + PeDefs.PE_PI / 2.0);
                        }
                        else
                        {
                            lon_center = lon_X.val;
                        }
                    }
                    // Stored in the caller's units, like the Hotine branch.
                    pcsinfo.central_meridian = lon_center / ang;
                    break;
                default:
                    break;
            }

            switch (prj_code)
            {
                case PRJ_HOTINE_AZIMUTH_NATURAL_ORIGIN:
                case PRJ_HOTINE_AZIMUTH_CENTER:
                    double azimuth = PeMath.delta(parm[7]);
                    double offset = parm[11];
                    // Because && binds tighter than ||, the zero-offset condition applies only to
                    // the ±PE_PI/2 azimuth. An azimuth of 0 or ±PE_PI is vertical whatever
                    // parm[11] holds.
                    if (PeMacros.PE_ZERO(azimuth) || PeMacros.PE_EQ(PeMacros.PE_ABS(azimuth), PeDefs.PE_PI) ||
                        PeMacros.PE_EQ(PeMacros.PE_ABS(azimuth), PeDefs.PE_PI / 2.0) && PeMacros.PE_ZERO(offset))
                        pcsinfo.is_central_meridian_vertical = true;
                    else
                        pcsinfo.is_central_meridian_vertical = false;
                    break;
                case PRJ_RECTIFIED_SKEW_NATURAL_ORIGIN:
                case PRJ_RECTIFIED_SKEW_CENTER:
                    double azimuth_2 = PeMath.delta(parm[7]);
                    double offset_2 = parm[11];
                    double azimuth_1 = PeMath.delta(parm[14]);
                    // Both parm[14] and parm[7] must be 0 or ±PE_PI, or both must be ±PE_PI/2 with
                    // parm[11] zero. A mix such as 0 and PE_PI/2 is not vertical.
                    if ((PeMacros.PE_ZERO(azimuth_1) || PeMacros.PE_EQ(PeMacros.PE_ABS(azimuth_1), PeDefs.PE_PI)) &&
                        (PeMacros.PE_ZERO(azimuth_2) || PeMacros.PE_EQ(PeMacros.PE_ABS(azimuth_2), PeDefs.PE_PI)))
                        pcsinfo.is_central_meridian_vertical = true;
                    else if (PeMacros.PE_EQ(PeMacros.PE_ABS(azimuth_1), PeDefs.PE_PI / 2.0) &&
                             PeMacros.PE_EQ(PeMacros.PE_ABS(azimuth_2), PeDefs.PE_PI / 2.0) && PeMacros.PE_ZERO(offset_2))
                        pcsinfo.is_central_meridian_vertical = true;
                    else
                        pcsinfo.is_central_meridian_vertical = false;
                    break;
                case PRJ_HOTINE_TWO_POINT_NATURAL_ORIGIN:
                case PRJ_HOTINE_TWO_POINT_CENTER:
                    // parm[8] and parm[9] are compared as the values named azimuth_21 and
                    // azimuth_22. A difference of 0 or PE_PI, after PeMath.delta, counts as
                    // vertical, as does the case where parm[3] and parm[4] are both zero.
                    double azimuth_21 = PeMath.delta(parm[8]);
                    double lat_2_1 = parm[3];
                    double azimuth_22 = PeMath.delta(parm[9]);
                    double lat_2_2 = parm[4];
                    double delta = PeMacros.PE_ABS(PeMath.delta(azimuth_21 - azimuth_22));
                    if (PeMacros.PE_ZERO(delta) || PeMacros.PE_EQ(delta, PeDefs.PE_PI))
                        pcsinfo.is_central_meridian_vertical = true;
                    else if (PeMacros.PE_ZERO(lat_2_1) && PeMacros.PE_EQ(lat_2_1, lat_2_2))
                        pcsinfo.is_central_meridian_vertical = true;
                    else
                        pcsinfo.is_central_meridian_vertical = false;
                    break;
                default:
                    break;
            }

            // Reached for every projection code, including those matched by neither switch. Those
            // codes keep only the pole fields set above.
            return 0;
        }

        #endregion
    }
}
