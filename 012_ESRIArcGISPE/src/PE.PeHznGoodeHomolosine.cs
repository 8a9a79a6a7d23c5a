/*
 * Builds the horizon data for Goode Homolosine (id 43059). The GCS horizon is a set of meridian
 * cuts at the lobe interruptions, and the PCS horizon is one outline traced around the interrupted
 * lobes and then projected. The file also supplies default parameter slots and pole and extent
 * facts. horizonGCS, horizonPCS and pcsinfo all read topology_style from parm[15] the same way and
 * treat anything outside 0..2 as 0; style 0 hands off to generic world routines, while styles 1
 * and 2 each pick a fixed set of interruption longitudes. The GCS cuts are offset by parm[2],
 * whereas horizonPCS sets parm[2] to 0 in the caller's array before projecting.
 */
using System;
using ESRI.ArcGIS;


namespace ESRI.ArcGIS.PE
{
    internal class PeHznGoodeHomolosine
    {

        /*--------------------------------------------------------------*/

        /* 43059  Goode Homolosine  */

        /*--------------------------------------------------------------*/

        internal static PeHorizon[] horizonGCS( double[] sph, double[] parm )
        {
            // Returns five line horizons in radians, one per interruption meridian, each a closed
            // sliver straddling its meridian 2e-7 to either side. multi picks the shape: 0 for a
            // full pole-to-pole cut, 1 for a cut from the equator to the north pole, -1 for one
            // from the equator to the south pole. The 0.25 degree step gives 720 steps pole to
            // pole and 360 from equator to pole.
            const double GOODE_MAP_HORIZON_SAMPLING_ANGLE = 0.25;

            double r;
            double d2r;

            double x;
            double longs_arr = 0;

            int topology_style;

            int halfcycles;
            int half, point;
            PeHorizon[] cptr2;

            double origin_phi;

            double[] shift = new double[5];
            int[] multi = new int[5];
            int[] nummul = new int[5];

            // Adding 0.001 before truncating keeps a stored 1.9999999 from becoming 1; 2.0 gives
            // 2, and 3.0 falls back to 0.
            topology_style = (int)( parm[15] + 0.001 );
            if ( topology_style < 0 || topology_style > 2 )
                topology_style = 0;

            if ( topology_style == 0 )
            {
                // Style 0 is uninterrupted, so no cuts are built here.
                return PeHorizonGCSrtns.normalCylindrical( sph, parm );
            }


            origin_phi = parm[2];
            // PeMath.delta is applied to the origin and again to each shifted longitude below, so
            // every cut position follows parm[2].
            origin_phi = PeMath.delta( origin_phi );

            if ( topology_style == 1 )
            {
                // Style 1: a full cut 180 degrees from the origin, a northern cut at -40 degrees,
                // and southern cuts at -100, -20 and +80 degrees from the origin.
                shift[0] = PeMath.delta( origin_phi + 180d * PeDefs.PE_PI180 );
                shift[1] = PeMath.delta( origin_phi - 40d * PeDefs.PE_PI180 );
                shift[2] = PeMath.delta( origin_phi - 100d * PeDefs.PE_PI180 );
                shift[3] = PeMath.delta( origin_phi - 20d * PeDefs.PE_PI180 );
                shift[4] = PeMath.delta( origin_phi + 80d * PeDefs.PE_PI180 );

                multi[0] = 0;
                multi[1] = 1; multi[2] = multi[3] = multi[4] = -1;
            }
            else if ( topology_style == 2 )
            {
                // Style 2: a full cut at +180 degrees, northern cuts at -100 and +60 degrees, and
                // southern cuts at -60 and +100 degrees from the origin.
                shift[0] = PeMath.delta( origin_phi + 180d * PeDefs.PE_PI180 );

                shift[1] = PeMath.delta( origin_phi - 100d * PeDefs.PE_PI180 );
                shift[2] = PeMath.delta( origin_phi + 60d * PeDefs.PE_PI180 );
                shift[3] = PeMath.delta( origin_phi - 60d * PeDefs.PE_PI180 );
                shift[4] = PeMath.delta( origin_phi + 100d * PeDefs.PE_PI180 );

                multi[0] = 0;
                multi[1] = multi[2] = 1; multi[3] = multi[4] = -1;
            }

            // nummul becomes each horizon's replicate value: 3 when the cut lies within 2e-7 of
            // longitude zero, 2 for a positive longitude and 1 for a negative one. The loop
            // counter is a double, cast to int for every index.
            for ( x = 0; x < 5; x++ )
            {
                if ( Math.Abs( shift[(int)x] ) <= 2e-7 )
                {
                    nummul[(int)x] = 3;
                }
                else if ( shift[(int)x] > 0.0 )
                {
                    nummul[(int)x] = 2;
                }
                else
                {
                    nummul[(int)x] = 1;
                }
            }

            d2r = PeDefs.PE_PI180;

            cptr2 = new PeHorizon[5];

            PeHorizon[] cptr = cptr2;
            if ( cptr != null )
            {
                // The same sampling step, now in radians, used for the latitude of each point.
                r = GOODE_MAP_HORIZON_SAMPLING_ANGLE * d2r;

                for ( int x1 = 0; x1 < 5; x1++ )
                {
                    cptr[x1] = new PeHorizon();
                    // nump is 5 on every entry, matching the five horizons in the array.
                    cptr[x1].nump = 5;
                    cptr[x1].kind = PeDefs.PE_HORIZON_LINE;
                    // These cuts set inclusive to 0, while the single outlines built elsewhere in
                    // these files set 1.
                    cptr[x1].inclusive = 0;
                    cptr[x1].replicate = nummul[x1];     /* hack to do multiple copies */

                    if ( multi[x1] == 0 )
                    {
                        // Full cut: 720 points up one side, the north pole, 720 points down the
                        // other side, the south pole and a closing point, so size is 720 * 2 + 3 =
                        // 1443.
                        cptr[x1].size = (int)( 180d / GOODE_MAP_HORIZON_SAMPLING_ANGLE + 0.5 ) * 2 + 3;
                    }
                    else
                    {
                        // Half cut: the equator start, 359 points up, the pole, 360 points back
                        // down and the closing equator point, so size is 360 * 2 + 2 = 722.
                        cptr[x1].size = (int)( 90d / GOODE_MAP_HORIZON_SAMPLING_ANGLE + 0.5 ) * 2 + 2;
                    }
                    cptr[x1].coord = new double[cptr[x1].size,2];
                    if ( cptr[x1].coord != null )
                    {
                        switch ( multi[x1] )
                        {
                            case 0:
                                halfcycles = (int)( 180d / GOODE_MAP_HORIZON_SAMPLING_ANGLE + 0.5 );
                                // The shift - 2e-7 side climbs from -90 to 89.75 degrees and then
                                // reaches the north pole. The shift + 2e-7 side descends from 90
                                // to -89.75 degrees and then reaches the south pole. A final south
                                // pole point on the shift - 2e-7 side closes the sliver.
                                longs_arr = shift[x1] - 2e-7;
                                point = 0;
                                for ( half = 0; half < halfcycles; half++, point++ )
                                {
                                    cptr[x1].coord[point,0] = longs_arr;
                                    cptr[x1].coord[point,1] = -PeDefs.PE_PI2 + half * r;
                                }
                                cptr[x1].coord[point,0] = longs_arr;
                                cptr[x1].coord[point,1] = PeDefs.PE_PI2;
                                point++;
                                longs_arr = shift[x1] + 2e-7;
                                for ( half = 0; half < halfcycles; half++, point++ )
                                {
                                    cptr[x1].coord[point,0] = longs_arr;
                                    cptr[x1].coord[point,1] = PeDefs.PE_PI2 - half * r;
                                }
                                cptr[x1].coord[point,0] = longs_arr;
                                cptr[x1].coord[point,1] = -PeDefs.PE_PI2;
                                point++;
                                longs_arr = shift[x1] - 2e-7;
                                cptr[x1].coord[point,0] = longs_arr;
                                cptr[x1].coord[point,1] = -PeDefs.PE_PI2;
                                break;
                            case 1:
                                halfcycles = (int)( 90d / GOODE_MAP_HORIZON_SAMPLING_ANGLE + 0.5 );

                                // Starts and ends exactly on the meridian at the equator. The
                                // shift - 2e-7 side climbs 0.25 to 89.75 degrees (359 points) to
                                // the north pole, and the shift + 2e-7 side descends 90 to 0.25
                                // degrees (360 points), giving 1 + 359 + 1 + 360 + 1 = 722.
                                cptr[x1].coord[0,0] = shift[x1];
                                cptr[x1].coord[0,1] = 0.0;
                                longs_arr = shift[x1] - 2e-7;
                                point = 1;
                                for ( half = 1; half < halfcycles; half++, point++ )
                                {
                                    cptr[x1].coord[point,0] = longs_arr;
                                    cptr[x1].coord[point,1] = half * r;
                                }
                                cptr[x1].coord[point,0] = longs_arr;
                                cptr[x1].coord[point,1] = PeDefs.PE_PI2;
                                point++;
                                longs_arr = shift[x1] + 2e-7;
                                for ( half = 0; half < halfcycles; half++, point++ )
                                {
                                    cptr[x1].coord[point,0] = longs_arr;
                                    cptr[x1].coord[point,1] = PeDefs.PE_PI2 - half * r;
                                }
                                cptr[x1].coord[point,0] = shift[x1];
                                cptr[x1].coord[point,1] = 0.0;
                                break;
                            case -1:
                                halfcycles = (int)( 90d / GOODE_MAP_HORIZON_SAMPLING_ANGLE + 0.5 );

                                // Mirror of the northern case: the shift + 2e-7 side runs down to
                                // the south pole and the shift - 2e-7 side climbs back toward the
                                // equator.
                                cptr[x1].coord[0,0] = shift[x1];
                                cptr[x1].coord[0,1] = 0.0;
                                longs_arr = shift[x1] + 2e-7;
                                point = 1;
                                for ( half = 1; half < halfcycles; half++, point++ )
                                {
                                    cptr[x1].coord[point,0] = longs_arr;
                                    cptr[x1].coord[point,1] = -half * r;
                                }
                                cptr[x1].coord[point,0] = longs_arr;
                                cptr[x1].coord[point,1] = -PeDefs.PE_PI2;
                                point++;
                                longs_arr = shift[x1] - 2e-7;
                                for ( half = 0; half < halfcycles; half++, point++ )
                                {
                                    cptr[x1].coord[point,0] = longs_arr;
                                    cptr[x1].coord[point,1] = -PeDefs.PE_PI2 + half * r;
                                }
                                cptr[x1].coord[point,0] = shift[x1];
                                cptr[x1].coord[point,1] = 0.0;
                                break;
                        }
                    }
                    else
                    {
                        cptr = null;
                        break;
                    }
                }
            }

            return cptr;
        }

        /// <summary>
        /// Returns one inclusive line horizon outlining the interrupted map in projected
        /// coordinates. For styles 1 and 2 it walks six segments, each starting on a pole at
        /// longitude top[i] and then running along cut meridian phi[i], 2e-7 to one side. It
        /// finishes by returning to the first start point. The longitudes are fixed around a zero
        /// central meridian, because parm[2] is set to 0 before the forward projection.
        /// </summary>
        internal static PeHorizon[] horizonPCS( double[] sph, double[] parm )
        {
            const double GOODE_MAP_HORIZON_SAMPLING_ANGLE = 0.25;


            var cptr = new PeHorizon[1];


            int i;
            double r;
            double d2r;

            double six;
            double increment;
            double lon;
            double y;

            double[] phi = new double[6];
            double[] top = new double[6];
            int[] offset = new int[6];
            int topology_style;
            int halfcycles, shape_sz;
            int inc;
            int step;

            int count;

            double limitb;
            double eps = 2e-7;


            topology_style = (int)( parm[15] + 0.001 );
            if ( topology_style < 0 || topology_style > 2 )
                topology_style = 0;

            if ( topology_style == 0 )
            {
                // Style 0 takes the generic world outline with poles and projects it the same way
                // as the interrupted outline below.
                cptr = PeHorizonPCSrtns.worldPointPolesSetup( GOODE_MAP_HORIZON_SAMPLING_ANGLE, eps );
                // Overwrites the caller's parm[2], so callers see a zero origin after this
                // returns.
                parm[2] = 0.0;
                if ( cptr != null )
                {
                    inc = PePrjGoodeHomolosine.forward( sph, parm, cptr[0].size, cptr[0].coord, null, null );
                }
                return cptr;
            }
            else if ( topology_style == 1 )
            {
                // For each segment, phi is the cut meridian, top is the pole longitude where the
                // segment begins, and offset is the shape. An offset of 1 or -1 means a full cut
                // walked from the north or south pole; 2 or -2 means a notch from that pole to the
                // equator and back. Style 1 starts on the south pole at -160 degrees, goes up the
                // -180 edge, crosses the north pole to a notch at -40, goes down the +180 edge,
                // then returns along the south pole through notches at 80, -20 and -100.
                phi[0] = -Math.PI; top[0] = -160d * PeDefs.PE_PI180; offset[0] = -1;
                phi[1] = -40d * PeDefs.PE_PI180; top[1] = -100d * PeDefs.PE_PI180; offset[1] = 2;
                phi[2] = Math.PI; top[2] = 30d * PeDefs.PE_PI180; offset[2] = 1;
                phi[3] = 80d * PeDefs.PE_PI180; top[3] = 140d * PeDefs.PE_PI180; offset[3] = -2;
                phi[4] = -20d * PeDefs.PE_PI180; top[4] = 20d * PeDefs.PE_PI180; offset[4] = -2;
                phi[5] = -100d * PeDefs.PE_PI180; top[5] = -60d * PeDefs.PE_PI180; offset[5] = -2;
            }
            else if ( topology_style == 2 )
            {
                // Style 2 uses the same six-segment layout, with northern notches at -100 and 60
                // degrees and southern notches at 100 and -60 degrees.
                phi[0] = -Math.PI; top[0] = -110d * PeDefs.PE_PI180; offset[0] = -1;
                phi[1] = -100d * PeDefs.PE_PI180; top[1] = -140d * PeDefs.PE_PI180; offset[1] = 2;
                phi[2] = 60d * PeDefs.PE_PI180; top[2] = -10d * PeDefs.PE_PI180; offset[2] = 2;
                phi[3] = Math.PI; top[3] = 130d * PeDefs.PE_PI180; offset[3] = 1;
                phi[4] = 100d * PeDefs.PE_PI180; top[4] = 140d * PeDefs.PE_PI180; offset[4] = -2;
                phi[5] = -60d * PeDefs.PE_PI180; top[5] = 20d * PeDefs.PE_PI180; offset[5] = -2;
            }

            d2r = PeDefs.PE_PI180;
            // Here r stays in degrees and is used for point counts; increment is the same step in
            // radians.
            r = GOODE_MAP_HORIZON_SAMPLING_ANGLE;

            six = eps;
            increment = d2r * r;

            cptr = new PeHorizon[1];

            // With r = 0.25 this is 11 + 719 * 2 + 359 * 8 = 4321 points. The count holds for both
            // styles, since each has two full cuts and four notches.
            shape_sz = 11                                            /* 6 starts, 4 equator points, 1 closing point */
                + ( (int)( 180d / r + 0.5 - 1d ) ) * 2               /* 2 pole-to-pole cuts */
                + ( (int)( 90d / r + 0.5 - 1d ) ) * 8                /* 4 pole-to-equator-and-back cuts */
                ;

            if ( cptr != null )
            {
                cptr[0] = new PeHorizon();
                cptr[0].nump = 1;
                cptr[0].kind = PeDefs.PE_HORIZON_LINE;
                cptr[0].inclusive = 1;
                cptr[0].replicate = 0;
                cptr[0].size = shape_sz;
                cptr[0].coord = new double[cptr[0].size,2];
                if ( cptr[0].coord != null )
                {
                    count = 0;
                    for ( i = 0; i < 6; i++ )
                    {

                        // top
                        if ( offset[i] > 0 )
                        {
                            // A positive offset starts on the north pole, a negative one on the
                            // south pole.
                            limitb = PeDefs.PE_PI2;
                        }
                        else
                        {
                            limitb = -PeDefs.PE_PI2;
                        }

                        cptr[0].coord[count,0] = ( top[i] );
                        cptr[0].coord[count,1] = limitb;
                        count++;

                        switch ( offset[i] )
                        {

                            case 1:
                                // (int)(720 + 0.5 - 1) = 719 steps, running from 89.75 down to
                                // -89.75 degrees so that neither pole point is repeated.
                                halfcycles = (int)( 180d / r + 0.5 - 1d );          // 180 increments
                                lon = phi[i] - six;
                                for ( step = 1; step <= halfcycles; step++, count++ )
                                {
                                    y = limitb - step * increment;
                                    cptr[0].coord[count,0] = lon;
                                    cptr[0].coord[count,1] = y;
                                }

                                break;

                            case -1:

                                halfcycles = (int)( 180d / r + 0.5 - 1d );          // 180 increments

                                lon = phi[i] + six;
                                for ( step = 1; step <= halfcycles; step++, count++ )
                                {
                                    y = limitb + step * increment;
                                    cptr[0].coord[count,0] = lon;
                                    cptr[0].coord[count,1] = y;
                                }
                                break;

                            case 2:

                                // 359 steps each way. The phi - 2e-7 side goes from 89.75 down to
                                // 0.25 degrees, then comes the equator point on phi itself, then
                                // the phi + 2e-7 side goes from 0.25 back up to 89.75.
                                halfcycles = (int)( 90d / r + 0.5 - 1d );

                                lon = phi[i] - six;
                                for ( step = 1; step <= halfcycles; step++, count++ )
                                {
                                    y = limitb - step * increment;
                                    cptr[0].coord[count,0] = lon;
                                    cptr[0].coord[count,1] = y;
                                }

                                cptr[0].coord[count,0] = ( phi[i] );
                                cptr[0].coord[count,1] = ( 0.0 );
                                count++;

                                lon = phi[i] + six;
                                for ( step = 1; step <= halfcycles; step++, count++ )
                                {
                                    y = step * increment;
                                    cptr[0].coord[count,0] = lon;
                                    cptr[0].coord[count,1] = y;
                                }

                                break;

                            case -2:

                                // The same notch taken from the south pole: up on the phi + 2e-7
                                // side and back down on the phi - 2e-7 side.
                                halfcycles = (int)( 90d / r + 0.5 - 1d );
                                lon = phi[i] + six;
                                for ( step = 1; step <= halfcycles; step++, count++ )
                                {
                                    y = limitb + step * increment;
                                    cptr[0].coord[count,0] = lon;
                                    cptr[0].coord[count,1] = y;
                                }

                                cptr[0].coord[count,0] = ( phi[i] );
                                cptr[0].coord[count,1] = ( 0.0 );
                                count++;

                                lon = phi[i] - six;
                                for ( step = 1; step <= halfcycles; step++, count++ )
                                {
                                    y = -step * increment;
                                    cptr[0].coord[count,0] = lon;
                                    cptr[0].coord[count,1] = y;
                                }

                                break;

                        }

                    }
                    // The closing point repeats the first segment's start so the line closes;
                    // count is 4320 here, the last index of the 4321-point array.
                    cptr[0].coord[count,0] = ( top[0] );
                    cptr[0].coord[count,1] = ( offset[0] > 0 ) ? ( PeDefs.PE_PI2 ) : ( -PeDefs.PE_PI2 );


                }
                else
                {
                    cptr = null;
                }
            }

            // Zeroes the caller's parm[2] so the forward projection uses the fixed longitudes
            // above as they stand.
            parm[2] = 0.0;
            if ( cptr != null )
            {
                // Runs the Goode Homolosine forward routine over the outline's coordinates.
                inc = PePrjGoodeHomolosine.forward( sph, parm, cptr[0].size, cptr[0].coord, null, null );
            }


            return cptr;
        }


        /// <summary>
        /// Fills parameter slots 0, 1, 15 and 2 and returns 4, the number of slots set; slot 15 is
        /// the one later read as topology_style.
        /// </summary>
        internal static int defaults( PeParameter[] parms )
        {

            parms[0] = PeParmList.getParameter( 100001 );
            parms[1] = PeParmList.getParameter( 100002 );

            parms[15] = PeParmList.getParameter( 100036 );

            parms[2] = PeParmList.getParameter( 100010 );
            return 4;


        }

        /// <summary>
        /// Reports both poles as lines on the PCS edge and the map as the whole world. The horizon
        /// edge is duplicated only for the interrupted styles 1 and 2. central_meridian is parm[2]
        /// divided by ang, so 0.785398 with an ang of 0.0174533 gives 45.
        /// </summary>
        internal static int pcsinfo( PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm )
        {

            int topology_style;
            double center;

            pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
            pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
            pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
            pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;

            topology_style = (int)( parm[15] + 0.001 );
            if ( topology_style < 0 || topology_style > 2 )
                topology_style = 0;


            pcsinfo.is_horizon_edge_duplicated = ( topology_style == 0 ) ? false : true;

            pcsinfo.is_entire_world = true;

            pcsinfo.is_central_meridian_vertical = false;


            center = parm[2];
            pcsinfo.central_meridian = center / ang;

            return 0;
        }

        /// <summary>
        /// Residual of the equation 2x + sin(2x) = args[0]; it is zero at the root, for example x =
        /// 0 when args[0] is 0.
        /// </summary>
        private static double fun( double x, double[] args )
        {
            return ( 2.0 * x + Math.Sin( 2.0 * x ) - args[0] );
        }

        /// <summary>
        /// Table entry binding id 43059 to this class's routines, with the two null slots left
        /// empty.
        /// </summary>
        internal static PeHorzListEntry vector = new PeHorzListEntry
            (
                43059,
                horizonGCS,
                horizonPCS,
                null,
                null,
                defaults,
                pcsinfo
            );
    }
}
