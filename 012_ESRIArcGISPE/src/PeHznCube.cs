/*
 * Builds horizon outlines for a cube-faced world layout picked by an integer case code read from
 * parm[15]. horizonGCS and horizonGCSraster build shapes in angle space from multiples of π,
 * rotated by the central longitude in parm[2]. horizonPCS and horizonPCSraster build shapes in the
 * projected plane, scaled by sph[0]. Every builder rounds and clamps the code the same way, splits
 * normal codes into id = code / 4 and row = code % 4, and handles 901 and 902 apart in the vector
 * builders only. defaults fills the parm slots these builders read, pcsinfo reports fixed layout
 * flags, and vector bundles all six methods into one PeHorzListEntry.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// Has only static members and keeps no state between calls; each builder allocates and returns
    /// a fresh PeHorizon array, or null.
    /// </summary>
    internal class PeHznCube
    {
        /// <summary>
        /// Added before truncating the case code, so a value a hair below an integer still selects
        /// that integer: 4.9995 becomes (int)5.0005 = 5, while 4.998 becomes (int)4.999 = 4.
        /// </summary>
        private const double ROUND_TO_INT = 0.001;
        /// <summary>
        /// Offset of 2e-7 that moves vertices just off exact multiples of π/2, so runs that start
        /// and end at the same longitude stay 2·ENTRY_FUZZ apart; it also widens the 901/902 box
        /// slightly past ±2π.
        /// </summary>
        private const double ENTRY_FUZZ = 2e-07;

        /// <summary>
        /// Returns the angle-space horizon set for the code in parm[15], with segments rotated by
        /// parm[2]; sph is not read. A 901/902 code gives 5 entries, the ten single-polygon codes
        /// give 11, and codes 2, 3, 7, 8, 12 and 13 give 12. Each entry's nump equals the length of
        /// the returned array, and null comes back if a coord array is missing.
        /// </summary>
        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;

            double lon0 = parm[2];
            // The code arrives as a double and is turned into case_num below; parm[2] is the
            // central longitude.
            double code = parm[15];

            // Quarter, half, three-half and full turns written as literals; three_half_pi is 3π/2.
            double half_pi = 1.5707963267948966;
            double quart_pi = 0.7853981633974483;
            double three_half_pi = 4.71238898038469;
            double two_pi = 6.283185307179586;
            // pi_out is π + 1e-7 and pi_in is π - 2e-7; the two-polygon cases end runs on them
            // instead of ±π, so a run stops just short of, or just past, that offset.
            double pi_out = 3.141592753589793;
            double pi_in = 3.141592453589793;

            double n_lat;
            double s_lat;
            double ne_lat;
            double se_lat;
            double m_lon;
            double m_lon_min;
            double m_lon_max;
            double part_lon;
            double mid_lon;

            // Longitude offsets for each run of polygon vertices, later added to a reference
            // longitude; the matching _cnt says how many leading entries are used. Sizes 4 and 5
            // equal the largest count any case assigns to each array.
            double[] top_nl = new double[4];
            double[] top_ls = new double[5];
            double[] top_ne = new double[4];
            double[] top_e = new double[4];
            double[] top_rs = new double[5];
            double[] top_se = new double[4];
            double[] bot_ln = new double[4];
            double[] bot_nw = new double[4];

            int num;

            int idx;
            int id;
            int row;

            int top_nl_cnt = 0;
            int top_ls_cnt = 0;
            int top_ne_cnt = 0;
            int top_e_cnt = 0;
            int top_rs_cnt = 0;
            int top_se_cnt = 0;
            int bot_ln_cnt = 0;
            int bot_nw_cnt = 0;
            // Becomes the replicate value of the main polygon(s): 0..3 in the single-polygon
            // branch and 1..3 in the two-polygon branch.
            int nrml_top_cnt = 0;

            int case_num;

            double dx;
            double delta_lon;

            bool has_west;
            bool has_east;

            case_num = (int)(code + ROUND_TO_INT);
            // Negatives become 0, 0..15 pass through, 901 and 902 pass through, and every other
            // value from 16 up becomes 15; so a code of 900 selects case 15 and -3 selects case 0.
            case_num = case_num < 0 ? 0 : case_num < 16 ? case_num : case_num == 901 || case_num == 902 ? case_num : 15;

            //
            // If 901 or 902 code were passed, process exceptional cube separately.
            //

            if (case_num == 901 || case_num == 902)
            {
                // 901 covers latitudes 0..π/2 and 902 covers -π/2..0; only the latitude range
                // differs between the two.
                if (case_num == 901)
                {
                    n_lat = half_pi;
                    s_lat = 0.0;
                }
                else
                {
                    n_lat = 0.0;
                    s_lat = -half_pi;
                }

                // Entry 0 is a kind-0 entry holding two corner points, and entries 1..4 are
                // meridian segments across the same hemisphere.
                horizon = new PeHorizon[5];
                if (horizon != null)
                {
                    horizon[0] = new PeHorizon();
                    horizon[0].nump = 5;
                    horizon[0].kind = 0;
                    horizon[0].inclusive = 1;
                    horizon[0].replicate = 0;
                    horizon[0].size = 2;
                    horizon[0].coord = new double[horizon[0].size, 2];
                    if (horizon[0].coord != null)
                    {
                        // Longitude limits sit ENTRY_FUZZ beyond two full turns on each side, so
                        // the box spans 4π + 4e-7 of longitude.
                        horizon[0].coord[0, 0] = -two_pi - ENTRY_FUZZ;
                        horizon[0].coord[0, 1] = s_lat;
                        horizon[0].coord[1, 0] = two_pi + ENTRY_FUZZ;
                        horizon[0].coord[1, 1] = n_lat;
                    }
                    else
                        horizon = null;
                }

                if (horizon != null)
                {
                    // Four meridian segments at lon0 - π/2, lon0, lon0 + π/2 and lon0 + π, each
                    // sum passed through PeMath.delta, each spanning the whole hemisphere.
                    // replicate is 3 only when part_lon is exactly 0.0, 2 when it is positive and
                    // 1 when negative.
                    for (int i = 1; i < 5; i++)
                    {
                        horizon[i] = new PeHorizon();
                        horizon[i].nump = 5;
                        horizon[i].kind = 2;
                        horizon[i].inclusive = 1;
                        horizon[i].size = 2;
                        horizon[i].coord = new double[horizon[i].size, 2];
                        if (horizon[i].coord != null)
                        {
                            part_lon = PeMath.delta(lon0 + (i - 2) * half_pi);
                            horizon[i].coord[0, 0] = part_lon;
                            horizon[i].coord[0, 1] = s_lat;
                            horizon[i].coord[1, 0] = part_lon;
                            horizon[i].coord[1, 1] = n_lat;
                            horizon[i].replicate = (part_lon == 0.0) ? 3 : (part_lon > 0.0) ? 2 : 1;
                        }
                    }
                }
                // Early return: lon0 is used here without the PeMath.delta wrap applied below;
                // only each segment longitude goes through PeMath.delta.
                return horizon;
            }

            // Codes 0..15 split into id (0..3) and row (0..3); code 9 gives id 2 and row 1. id
            // chooses the upper runs of the polygon and row the lower runs.
            id = case_num / 4;
            row = case_num % 4;

            /* define key latitudes and longitudes */
            n_lat = 0.7853983633974483;
            // n_lat and s_lat lie 2e-7 outside ±π/4 while ne_lat and se_lat lie 2e-7 inside, so
            // runs walking out along one and back along the other enclose only thin slivers along
            // those latitudes.
            ne_lat = 0.7853979633974483;
            se_lat = -0.7853979633974483;
            s_lat = -0.7853983633974483;

            lon0 = PeMath.delta(lon0);				/* adjust central longitude to primary meridian */

            m_lon = PeMath.delta(lon0 + Math.PI);		/* calculate reference point along antimeridian */

            // These six codes are left to the two-polygon branch; the other ten build a single
            // polygon here.
            if (case_num != 2 && case_num != 3 && case_num != 7 &&
                case_num != 8 && case_num != 12 && case_num != 13)
            {
                // Every id gives 9 upper offsets in total (4+5+0, 3+4+2, 2+4+3, 0+5+4): top_nl
                // walks west just inside π/4, top_ls walks back east just outside it, and top_ne
                // walks west again just inside. ±ENTRY_FUZZ marks where the upper path starts and
                // ends around the reference longitude.
                switch (id)
                {
                    case 0:
                        top_nl_cnt = 4;
                        top_ls_cnt = 5;
                        top_ne_cnt = 0;
                        top_nl[0] = -ENTRY_FUZZ;
                        top_nl[1] = -half_pi;
                        top_nl[2] = -Math.PI;
                        top_nl[3] = -three_half_pi;
                        top_ls[0] = -three_half_pi;
                        top_ls[1] = -Math.PI;
                        top_ls[2] = -half_pi;
                        top_ls[3] = 0.0;
                        top_ls[4] = ENTRY_FUZZ;
                        break;

                    case 1:
                        top_nl_cnt = 3;
                        top_ls_cnt = 4;
                        top_ne_cnt = 2;
                        top_nl[0] = -ENTRY_FUZZ;
                        top_nl[1] = -half_pi;
                        top_nl[2] = -Math.PI;
                        top_ls[0] = -Math.PI;
                        top_ls[1] = -half_pi;
                        top_ls[2] = 0.0;
                        top_ls[3] = half_pi;
                        top_ne[0] = half_pi;
                        top_ne[1] = ENTRY_FUZZ;
                        break;

                    case 2:
                        top_nl_cnt = 2;
                        top_ls_cnt = 4;
                        top_ne_cnt = 3;
                        top_nl[0] = -ENTRY_FUZZ;
                        top_nl[1] = -half_pi;
                        top_ls[0] = -half_pi;
                        top_ls[1] = 0.0;
                        top_ls[2] = half_pi;
                        top_ls[3] = Math.PI;
                        top_ne[0] = Math.PI;
                        top_ne[1] = half_pi;
                        top_ne[2] = ENTRY_FUZZ;
                        break;

                    case 3:
                        // id 3 has no top_nl run, so the eastward top_ls run itself starts at
                        // -ENTRY_FUZZ and top_ne brings the path back west to +ENTRY_FUZZ.
                        top_nl_cnt = 0;
                        top_ls_cnt = 5;
                        top_ne_cnt = 4;
                        top_ls[0] = -ENTRY_FUZZ;
                        top_ls[1] = 0.0;
                        top_ls[2] = half_pi;
                        top_ls[3] = Math.PI;
                        top_ls[4] = three_half_pi;
                        top_ne[0] = three_half_pi;
                        top_ne[1] = Math.PI;
                        top_ne[2] = half_pi;
                        top_ne[3] = ENTRY_FUZZ;
                        break;
                }

                // Every row gives 9 lower offsets (0+5+4, 2+4+3, 3+4+2, 4+5+0): top_e walks east
                // just inside -π/4, top_rs walks west just outside it, and top_se walks east again
                // just inside. With the 9 upper offsets the polygon always holds 18 vertices plus
                // the closing one.
                switch (row)
                {
                    case 0:
                        top_e_cnt = 0;
                        top_rs_cnt = 5;
                        top_se_cnt = 4;
                        top_rs[0] = ENTRY_FUZZ;
                        top_rs[1] = 0.0;
                        top_rs[2] = -half_pi;
                        top_rs[3] = -Math.PI;
                        top_rs[4] = -three_half_pi;
                        top_se[0] = -three_half_pi;
                        top_se[1] = -Math.PI;
                        top_se[2] = -half_pi;
                        top_se[3] = -ENTRY_FUZZ;
                        break;

                    case 1:
                        top_e_cnt = 2;
                        top_rs_cnt = 4;
                        top_se_cnt = 3;
                        top_e[0] = ENTRY_FUZZ;
                        top_e[1] = half_pi;
                        top_rs[0] = half_pi;
                        top_rs[1] = 0.0;
                        top_rs[2] = -half_pi;
                        top_rs[3] = -Math.PI;
                        top_se[0] = -Math.PI;
                        top_se[1] = -half_pi;
                        top_se[2] = -ENTRY_FUZZ;
                        break;

                    case 2:
                        top_e_cnt = 3;
                        top_rs_cnt = 4;
                        top_se_cnt = 2;
                        top_e[0] = ENTRY_FUZZ;
                        top_e[1] = half_pi;
                        top_e[2] = Math.PI;
                        top_rs[0] = Math.PI;
                        top_rs[1] = half_pi;
                        top_rs[2] = 0.0;
                        top_rs[3] = -half_pi;
                        top_se[0] = -half_pi;
                        top_se[1] = -ENTRY_FUZZ;
                        break;

                    case 3:
                        top_e_cnt = 4;
                        top_rs_cnt = 5;
                        top_se_cnt = 0;
                        top_e[0] = ENTRY_FUZZ;
                        top_e[1] = half_pi;
                        top_e[2] = Math.PI;
                        top_e[3] = three_half_pi;
                        top_rs[0] = three_half_pi;
                        top_rs[1] = Math.PI;
                        top_rs[2] = half_pi;
                        top_rs[3] = 0.0;
                        top_rs[4] = -ENTRY_FUZZ;
                        break;
                }

                // dx is the span of the longer of top_ne and top_e, plus ENTRY_FUZZ to cancel the
                // fuzz at its end; only case 0 has both empty and gets 0. Case 5 (a tie at 2) uses
                // top_e: π/2 - ENTRY_FUZZ + ENTRY_FUZZ = π/2; case 9 uses top_ne: π - ENTRY_FUZZ +
                // ENTRY_FUZZ = π.
                if (top_ne_cnt == 0 && top_e_cnt == 0)		/* calculate center reference */
                    dx = 0.0;
                else if (top_ne_cnt > top_e_cnt)
                {
                    dx = top_ne[0] - top_ne[top_ne_cnt - 1] + ENTRY_FUZZ;
                }
                else
                {
                    dx = top_e[top_e_cnt - 1] - top_e[0] + ENTRY_FUZZ;
                }

                // Same measure for top_nl against top_se; only case 15 leaves both empty. For case
                // 0 top_se takes the tie of 4 and gives -ENTRY_FUZZ - (-3π/2) + ENTRY_FUZZ = 3π/2.
                if (top_nl_cnt == 0 && top_se_cnt == 0)
                    delta_lon = 0.0;
                else if (top_nl_cnt > top_se_cnt)
                    delta_lon = top_nl[0] - top_nl[top_nl_cnt - 1] + ENTRY_FUZZ;
                else
                {
                    delta_lon = top_se[top_se_cnt - 1] - top_se[0] + ENTRY_FUZZ;
                }

                // m_lon_min is the mean of the two spans and m_lon_max shifts m_lon by dx -
                // m_lon_min; case 0 gives m_lon_min = (3π/2 + 0) / 2 = 3π/4 and m_lon_max = m_lon
                // - 3π/4.
                m_lon_min = (delta_lon + dx) / 2.0;
                m_lon_max = m_lon + dx - m_lon_min;

                // When m_lon_max drops below m_lon_min - 2π, m_lon is lifted by a full turn; for
                // case 0 this fires when m_lon < -π/2. The lifted m_lon is also the base added to
                // every polygon vertex below.
                if (m_lon_max < (-two_pi + m_lon_min))
                    m_lon += two_pi;

                // Recomputed so the east and west tests see the lifted m_lon.
                m_lon_max = m_lon + dx - m_lon_min;
                has_west = false;
                has_east = false;

                // Reduces to m_lon_max + m_lon_min > 0, and the next test reduces to m_lon_max <
                // m_lon_min. Case 0 with m_lon = π/2: m_lon_max = -π/4, so -π/4 + 3π/4 > 0 sets
                // has_west and -π/4 < 3π/4 sets has_east.
                if (m_lon_max - two_pi + m_lon_min > -two_pi)
                    has_west = true;

                if (m_lon_max + two_pi - m_lon_min < two_pi)
                    has_east = true;

                // 3 when both flags hold, 2 for west only, 1 for east only, 0 for neither; the
                // case 0 example with m_lon = π/2 yields 3.
                nrml_top_cnt = has_west && has_east ? 3 : has_west ? 2 : has_east ? 1 : 0;
                // Eleven entries: the polygon at index 0, eight meridian segments at 1..8 and two
                // latitude segments at 9..10.
                horizon = new PeHorizon[11];
                if (horizon != null)
                {
                    horizon[0] = new PeHorizon();
                    horizon[0].nump = 11;
                    horizon[0].kind = 1;
                    // The polygon is marked inclusive 0, while every segment this method builds is
                    // inclusive 1.
                    horizon[0].inclusive = 0;
                    horizon[0].replicate = nrml_top_cnt;
                    // The runs here always sum to 18 (9 from id, 9 from row); the extra slot holds
                    // a repeat of the first vertex, and a run with count 0 adds nothing.
                    horizon[0].size = top_nl_cnt + top_ls_cnt + top_ne_cnt + top_e_cnt +
                        top_rs_cnt + top_se_cnt + 1;
                    horizon[0].coord = new double[horizon[0].size, 2];
                    if (horizon[0].coord != null)
                    {
                        // idx is shared by all six loops, so each run continues where the last
                        // stopped; the run order nl, ls, ne, e, rs, se sets the path of the
                        // outline, so reordering the loops changes the shape and not only its
                        // start.
                        idx = 0;
                        for (num = 0; num < top_nl_cnt; num++)
                        {
                            // Offsets are added to m_lon with no wrap, so vertex longitudes can
                            // leave ±π; m_lon = π/2 plus a top_ls offset of 3π/2 gives 2π.
                            horizon[0].coord[idx, 0] = top_nl[num] + m_lon;
                            horizon[0].coord[idx, 1] = ne_lat;
                            idx++;
                        }

                        for (num = 0; num < top_ls_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_ls[num] + m_lon;
                            horizon[0].coord[idx, 1] = n_lat;
                            idx++;
                        }

                        for (num = 0; num < top_ne_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_ne[num] + m_lon;
                            horizon[0].coord[idx, 1] = ne_lat;
                            idx++;
                        }

                        for (num = 0; num < top_e_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_e[num] + m_lon;
                            horizon[0].coord[idx, 1] = se_lat;
                            idx++;
                        }

                        for (num = 0; num < top_rs_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_rs[num] + m_lon;
                            horizon[0].coord[idx, 1] = s_lat;
                            idx++;
                        }

                        for (num = 0; num < top_se_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_se[num] + m_lon;
                            horizon[0].coord[idx, 1] = se_lat;
                            idx++;
                        }

                        // Closing vertex repeats vertex 0, which is what the +1 in size reserves
                        // room for.
                        horizon[0].coord[idx, 0] = horizon[0].coord[0, 0];
                        horizon[0].coord[idx, 1] = horizon[0].coord[0, 1];
                    }
                    else
                        horizon = null;
                }

                if (horizon != null)
                {
                    // i = 1..4 span latitudes π/4..π/2 and i = 5..8 span -π/2..-π/4, each placed
                    // at lon0 plus 0, π/2, π or 3π/2 via (i - 1) % 4 and passed through
                    // PeMath.delta. n_lat and s_lat are reused as segment ends, so their fuzzed
                    // polygon values are gone after this loop.
                    for (int i = 1; i < 9; i++)
                    {
                        horizon[i] = new PeHorizon();
                        horizon[i].nump = 11;
                        horizon[i].kind = 2;
                        horizon[i].inclusive = 1;
                        horizon[i].size = 2;
                        horizon[i].coord = new double[horizon[i].size, 2];

                        n_lat = (i < 5) ? half_pi : -quart_pi;
                        s_lat = (i < 5) ? quart_pi : -half_pi;
                        if (horizon[i].coord != null)
                        {
                            part_lon = PeMath.delta(lon0 + ((i - 1) % 4) * half_pi);
                            horizon[i].coord[0, 0] = part_lon;
                            horizon[i].coord[0, 1] = s_lat;
                            horizon[i].coord[1, 0] = part_lon;
                            horizon[i].coord[1, 1] = n_lat;
                            // Exact comparison with 0.0, no tolerance: 3 on longitude 0, 2 east of
                            // it, 1 west of it.
                            horizon[i].replicate = (part_lon == 0.0) ? 3 : (part_lon > 0.0) ? 2 : 1;
                        }
                    }
                    // Two latitude segments, each a quarter turn wide: i = 9 starts at lon0 + (row
                    // - 2)·π/2 and i = 10 at lon0 + (id - 2)·π/2. idx, dx, delta_lon and mid_lon
                    // are reused as scratch here.
                    for (int i = 9; i < 11; i++)
                    {
                        idx = (i < 10) ? row : id;
                        dx = PeMath.delta(lon0 + (idx - 2) * half_pi);
                        // delta_lon is the east end π/2 further on and mid_lon works out to dx +
                        // π/4; a start of -π gives ends -π and -π/2 with midpoint -3π/4.
                        delta_lon = dx + half_pi;
                        mid_lon = (dx + delta_lon) / 2.0;

                        // When the midpoint lies beyond ±π, both ends are moved by the same
                        // PE_SGN(two_pi, mid_lon) amount, so the segment keeps its π/2 width.
                        if (PeMacros.PE_ABS(mid_lon) > Math.PI)
                        {
                            mid_lon = PeMacros.PE_SGN(two_pi, mid_lon);
                            dx -= mid_lon;
                            delta_lon -= mid_lon;
                        }

                        horizon[i] = new PeHorizon();
                        horizon[i].nump = 11;
                        horizon[i].kind = 2;
                        horizon[i].inclusive = 1;
                        horizon[i].size = 2;
                        horizon[i].coord = new double[horizon[i].size, 2];
                        if (horizon[i].coord != null)
                        {
                            horizon[i].coord[0, 0] = dx;
                            // The sign argument 2i - 19 is -1 for i = 9 and +1 for i = 10, so the
                            // row segment and the id segment get π/4 with opposite signs, and both
                            // ends of one segment share that latitude.
                            horizon[i].coord[0, 1] = quart_pi * PeMacros.PE_SGN(1, i * 2 - 19);
                            horizon[i].coord[1, 0] = delta_lon;
                            horizon[i].coord[1, 1] = quart_pi * PeMacros.PE_SGN(1, i * 2 - 19);
                            // Midpoint is taken again because the wrap above may have moved both
                            // ends.
                            mid_lon = (dx + delta_lon) / 2.0;
                            // 3 when the midpoint is within π/4 of 0 (inclusive), otherwise 2 east
                            // and 1 west; a segment from 0 to π/2 has midpoint π/4 and gets 3.
                            horizon[i].replicate = PeMacros.PE_ABS(mid_lon) <= quart_pi ?
                                3 : (mid_lon > 0.0) ? 2 : 1;
                        }
                    }
                }
            }
            else
            {
                // Every case here assigns 20 offsets in all, split between the first polygon (nl +
                // ls + ne + e) and the second (rs + se + ln + nw): case 2 gives 8 and 12, case 3
                // gives 10 and 10, case 7 gives 12 and 8.
                switch (case_num)
                {
                    case 2:
                        top_nl_cnt = 2;
                        top_ls_cnt = 0;
                        top_ne_cnt = 3;
                        top_e_cnt = 3;
                        top_rs_cnt = 2;
                        top_se_cnt = 2;
                        bot_ln_cnt = 4;
                        bot_nw_cnt = 4;
                        // Adjacent vertices -pi_out then -pi_in form a 3e-7 step across the offset
                        // -π, and a run ending on -pi_out pairs with the next run starting on
                        // pi_out.
                        top_nl[0] = -pi_out;
                        top_nl[1] = -pi_in;
                        top_ne[0] = -pi_in;
                        top_ne[1] = -half_pi;
                        top_ne[2] = 0.0;
                        top_e[0] = 0.0;
                        top_e[1] = -half_pi;
                        top_e[2] = -pi_out;
                        top_rs[0] = pi_out;
                        top_rs[1] = half_pi;
                        top_se[0] = half_pi;
                        top_se[1] = pi_in;
                        bot_ln[0] = pi_in;
                        bot_ln[1] = half_pi;
                        bot_ln[2] = 0.0;
                        bot_ln[3] = -half_pi;
                        bot_nw[0] = -half_pi;
                        bot_nw[1] = 0.0;
                        bot_nw[2] = half_pi;
                        bot_nw[3] = pi_out;
                        break;

                    case 3:
                        top_nl_cnt = 2;
                        top_ls_cnt = 0;
                        top_ne_cnt = 4;
                        top_e_cnt = 4;
                        top_rs_cnt = 2;
                        top_se_cnt = 0;
                        bot_ln_cnt = 4;
                        bot_nw_cnt = 4;
                        top_nl[0] = -pi_out;
                        top_nl[1] = -pi_in;
                        top_ne[0] = -pi_in;
                        top_ne[1] = -half_pi;
                        top_ne[2] = 0.0;
                        top_ne[3] = half_pi;
                        top_e[0] = half_pi;
                        top_e[1] = 0.0;
                        top_e[2] = -half_pi;
                        top_e[3] = -pi_out;
                        top_rs[0] = pi_out;
                        top_rs[1] = pi_in;
                        bot_ln[0] = pi_in;
                        bot_ln[1] = half_pi;
                        bot_ln[2] = 0.0;
                        bot_ln[3] = -half_pi;
                        bot_nw[0] = -half_pi;
                        bot_nw[1] = 0.0;
                        bot_nw[2] = half_pi;
                        bot_nw[3] = pi_out;
                        break;

                    case 7:
                        top_nl_cnt = 2;
                        top_ls_cnt = 2;
                        top_ne_cnt = 4;
                        top_e_cnt = 4;
                        top_rs_cnt = 2;
                        top_se_cnt = 0;
                        bot_ln_cnt = 3;
                        bot_nw_cnt = 3;
                        top_nl[0] = -pi_out;
                        top_nl[1] = -half_pi;
                        top_ls[0] = -half_pi;
                        top_ls[1] = -pi_in;
                        top_ne[0] = -pi_in;
                        top_ne[1] = -half_pi;
                        top_ne[2] = 0.0;
                        top_ne[3] = half_pi;
                        top_e[0] = half_pi;
                        top_e[1] = 0.0;
                        top_e[2] = -half_pi;
                        top_e[3] = -pi_out;
                        top_rs[0] = pi_out;
                        top_rs[1] = pi_in;
                        bot_ln[0] = pi_in;
                        bot_ln[1] = half_pi;
                        bot_ln[2] = 0.0;
                        bot_nw[0] = 0.0;
                        bot_nw[1] = half_pi;
                        bot_nw[2] = pi_out;
                        break;

                    case 8:
                        top_nl_cnt = 3;
                        top_ls_cnt = 3;
                        top_ne_cnt = 0;
                        top_e_cnt = 2;
                        top_rs_cnt = 4;
                        top_se_cnt = 4;
                        bot_ln_cnt = 2;
                        bot_nw_cnt = 2;
                        top_nl[0] = -pi_out;
                        top_nl[1] = -half_pi;
                        top_nl[2] = 0.0;
                        top_ls[0] = 0.0;
                        top_ls[1] = -half_pi;
                        top_ls[2] = -pi_in;
                        top_e[0] = -pi_in;
                        top_e[1] = -pi_out;
                        top_rs[0] = pi_out;
                        top_rs[1] = half_pi;
                        top_rs[2] = 0.0;
                        top_rs[3] = -half_pi;
                        top_se[0] = -half_pi;
                        top_se[1] = 0.0;
                        top_se[2] = half_pi;
                        top_se[3] = pi_in;
                        bot_ln[0] = pi_in;
                        bot_ln[1] = half_pi;
                        bot_nw[0] = half_pi;
                        bot_nw[1] = pi_out;
                        break;

                    case 12:
                        top_nl_cnt = 4;
                        top_ls_cnt = 4;
                        top_ne_cnt = 0;
                        top_e_cnt = 2;
                        top_rs_cnt = 4;
                        top_se_cnt = 4;
                        bot_ln_cnt = 0;
                        bot_nw_cnt = 2;
                        top_nl[0] = -pi_out;
                        top_nl[1] = -half_pi;
                        top_nl[2] = 0.0;
                        top_nl[3] = half_pi;
                        top_ls[0] = half_pi;
                        top_ls[1] = 0.0;
                        top_ls[2] = -half_pi;
                        top_ls[3] = -pi_in;
                        top_e[0] = -pi_in;
                        top_e[1] = -pi_out;
                        top_rs[0] = pi_out;
                        top_rs[1] = half_pi;
                        top_rs[2] = 0.0;
                        top_rs[3] = -half_pi;
                        top_se[0] = -half_pi;
                        top_se[1] = 0.0;
                        top_se[2] = half_pi;
                        top_se[3] = pi_in;
                        bot_nw[0] = pi_in;
                        bot_nw[1] = pi_out;
                        break;

                    case 13:
                        top_nl_cnt = 4;
                        top_ls_cnt = 4;
                        top_ne_cnt = 2;
                        top_e_cnt = 2;
                        top_rs_cnt = 3;
                        top_se_cnt = 3;
                        bot_ln_cnt = 0;
                        bot_nw_cnt = 2;
                        top_nl[0] = -pi_out;
                        top_nl[1] = -half_pi;
                        top_nl[2] = 0.0;
                        top_nl[3] = half_pi;
                        top_ls[0] = half_pi;
                        top_ls[1] = 0.0;
                        top_ls[2] = -half_pi;
                        top_ls[3] = -pi_in;
                        top_ne[0] = -pi_in;
                        top_ne[1] = -half_pi;
                        top_e[0] = -half_pi;
                        top_e[1] = -pi_out;
                        top_rs[0] = pi_out;
                        top_rs[1] = half_pi;
                        top_rs[2] = 0.0;
                        top_se[0] = 0.0;
                        top_se[1] = half_pi;
                        top_se[2] = pi_in;
                        bot_nw[0] = pi_in;
                        bot_nw[1] = pi_out;
                        break;
                }

                // Adds π and, once the sum reaches π, takes away a full turn; m_lon = π/2 gives
                // 3π/2, then -π/2.
                m_lon_max = m_lon + Math.PI;		/* calculate center reference */
                if (m_lon_max >= Math.PI)
                    m_lon_max -= two_pi;

                // 1 when PE_EQ finds the reference equal to -π, 2 when equal to π, 3 otherwise;
                // the -π/2 example gives 3.
                if (PeMacros.PE_EQ(m_lon_max, -Math.PI))
                    nrml_top_cnt = 1;
                else if (PeMacros.PE_EQ(m_lon_max, Math.PI))
                    nrml_top_cnt = 2;
                else
                    nrml_top_cnt = 3;

                // Twelve entries: two polygons at 0 and 1, eight meridian segments at 2..9 and two
                // latitude segments at 10..11.
                horizon = new PeHorizon[12];
                if (horizon != null)
                {
                    horizon[0] = new PeHorizon();
                    horizon[0].nump = 12;
                    horizon[0].kind = 1;
                    horizon[0].inclusive = 0;
                    horizon[0].replicate = nrml_top_cnt;
                    // Per case the two sizes come to 9 and 13 for cases 2 and 8, 11 and 11 for
                    // cases 3 and 12, and 13 and 9 for cases 7 and 13, each including one closing
                    // vertex.
                    horizon[0].size = top_nl_cnt + top_ls_cnt + top_ne_cnt + top_e_cnt + 1;
                    horizon[0].coord = new double[horizon[0].size, 2];

                    horizon[1] = new PeHorizon();
                    horizon[1].nump = 12;
                    horizon[1].kind = 1;
                    horizon[1].inclusive = 0;
                    horizon[1].replicate = nrml_top_cnt;
                    horizon[1].size = top_rs_cnt + top_se_cnt + bot_ln_cnt + bot_nw_cnt + 1;
                    horizon[1].coord = new double[horizon[1].size, 2];

                    // The two outlines are filled only when both arrays exist; otherwise both are
                    // dropped and the result is null.
                    if ((horizon[0].coord != null) && (horizon[1].coord != null))
                    {
                        idx = 0;

                        // Latitudes differ from the single-polygon branch: here the first polygon
                        // puts top_nl on n_lat, top_ls on ne_lat, top_ne on se_lat and top_e on
                        // s_lat, all offset from m_lon_max rather than m_lon.
                        for (num = 0; num < top_nl_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_nl[num] + m_lon_max;
                            horizon[0].coord[idx, 1] = n_lat;
                            idx++;
                        }

                        for (num = 0; num < top_ls_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_ls[num] + m_lon_max;
                            horizon[0].coord[idx, 1] = ne_lat;
                            idx++;
                        }

                        for (num = 0; num < top_ne_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_ne[num] + m_lon_max;
                            horizon[0].coord[idx, 1] = se_lat;
                            idx++;
                        }

                        for (num = 0; num < top_e_cnt; num++)
                        {
                            horizon[0].coord[idx, 0] = top_e[num] + m_lon_max;
                            horizon[0].coord[idx, 1] = s_lat;
                            idx++;
                        }

                        // Repeat of vertex 0 closes the first polygon.
                        horizon[0].coord[idx, 0] = horizon[0].coord[0, 0];
                        horizon[0].coord[idx, 1] = horizon[0].coord[0, 1];

                        // idx restarts because the second polygon fills its own array from index
                        // 0.
                        idx = 0;

                        // The second polygon puts top_rs on s_lat, top_se on se_lat, bot_ln on
                        // ne_lat and bot_nw on n_lat, climbing from the south line back to the
                        // north line before closing.
                        for (num = 0; num < top_rs_cnt; num++)
                        {
                            horizon[1].coord[idx, 0] = top_rs[num] + m_lon_max;
                            horizon[1].coord[idx, 1] = s_lat;
                            idx++;
                        }

                        for (num = 0; num < top_se_cnt; num++)
                        {
                            horizon[1].coord[idx, 0] = top_se[num] + m_lon_max;
                            horizon[1].coord[idx, 1] = se_lat;
                            idx++;
                        }

                        for (num = 0; num < bot_ln_cnt; num++)
                        {
                            horizon[1].coord[idx, 0] = bot_ln[num] + m_lon_max;
                            horizon[1].coord[idx, 1] = ne_lat;
                            idx++;
                        }

                        for (num = 0; num < bot_nw_cnt; num++)
                        {
                            horizon[1].coord[idx, 0] = bot_nw[num] + m_lon_max;
                            horizon[1].coord[idx, 1] = n_lat;
                            idx++;
                        }

                        horizon[1].coord[idx, 0] = horizon[1].coord[0, 0];
                        horizon[1].coord[idx, 1] = horizon[1].coord[0, 1];
                    }
                    else
                    {
                        // Failure path: both coord arrays are released and the whole result
                        // becomes null, so no half-filled set is returned.
                        if (horizon[0].coord != null)
                            horizon[0].coord = null;

                        if (horizon[1].coord != null)
                            horizon[1].coord = null;

                        horizon = null;
                    }
                }

                if (horizon != null)
                {
                    // Same meridian segments as the single-polygon branch, moved up one slot: i =
                    // 2..5 north, 6..9 south, offset by (i - 2) % 4 quarter turns.
                    for (int i = 2; i < 10; i++)
                    {
                        horizon[i] = new PeHorizon();
                        horizon[i].nump = 12;
                        horizon[i].kind = 2;
                        horizon[i].inclusive = 1;
                        horizon[i].size = 2;
                        horizon[i].coord = new double[horizon[i].size, 2];

                        n_lat = (i < 6) ? half_pi : -quart_pi;
                        s_lat = (i < 6) ? quart_pi : -half_pi;
                        if (horizon[i].coord != null)
                        {
                            part_lon = PeMath.delta(lon0 + ((i - 2) % 4) * half_pi);
                            horizon[i].coord[0, 0] = part_lon;
                            horizon[i].coord[0, 1] = s_lat;
                            horizon[i].coord[1, 0] = part_lon;
                            horizon[i].coord[1, 1] = n_lat;
                            horizon[i].replicate = (part_lon == 0.0) ? 3 : (part_lon > 0.0) ? 2 : 1;
                        }
                    }

                    // Latitude segments at slot 10 (row) and 11 (id); the sign argument 2i - 21 is
                    // -1 and +1 for them, matching slots 9 and 10 of the single-polygon branch.
                    for (int i = 10; i < 12; i++)
                    {
                        idx = (i < 11) ? row : id;
                        dx = PeMath.delta(lon0 + (idx - 2) * half_pi);
                        delta_lon = dx + half_pi;
                        mid_lon = (dx + delta_lon) / 2.0;

                        if (PeMacros.PE_ABS(mid_lon) > Math.PI)
                        {
                            mid_lon = PeMacros.PE_SGN(two_pi, mid_lon);
                            dx -= mid_lon;
                            delta_lon -= mid_lon;
                        }

                        horizon[i] = new PeHorizon();
                        horizon[i].nump = 12;
                        horizon[i].kind = 2;
                        horizon[i].inclusive = 1;
                        horizon[i].size = 2;
                        horizon[i].coord = new double[horizon[i].size, 2];
                        if (horizon[i].coord != null)
                        {
                            horizon[i].coord[0, 0] = dx;
                            horizon[i].coord[0, 1] = quart_pi * PeMacros.PE_SGN(1, i * 2 - 21);
                            horizon[i].coord[1, 0] = delta_lon;
                            horizon[i].coord[1, 1] = quart_pi * PeMacros.PE_SGN(1, i * 2 - 21);
                            mid_lon = (dx + delta_lon) / 2.0;
                            horizon[i].replicate = PeMacros.PE_ABS(mid_lon) <= quart_pi ?
                                3 : (mid_lon > 0.0) ? 2 : 1;
                        }
                    }
                }
            }
            return horizon;
        }

        /// <summary>
        /// Returns the projected-plane horizon set for the same codes. Every coordinate is a
        /// multiple of π scaled by sph[0], and the central longitude is not read, so one code
        /// always gives one layout. 901/902 give a box with its two diagonals; normal codes give a
        /// band with one square raised above it and one hung below, plus the diagonals of both
        /// squares.
        /// </summary>
        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;

            // Every coordinate scales linearly with sph[0]; n_lat, s_lat, nw_lat and se_lat hold x
            // and y values alike here.
            double ELLIPSOID = sph[0];
            double code = parm[15];
            double half_pi = 1.5707963267948966;
            double quart_pi = 0.7853981633974483;
            double x_offset;									/* output horizon points */
            double n_lat = 0.0, s_lat = 0.0, nw_lat = 0.0, se_lat = 0.0;
            int num;
            int idx;

            int case_num = (int)(code + ROUND_TO_INT);
            // Same clamp as horizonGCS: 901 and 902 survive, and any other value above 15 becomes
            // 15.
            case_num = case_num < 0 ? 0 : case_num < 16 ? case_num : case_num == 901 || case_num == 902 ? case_num : 15;

            /*	Special case of exceptional cube */
            if (case_num == 901 || case_num == 902)
            {
                /* Set up outline for the boundary of the PCS with an exceptional cube. */
                if (case_num == 901)
                {
                    // For 901 the corners are (-5π/4, 0) and (-π/4, π) times sph[0], a box π wide
                    // and π tall.
                    n_lat = ELLIPSOID * -3.9269908169872414;
                    s_lat = 0.0;
                    nw_lat = ELLIPSOID * -quart_pi;
                    se_lat = ELLIPSOID * Math.PI;
                }
                else
                {
                    // For 902 the corners are (-3π/4, -π) and (π/4, 0) times sph[0], again π by π.
                    n_lat = ELLIPSOID * -2.356194490192345;
                    s_lat = ELLIPSOID * -Math.PI;
                    nw_lat = ELLIPSOID * quart_pi;
                    se_lat = 0.0;
                }

                // Entry 0 is a kind-0 entry holding the two corners; entries 1 and 2 are kind-2
                // segments along the box's two diagonals.
                horizon = new PeHorizon[3];
                if (horizon != null)
                {
                    horizon[0] = new PeHorizon();
                    horizon[0].nump = 3;
                    horizon[0].kind = 0;
                    horizon[0].inclusive = 1;
                    horizon[0].replicate = 0;
                    horizon[0].size = 2;
                    horizon[0].coord = new double[horizon[0].size, 2];

                    for (num = 1; num <= 2; num++)
                    {
                        horizon[num] = new PeHorizon();
                        horizon[num].nump = 3;
                        horizon[num].kind = 2;
                        horizon[num].inclusive = 1;
                        horizon[num].replicate = 0;
                        horizon[num].size = 2;
                        horizon[num].coord = new double[horizon[num].size, 2];
                    }

                    // Any missing coord array makes the whole result null.
                    if (horizon[0].coord == null || horizon[1].coord == null ||
                        horizon[2].coord == null)
                    {
                        horizon = null;
                    }
                    else
                    {
                        horizon[0].coord[0, 0] = n_lat;
                        horizon[0].coord[0, 1] = s_lat;
                        horizon[0].coord[1, 0] = nw_lat;
                        horizon[0].coord[1, 1] = se_lat;
                        horizon[0].coord[0, 0] = n_lat;
                        horizon[0].coord[0, 1] = s_lat;
                        horizon[0].coord[1, 0] = nw_lat;
                        horizon[0].coord[1, 1] = se_lat;
                        // horizon[1] joins (n_lat, s_lat) to (nw_lat, se_lat) and horizon[2] joins
                        // (n_lat, se_lat) to (nw_lat, s_lat); for 901 these run from (-5π/4, 0) to
                        // (-π/4, π) and from (-5π/4, π) to (-π/4, 0), times sph[0].
                        horizon[1].coord[0, 0] = n_lat;
                        horizon[1].coord[0, 1] = s_lat;
                        horizon[1].coord[1, 0] = nw_lat;
                        horizon[1].coord[1, 1] = se_lat;
                        horizon[2].coord[0, 0] = n_lat;
                        horizon[2].coord[0, 1] = se_lat;
                        horizon[2].coord[1, 0] = nw_lat;
                        horizon[2].coord[1, 1] = s_lat;
                    }
                }
                return (horizon);
            }

            int id = case_num / 4;					/* process PCS with normal cube */
            int row = case_num % 4;

            // Five entries: the outline at 0 and four diagonal segments at 1..4.
            horizon = new PeHorizon[5];
            if (horizon != null)
            {
                horizon[0] = new PeHorizon();
                horizon[0].nump = 5;
                horizon[0].kind = 1;
                horizon[0].inclusive = 1;
                horizon[0].replicate = 0;
                // Fifteen points: seven along the top edge, seven along the bottom edge and one to
                // close. The count holds for every id and row 0..3, because each matches exactly
                // one loop index and adds exactly two points.
                horizon[0].size = 15;
                horizon[0].coord = new double[horizon[0].size, 2];

                for (num = 1; num <= 4; num++)
                {
                    horizon[num] = new PeHorizon();
                    horizon[num].nump = 5;
                    horizon[num].kind = 2;
                    horizon[num].inclusive = 1;
                    horizon[num].replicate = 0;
                    horizon[num].size = 2;
                    horizon[num].coord = new double[horizon[num].size, 2];
                }

                if (horizon[0].coord == null || horizon[1].coord == null ||
                    horizon[2].coord == null || horizon[3].coord == null ||
                    horizon[4].coord == null)
                {
                    horizon = null;
                }
                else
                {
                    // The top edge walks east from x = -π·sph[0] in quarter-turn steps at y = π/4,
                    // climbing to 3π/4 over quarter id. For id 1 the points are (-π, π/4), (-π/2,
                    // π/4), (-π/2, 3π/4), (0, 3π/4), (0, π/4), (π/2, π/4), then (π, π/4) after the
                    // loop.
                    x_offset = ELLIPSOID * -Math.PI;
                    idx = 0;
                    for (num = 0; num < 4; num++)
                    {				/* hardcode the outer horizon */
                        horizon[0].coord[idx, 0] = x_offset;
                        horizon[0].coord[idx, 1] = ELLIPSOID * quart_pi;
                        idx++;
                        if (id == num)
                        {
                            horizon[0].coord[idx, 0] = x_offset;
                            horizon[0].coord[idx, 1] = ELLIPSOID * 3.0 * quart_pi;
                            idx++;
                            x_offset += ELLIPSOID * half_pi;
                            horizon[0].coord[idx, 0] = x_offset;
                            horizon[0].coord[idx, 1] = ELLIPSOID * 3.0 * quart_pi;
                            idx++;
                        }
                        else
                        {
                            x_offset += ELLIPSOID * half_pi;
                        }
                    }
                    horizon[0].coord[idx, 0] = x_offset;
                    horizon[0].coord[idx, 1] = ELLIPSOID * quart_pi;
                    idx++;

                    // The bottom edge walks back west from x = π·sph[0] at y = -π/4, dropping to
                    // -3π/4 under quarter row, and ends at x = -π·sph[0] before the repeat of
                    // point 0.
                    for (num = 3; num >= 0; num--)
                    {
                        horizon[0].coord[idx, 0] = x_offset;
                        horizon[0].coord[idx, 1] = ELLIPSOID * -quart_pi;
                        idx++;
                        if (row == num)
                        {
                            horizon[0].coord[idx, 0] = x_offset;
                            horizon[0].coord[idx, 1] = ELLIPSOID * 3.0 * -quart_pi;
                            idx++;
                            x_offset -= ELLIPSOID * half_pi;
                            horizon[0].coord[idx, 0] = x_offset;
                            horizon[0].coord[idx, 1] = ELLIPSOID * 3.0 * -quart_pi;
                            idx++;
                        }
                        else
                        {
                            x_offset -= ELLIPSOID * half_pi;
                        }
                    }
                    horizon[0].coord[idx, 0] = x_offset;
                    horizon[0].coord[idx, 1] = ELLIPSOID * -quart_pi;
                    idx++;
                    horizon[0].coord[idx, 0] = horizon[0].coord[0, 0];
                    horizon[0].coord[idx, 1] = horizon[0].coord[0, 1];
                    idx++;

                    /*	set up the outlines of each polygon */
                    n_lat = ELLIPSOID * quart_pi;
                    s_lat = ELLIPSOID * 3.0 * quart_pi;
                    // Quarter id spans x from (-π + id·π/2) to (-π + (id + 1)·π/2) times sph[0];
                    // horizon[1] and horizon[2] are the two diagonals of the raised square between
                    // y = π/4 and 3π/4.
                    switch (id)
                    {
                        case 0:
                            nw_lat = ELLIPSOID * -Math.PI;
                            se_lat = ELLIPSOID * -half_pi;
                            break;
                        case 1:
                            nw_lat = ELLIPSOID * -half_pi;
                            se_lat = 0.0;
                            break;
                        case 2:
                            nw_lat = 0.0;
                            se_lat = ELLIPSOID * half_pi;
                            break;
                        case 3:
                            nw_lat = ELLIPSOID * half_pi;
                            se_lat = ELLIPSOID * Math.PI;
                            break;
                    }

                    horizon[1].coord[0, 0] = nw_lat;
                    horizon[1].coord[0, 1] = n_lat;
                    horizon[1].coord[1, 0] = se_lat;
                    horizon[1].coord[1, 1] = s_lat;
                    horizon[2].coord[0, 0] = nw_lat;
                    horizon[2].coord[0, 1] = s_lat;
                    horizon[2].coord[1, 0] = se_lat;
                    horizon[2].coord[1, 1] = n_lat;

                    // The hung square under quarter row spans y from -3π/4 to -π/4, and horizon[3]
                    // and horizon[4] are its diagonals; row 2 gives x from 0 to π/2·sph[0].
                    n_lat = ELLIPSOID * -3.0 * quart_pi;
                    s_lat = ELLIPSOID * -quart_pi;
                    switch (row)
                    {
                        case 0:
                            nw_lat = ELLIPSOID * -Math.PI;
                            se_lat = ELLIPSOID * -half_pi;
                            break;
                        case 1:
                            nw_lat = ELLIPSOID * -half_pi;
                            se_lat = 0.0;
                            break;
                        case 2:
                            nw_lat = 0.0;
                            se_lat = ELLIPSOID * half_pi;
                            break;
                        case 3:
                            nw_lat = ELLIPSOID * half_pi;
                            se_lat = ELLIPSOID * Math.PI;
                            break;
                    }

                    horizon[3].coord[0, 0] = nw_lat;
                    horizon[3].coord[0, 1] = n_lat;
                    horizon[3].coord[1, 0] = se_lat;
                    horizon[3].coord[1, 1] = s_lat;
                    horizon[4].coord[0, 0] = nw_lat;
                    horizon[4].coord[0, 1] = s_lat;
                    horizon[4].coord[1, 0] = se_lat;
                    horizon[4].coord[1, 1] = n_lat;
                }
            }
            return (horizon);
        }

        /// <summary>
        /// Returns nine closed rectangles in angle space, but only for code 1 with a central
        /// longitude that PE_ZERO accepts after PeMath.delta; every other input returns null. sph
        /// is not read and the shapes do not move with lon0.
        /// </summary>
        internal static PeHorizon[] horizonGCSraster(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;

            double lon0 = parm[2];
            double code = parm[15];

            int i = (int)(code + ROUND_TO_INT);

            // Unlike the vector builders, this clamp keeps nothing above 15, so 901 and 902 become
            // 15 and are refused just below.
            i = i < 0 ? 0 : i > 15 ? 15 : i;

            // The rectangles below are laid out for case 1 at longitude 0 only, so any other code
            // or central longitude returns null.
            if (i != 1 || !PeMacros.PE_ZERO(PeMath.delta(lon0)))
            {
                return horizon;
            }

            horizon = new PeHorizon[9];
            if (horizon != null)
            {
                // A missing coord array stops the fill loop and leads to a null result.
                bool memError = false;
                for (int j = 0; j < 9; j++)
                {
                    horizon[j] = new PeHorizon();
                    horizon[j].nump = 9;
                    horizon[j].kind = 1;
                    horizon[j].inclusive = 1;
                    horizon[j].replicate = 0;
                    horizon[j].size = 5;
                    horizon[j].coord = new double[horizon[j].size, 2];
                    if (horizon[j].coord == null)
                    {
                        memError = true;
                        break;
                    }
                }

                if (!memError)
                {
                    // Entry 0: the band from longitude -π to π between latitudes ±π/4, replicate
                    // 3.
                    horizon[0].coord[0, 0] = -Math.PI;
                    horizon[0].coord[0, 1] = -0.25 * Math.PI;

                    horizon[0].coord[1, 0] = -Math.PI;
                    horizon[0].coord[1, 1] = 0.25 * Math.PI;

                    horizon[0].coord[2, 0] = Math.PI;
                    horizon[0].coord[2, 1] = 0.25 * Math.PI;

                    horizon[0].coord[3, 0] = Math.PI;
                    horizon[0].coord[3, 1] = -0.25 * Math.PI;

                    // Fifth vertex repeats the first, closing the ring that size 5 allows for;
                    // every rectangle below ends the same way.
                    horizon[0].coord[4, 0] = horizon[0].coord[0, 0];
                    horizon[0].coord[4, 1] = horizon[0].coord[0, 1];

                    horizon[0].replicate = 3;

                    // Entries 1..4 tile latitudes π/4..π/2 in quarter-turn cells from west to
                    // east: [-π, -π/2], [-π/2, 0], [0, π/2], [π/2, π]; the two western cells get
                    // replicate 1 and the two eastern cells 2.
                    horizon[1].coord[0, 0] = -0.5 * Math.PI;
                    horizon[1].coord[0, 1] = 0.25 * Math.PI;

                    horizon[1].coord[1, 0] = -Math.PI;
                    horizon[1].coord[1, 1] = 0.25 * Math.PI;

                    horizon[1].coord[2, 0] = -Math.PI;
                    horizon[1].coord[2, 1] = 0.5 * Math.PI;

                    horizon[1].coord[3, 0] = -0.5 * Math.PI;
                    horizon[1].coord[3, 1] = 0.5 * Math.PI;

                    horizon[1].coord[4, 0] = horizon[1].coord[0, 0];
                    horizon[1].coord[4, 1] = horizon[1].coord[0, 1];

                    horizon[1].replicate = 1;

                    horizon[2].coord[0, 0] = 0.0;
                    horizon[2].coord[0, 1] = 0.25 * Math.PI;

                    horizon[2].coord[1, 0] = -0.5 * Math.PI;
                    horizon[2].coord[1, 1] = 0.25 * Math.PI;

                    horizon[2].coord[2, 0] = -0.5 * Math.PI;
                    horizon[2].coord[2, 1] = 0.5 * Math.PI;

                    horizon[2].coord[3, 0] = 0.0;
                    horizon[2].coord[3, 1] = 0.5 * Math.PI;

                    horizon[2].coord[4, 0] = horizon[2].coord[0, 0];
                    horizon[2].coord[4, 1] = horizon[2].coord[0, 1];

                    horizon[2].replicate = 1;

                    horizon[3].coord[0, 0] = 0.5 * Math.PI;
                    horizon[3].coord[0, 1] = 0.25 * Math.PI;

                    horizon[3].coord[1, 0] = 0.0;
                    horizon[3].coord[1, 1] = 0.25 * Math.PI;

                    horizon[3].coord[2, 0] = 0.0;
                    horizon[3].coord[2, 1] = 0.5 * Math.PI;

                    horizon[3].coord[3, 0] = 0.5 * Math.PI;
                    horizon[3].coord[3, 1] = 0.5 * Math.PI;

                    horizon[3].coord[4, 0] = horizon[3].coord[0, 0];
                    horizon[3].coord[4, 1] = horizon[3].coord[0, 1];

                    horizon[3].replicate = 2;

                    horizon[4].coord[0, 0] = Math.PI;
                    horizon[4].coord[0, 1] = 0.25 * Math.PI;

                    horizon[4].coord[1, 0] = 0.5 * Math.PI;
                    horizon[4].coord[1, 1] = 0.25 * Math.PI;

                    horizon[4].coord[2, 0] = 0.5 * Math.PI;
                    horizon[4].coord[2, 1] = 0.5 * Math.PI;

                    horizon[4].coord[3, 0] = Math.PI;
                    horizon[4].coord[3, 1] = 0.5 * Math.PI;

                    horizon[4].coord[4, 0] = horizon[4].coord[0, 0];
                    horizon[4].coord[4, 1] = horizon[4].coord[0, 1];

                    horizon[4].replicate = 2;

                    // Entries 5..8 tile latitudes -π/2..-π/4 in the same four cells, again
                    // replicate 1 for the western two and 2 for the eastern two.
                    horizon[5].coord[0, 0] = -Math.PI;
                    horizon[5].coord[0, 1] = -0.25 * Math.PI;

                    horizon[5].coord[1, 0] = -0.5 * Math.PI;
                    horizon[5].coord[1, 1] = -0.25 * Math.PI;

                    horizon[5].coord[2, 0] = -0.5 * Math.PI;
                    horizon[5].coord[2, 1] = -0.5 * Math.PI;

                    horizon[5].coord[3, 0] = -Math.PI;
                    horizon[5].coord[3, 1] = -0.5 * Math.PI;

                    horizon[5].coord[4, 0] = horizon[5].coord[0, 0];
                    horizon[5].coord[4, 1] = horizon[5].coord[0, 1];

                    horizon[5].replicate = 1;

                    horizon[6].coord[0, 0] = -0.5 * Math.PI;
                    horizon[6].coord[0, 1] = -0.25 * Math.PI;

                    horizon[6].coord[1, 0] = 0.0;
                    horizon[6].coord[1, 1] = -0.25 * Math.PI;

                    horizon[6].coord[2, 0] = 0.0;
                    horizon[6].coord[2, 1] = -0.5 * Math.PI;

                    horizon[6].coord[3, 0] = -0.5 * Math.PI;
                    horizon[6].coord[3, 1] = -0.5 * Math.PI;

                    horizon[6].coord[4, 0] = horizon[6].coord[0, 0];
                    horizon[6].coord[4, 1] = horizon[6].coord[0, 1];

                    horizon[6].replicate = 1;

                    horizon[7].coord[0, 0] = 0.0;
                    horizon[7].coord[0, 1] = -0.25 * Math.PI;

                    horizon[7].coord[1, 0] = 0.5 * Math.PI;
                    horizon[7].coord[1, 1] = -0.25 * Math.PI;

                    horizon[7].coord[2, 0] = 0.5 * Math.PI;
                    horizon[7].coord[2, 1] = -0.5 * Math.PI;

                    horizon[7].coord[3, 0] = 0.0;
                    horizon[7].coord[3, 1] = -0.5 * Math.PI;

                    horizon[7].coord[4, 0] = horizon[7].coord[0, 0];
                    horizon[7].coord[4, 1] = horizon[7].coord[0, 1];

                    horizon[7].replicate = 2;

                    horizon[8].coord[0, 0] = 0.5 * Math.PI;
                    horizon[8].coord[0, 1] = -0.25 * Math.PI;

                    horizon[8].coord[1, 0] = Math.PI;
                    horizon[8].coord[1, 1] = -0.25 * Math.PI;

                    horizon[8].coord[2, 0] = Math.PI;
                    horizon[8].coord[2, 1] = -0.5 * Math.PI;

                    horizon[8].coord[3, 0] = 0.5 * Math.PI;
                    horizon[8].coord[3, 1] = -0.5 * Math.PI;

                    horizon[8].coord[4, 0] = horizon[8].coord[0, 0];
                    horizon[8].coord[4, 1] = horizon[8].coord[0, 1];

                    horizon[8].replicate = 2;
                }

                else
                {
                    // Failure path: coord arrays are dropped and the method returns null.
                    for (int j = 0; j < 9; j++)
                    {
                        horizon[j].coord = null;
                    }
                    horizon = null;
                }
            }
            return horizon;
        }

        /// <summary>
        /// Projected counterpart of horizonGCSraster: for code 1 at zero central longitude it
        /// returns the band rectangle plus four triangles filling each of the two squares, all
        /// shifted by (parm[0], parm[1]) and scaled by sph[0]; otherwise null.
        /// </summary>
        internal static PeHorizon[] horizonPCSraster(double[] sph, double[] parm)
        {
            PeHorizon[] horizon = null;
            double ELLIPSOID = sph[0];
            double lon0 = parm[2];
            double code = parm[15];
            double X0 = parm[0];
            double Y0 = parm[1];

            double top_lon, bot_lon;
            double top_x, top_y, bot_x, bot_y;
            double quart, half, three_quart, full;

            int i = (int)(code + ROUND_TO_INT);
            i = i < 0 ? 0 : i > 15 ? 15 : i;

            // Same split as the vector builders; since only code 1 passes the next test, id is 0
            // and idx is 1 whenever they are used.
            int id = i / 4;
            int idx = i % 4;

            if (i == 1 && PeMacros.PE_ZERO(PeMath.delta(lon0)))
            {
                // With id 0 and idx 1, top_lon is -π·sph[0] and bot_lon is -π/2·sph[0]; adding
                // π/4·sph[0] puts top_x at -3π/4 and bot_x at -π/4, the x centers of the raised
                // square over [-π, -π/2] and the hung square under [-π/2, 0].
                top_lon = ELLIPSOID * (-Math.PI + id * 1.5707963267948966);
                bot_lon = ELLIPSOID * (-Math.PI + idx * 1.5707963267948966);

                top_x = top_lon + ELLIPSOID * 0.7853981633974483;
                // top_y = π/2 and bot_y = -π/2 (times sph[0]) are the y centers of those squares,
                // which span π/4..3π/4 and -3π/4..-π/4.
                top_y = ELLIPSOID * 1.5707963267948966;

                bot_x = bot_lon + ELLIPSOID * 0.7853981633974483;
                bot_y = ELLIPSOID * -1.5707963267948966;

                // Scaled quarter, half, three-quarter and full turns used as coordinate offsets
                // below.
                quart = ELLIPSOID * 0.7853981633974483;
                half = ELLIPSOID * 1.5707963267948966;
                three_quart = ELLIPSOID * 3.0 * 0.7853981633974483;
                full = ELLIPSOID * Math.PI;
            }
            else
                return horizon;

            horizon = new PeHorizon[9];

            if (horizon != null)
            {
                bool memError = false;
                for (int j = 0; j < 9; j++)
                {
                    horizon[j] = new PeHorizon();
                    horizon[j].nump = 9;
                    horizon[j].kind = 1;
                    horizon[j].inclusive = 1;
                    horizon[j].replicate = 0;
                    // Entry 0 is a closed rectangle (five points); entries 1..8 are closed
                    // triangles (three points plus the repeat).
                    horizon[j].size = j > 0 ? 4 : 5;
                    horizon[j].coord = new double[horizon[j].size, 2];
                    if (horizon[j].coord == null)
                    {
                        memError = true;
                        break;
                    }
                }

                if (!memError)
                {
                    // Entry 0: rectangle from x = -π to π and y = -π/4 to π/4, times sph[0], moved
                    // by (X0, Y0).
                    horizon[0].coord[0, 0] = -full + X0;
                    horizon[0].coord[0, 1] = -quart + Y0;
                    horizon[0].coord[1, 0] = -full + X0;
                    horizon[0].coord[1, 1] = quart + Y0;
                    horizon[0].coord[2, 0] = full + X0;
                    horizon[0].coord[2, 1] = quart + Y0;
                    horizon[0].coord[3, 0] = full + X0;
                    horizon[0].coord[3, 1] = -quart + Y0;
                    horizon[0].coord[4, 0] = horizon[0].coord[0, 0];
                    horizon[0].coord[4, 1] = horizon[0].coord[0, 1];

                    // Entries 1..4 each join one edge of the raised square to its center (top_x,
                    // top_y): bottom, east, top and west edge in turn, so together they cover the
                    // square.
                    horizon[1].coord[0, 0] = -half + X0;
                    horizon[1].coord[0, 1] = quart + Y0;
                    horizon[1].coord[1, 0] = -full + X0;
                    horizon[1].coord[1, 1] = quart + Y0;
                    horizon[1].coord[2, 0] = top_x + X0;
                    horizon[1].coord[2, 1] = top_y + Y0;
                    horizon[1].coord[3, 0] = horizon[1].coord[0, 0];
                    horizon[1].coord[3, 1] = horizon[1].coord[0, 1];

                    horizon[2].coord[0, 0] = -half + X0;
                    horizon[2].coord[0, 1] = three_quart + Y0;
                    horizon[2].coord[1, 0] = -half + X0;
                    horizon[2].coord[1, 1] = quart + Y0;
                    horizon[2].coord[2, 0] = top_x + X0;
                    horizon[2].coord[2, 1] = top_y + Y0;
                    horizon[2].coord[3, 0] = horizon[2].coord[0, 0];
                    horizon[2].coord[3, 1] = horizon[2].coord[0, 1];

                    horizon[3].coord[0, 0] = -full + X0;
                    horizon[3].coord[0, 1] = three_quart + Y0;
                    horizon[3].coord[1, 0] = -half + X0;
                    horizon[3].coord[1, 1] = three_quart + Y0;
                    horizon[3].coord[2, 0] = top_x + X0;
                    horizon[3].coord[2, 1] = top_y + Y0;
                    horizon[3].coord[3, 0] = horizon[3].coord[0, 0];
                    horizon[3].coord[3, 1] = horizon[3].coord[0, 1];

                    horizon[4].coord[0, 0] = -full + X0;
                    horizon[4].coord[0, 1] = quart + Y0;
                    horizon[4].coord[1, 0] = -full + X0;
                    horizon[4].coord[1, 1] = three_quart + Y0;
                    horizon[4].coord[2, 0] = top_x + X0;
                    horizon[4].coord[2, 1] = top_y + Y0;
                    horizon[4].coord[3, 0] = horizon[4].coord[0, 0];
                    horizon[4].coord[3, 1] = horizon[4].coord[0, 1];

                    // Entries 5..8 do the same for the hung square around (bot_x, bot_y): west,
                    // top, east, then bottom edge.
                    horizon[5].coord[0, 0] = -half + X0;
                    horizon[5].coord[0, 1] = -three_quart + Y0;
                    horizon[5].coord[1, 0] = -half + X0;
                    horizon[5].coord[1, 1] = -quart + Y0;
                    horizon[5].coord[2, 0] = bot_x + X0;
                    horizon[5].coord[2, 1] = bot_y + Y0;
                    horizon[5].coord[3, 0] = horizon[5].coord[0, 0];
                    horizon[5].coord[3, 1] = horizon[5].coord[0, 1];

                    horizon[6].coord[0, 0] = -half + X0;
                    horizon[6].coord[0, 1] = -quart + Y0;
                    horizon[6].coord[1, 0] = 0.0 + X0;
                    horizon[6].coord[1, 1] = -quart + Y0;
                    horizon[6].coord[2, 0] = bot_x + X0;
                    horizon[6].coord[2, 1] = bot_y + Y0;
                    horizon[6].coord[3, 0] = horizon[6].coord[0, 0];
                    horizon[6].coord[3, 1] = horizon[6].coord[0, 1];

                    horizon[7].coord[0, 0] = 0.0 + X0;
                    horizon[7].coord[0, 1] = -quart + Y0;
                    horizon[7].coord[1, 0] = 0.0 + X0;
                    horizon[7].coord[1, 1] = -three_quart + Y0;
                    horizon[7].coord[2, 0] = bot_x + X0;
                    horizon[7].coord[2, 1] = bot_y + Y0;
                    horizon[7].coord[3, 0] = horizon[7].coord[0, 0];
                    horizon[7].coord[3, 1] = horizon[7].coord[0, 1];

                    horizon[8].coord[0, 0] = 0.0 + X0;
                    horizon[8].coord[0, 1] = -three_quart + Y0;
                    horizon[8].coord[1, 0] = -half + X0;
                    horizon[8].coord[1, 1] = -three_quart + Y0;
                    horizon[8].coord[2, 0] = bot_x + X0;
                    horizon[8].coord[2, 1] = bot_y + Y0;
                    horizon[8].coord[3, 0] = horizon[8].coord[0, 0];
                    horizon[8].coord[3, 1] = horizon[8].coord[0, 1];
                }

                else
                {
                    // Failure path: coord arrays are dropped and the method returns null.
                    for (int j = 0; j < 9; j++)
                    {
                        horizon[j].coord = null;
                    }
                    horizon = null;
                }
            }
            return horizon;
        }

        /// <summary>
        /// Fills the four parm slots the builders read (0, 1, 2 and 15) by parameter code from
        /// PeParmList and returns 4, the number of slots it sets; other slots are left as they
        /// were.
        /// </summary>
        internal static int defaults(PeParameter[] parms)
        {
            parms[0] = PeParmList.getParameter(100001);
            parms[1] = PeParmList.getParameter(100002);
            parms[15] = PeParmList.getParameter(100036);
            parms[2] = PeParmList.getParameter(100010);
            return 4;
        }

        /// <summary>
        /// Reports fixed properties for this layout; only central_meridian depends on the input, as
        /// parm[2] divided by ang, so π/2 with ang = π/180 gives 90. projcs and sph are not read,
        /// and the result is always 0.
        /// </summary>
        internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            // Both poles get location code 2 and geometry code 1, whatever the inputs.
            pcsinfo.north_pole_location = 2;
            pcsinfo.north_pole_geometry = 1;

            pcsinfo.south_pole_location = 2;
            pcsinfo.south_pole_geometry = 1;

            pcsinfo.is_horizon_edge_duplicated = true;
            pcsinfo.is_entire_world = true;
            pcsinfo.is_densification_needed = true;
            pcsinfo.is_pcs_line_horizon_present = true;
            pcsinfo.is_central_meridian_vertical = false;
            pcsinfo.central_meridian = parm[2] / ang;

            return 0;
        }

        /// <summary>
        /// Bundles the builders under the numeric key given first, in the order GCS, PCS, GCS
        /// raster, PCS raster, defaults, pcsinfo; the delegates are created once, when the class is
        /// initialized.
        /// </summary>
        internal static PeHorzListEntry vector = new PeHorzListEntry(
            43055,
            new PeHorizonFunction(horizonGCS),
            new PeHorizonFunction(horizonPCS),
            new PeHorizonFunction(horizonGCSraster),
            new PeHorizonFunction(horizonPCSraster),
            new PePCSDefaultsFunction(defaults),
            new PePCSInfoFunction(pcsinfo)
            );
    }
}
