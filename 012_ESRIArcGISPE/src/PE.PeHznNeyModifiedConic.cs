/*
 * Builds the horizon data for Ney's Modified Conic (id 43062) from the two standard parallels in
 * parm[3] and parm[4]. Each routine separates three kinds of input. Both parallels at the same
 * pole form a polar cap sized from parm[5]. Parallels of equal size and opposite sign, or either
 * one at a pole otherwise, give no horizon: null from the builders, -1 from pcsinfo. In the
 * general case every longitude is kept and latitude is cut at the mean parallel plus or minus a
 * half width that grows with that mean. horizonPCS draws the same bounds as a line or circle, sets
 * parm[2] to 0 in the caller's array and projects with the Ney forward routine.
 */
using System;
using ESRI.ArcGIS;

namespace ESRI.ArcGIS.PE
{
    internal class PeHznNeyModifiedConic
    {
        /*--------------------------------------------------------------*/

        /* 43062  Ney's Modified Conic  */

        /*--------------------------------------------------------------*/


        internal static PeHorizon[] horizonGCS( double[] sph, double[] parm )
        {
            // Returns a one-entry rectangle in radians spanning slightly more than ±360 degrees of
            // longitude, or null for the unsupported parallel pairs.
            var cptr = new PeHorizon[1];
            PeHorizon[] cptr2;
            double tlat;
            double bdry;
            double center, halfwid;
            double lon;

            double slat1, slat2;
            double la2;

            double pi;

            double d2r;

            double tol;

            // The same value as Math.PI.
            pi = 3.141592653589793;
            d2r = PeDefs.PE_PI180;

            tlat = parm[3];
            bdry = parm[4];
            halfwid = parm[5];

            /* make the horizon start at standard lats and
     	       go along the emanating meridian */

            slat1 = tlat;
            slat2 = bdry;

            // Both parallels at the same pole. tol is pi minus 45 degrees times parm[5], clamped
            // to 1..179 degrees. parm[5] = 2 gives 90 degrees, so a north cap covers latitudes 0
            // to 90; parm[5] = 0 gives 180, clamped to 179, so the cap reaches down to -89.
            if ( PeMacros.PE_EQ( slat1, slat2 ) && PeMacros.PE_EQ( PeMacros.PE_ABS( slat1 ), pi / 2d ) )
            {

                /* the special case where slat1 == slat2 == +-90 */
                /* make a complete circle so the horizon is 360 degrees */

                /* angular slop for horizon, as we do it in radians */
                tol = pi - 45d * d2r * halfwid;
                tol = ( tol > ( pi - d2r ) ) ? ( pi - d2r ) : tol;
                tol = ( tol < d2r ) ? d2r : tol;

                // The rectangle runs from the pole tol radians toward the other pole. slat1 and
                // la2 take the lower and upper bound, so coord[0] always holds the lower latitude.
                if ( slat1 > 0 )
                {
                    la2 = pi / 2d;
                    slat1 = pi / 2d - tol;
                }
                else
                {
                    la2 = -pi / 2d + tol;
                    slat1 = -pi / 2d;
                }
                cptr = new PeHorizon[1];

                if ( cptr != null )
                {
                    cptr[0] = new PeHorizon();
                    cptr[0].nump = 1;
                    cptr[0].kind = PeDefs.PE_HORIZON_RECT;
                    cptr[0].inclusive = 1;
                    cptr[0].replicate = 0;
                    cptr[0].size = 2;
                    cptr[0].coord = new double[cptr[0].size,2];
                    if ( cptr[0].coord != null )
                    {

                        cptr[0].coord[0, 0] = -2d * pi - 2e-7;
                        cptr[0].coord[0, 1] = slat1;

                        cptr[0].coord[1, 0] = 2d * pi + 2e-7;
                        cptr[0].coord[1, 1] = la2;


                    }
                    else
                    {
                        cptr = null;
                    }
                }
            }
            else if ( PeMacros.PE_EQ( slat1, -slat2 ) )
            {
                // Opposite parallels such as 30 and -30 degrees get no horizon; pcsinfo returns -1
                // for the same inputs.
                cptr = null;
            }
            else if ( PeMacros.PE_EQ( PeMacros.PE_ABS( slat1 ), pi / 2d ) || PeMacros.PE_EQ( PeMacros.PE_ABS( slat2 ), pi / 2d ) )
            {

                // One parallel at a pole, without the other matching it, also gets no horizon.
                cptr = null;
            }
            else
            {
                /* the general case */
                /* set center along the Prime meridian */

                /* discontinuities, and singularity exists at +-90 */
                double vb;
                int sign;

                // sign follows the parallel farther from the equator, so parallels of 20 and -50
                // degrees give -1.
                if ( PeMacros.PE_ABS( slat1 ) > PeMacros.PE_ABS( slat2 ) )
                    sign = (int)PeMacros.PE_SGN( 1d, slat1 );
                else
                    sign = (int)PeMacros.PE_SGN( 1d, slat2 );


                // halfwid is recomputed here without parm[5]: 89 degrees plus 46 degrees scaled by
                // |center| / 90. For parallels 40 and 60, center is 50 and halfwid is about
                // 114.56, so a northern case covers -64.56 to 90 degrees.
                center = ( slat1 + slat2 ) / 2d;
                halfwid = pi / 2d - d2r + 46d * d2r * PeMacros.PE_ABS( center ) / ( pi / 2d );

                if ( sign == +1 )
                {
                    la2 = pi / 2d; vb = center - halfwid;
                }
                else
                {
                    la2 = center + halfwid; vb = -pi / 2d;
                }

                lon = 0d;

                cptr = new PeHorizon[1];


                if ( cptr != null )
                {
                    cptr[0] = new PeHorizon();
                    cptr[0].nump = 1;
                    cptr[0].kind = PeDefs.PE_HORIZON_RECT;
                    cptr[0].inclusive = 1;
                    // lon is 0, so replicate is 0.
                    cptr[0].replicate = (int)lon;
                    cptr[0].size = 2;
                    cptr[0].coord = new double[cptr[0].size,2];

                    if ( cptr[0].coord != null )
                    {

                        cptr[0].coord[0, 0] = ( -2.0 * pi - 2e-7 );
                        cptr[0].coord[0, 1] = vb;

                        cptr[0].coord[1, 0] = ( 2.0 * pi + 2e-7 );
                        cptr[0].coord[1, 1] = la2;


                    }
                    else
                    {
                        cptr = null;
                    }
                }
            }

            cptr2 = cptr;
            return cptr2;
        }

        /// <summary>
        /// Returns one inclusive line horizon projected into PCS, or null for the same parallel
        /// pairs that give no GCS horizon.
        /// </summary>
        internal static PeHorizon[] horizonPCS( double[] sph, double[] parm )
        {
            var cptr = new PeHorizon[1];
            PeHorizon[] cptr2;
            double tlat;
            double bdry;
            double center, halfwid;
            double lon;
            double sampling;

            double slat1, slat2;

            double pi;

            double d2r;


            d2r = PeDefs.PE_PI180;
            sampling = 0.25;

            int i;
            pi = 3.141592653589793;

            tlat = parm[3];
            bdry = parm[4];
            halfwid = parm[5];

            /* make the horizon start at standard lats and
	         go along the emanating meridian */
            slat1 = tlat;
            slat2 = bdry;

            if ( PeMacros.PE_EQ( slat1, slat2 ) && PeMacros.PE_EQ( PeMacros.PE_ABS( slat1 ), pi / 2d ) )
            {
                double mercy;

                /* the special case where slat1 == slat2 == +-90 */
                /* make a complete circle so the horizon is 360 degrees */

                /* angular slop for horizon, as we do it in radians */
                mercy = pi - 45d * d2r * halfwid;
                mercy = ( mercy > ( pi - d2r ) ) ? ( pi - d2r ) : mercy;
                mercy = ( mercy < d2r ) ? d2r : mercy;

                // Same pole-cap case as horizonGCS, with mercy computed like tol; here circleSetup
                // builds the outline from slat1 and mercy at 0.25 degree sampling.
                cptr = PeHorizonPCSrtns.circleSetup( sph[0], 0d, 0d, slat1, mercy, sampling );
            }
            else if ( PeMacros.PE_EQ( slat1, -slat2 ) )
            {
                cptr = null;
            }
            else if ( PeMacros.PE_EQ( PeMacros.PE_ABS( slat1 ), pi / 2d ) || PeMacros.PE_EQ( PeMacros.PE_ABS( slat2 ), pi / 2d ) )
            {

                cptr = null;
            }
            else
            {
                int sign;

                /* the general case */
                /* set center along the Prime meridian */

                /* discontinuities, and singularity exists at +-90 */

                double top;
                int size;
                int point;
                double delta_angle;
                double x, y;

                if ( PeMacros.PE_ABS( slat1 ) > PeMacros.PE_ABS( slat2 ) )
                {
                    sign = (int)PeMacros.PE_SGN( 1, slat1 );
                }
                else
                {
                    sign = (int)PeMacros.PE_SGN( 1, slat2 );

                }


                center = ( slat1 + slat2 ) / 2.0;
                halfwid = pi / 2d - d2r + 46d * d2r * PeMacros.PE_ABS( center ) / ( pi / 2d );

                lon = 0.0;
                // top is the cut latitude on the GCS rectangle's open side: center - halfwid for
                // sign +1 (-64.56 degrees for parallels 40 and 60) and center + halfwid for -1.
                top = center - halfwid * sign;

                cptr = new PeHorizon[1];

                if ( cptr != null )
                {
                    // 1440 steps of 0.25 degrees plus a closing point, 1441 points in all.
                    size = (int)( 360d / sampling + 0.5 ) + 1;

                    cptr[0] = new PeHorizon();
                    cptr[0].nump = 1;
                    cptr[0].kind = PeDefs.PE_HORIZON_LINE;
                    cptr[0].inclusive = 1;
                    cptr[0].replicate = (int)lon;
                    cptr[0].size = size;
                    cptr[0].coord = new double[size,2];

                    if ( cptr[0].coord != null )
                    {
                        // For sign +1 the line starts at longitude pi and steps by -0.25 degrees
                        // to -179.75 at point 1439; the final point copies the first. For -1 the
                        // longitudes are mirrored.
                        cptr[0].coord[0,0] = ( pi * sign );
                        cptr[0].coord[0,1] = top;

                        delta_angle = d2r * sampling;

                        for ( point = 1; point < size - 1; point++ )
                        {
                            x = ( pi - point * delta_angle ) * sign;
                            y = top;
                            cptr[0].coord[point,0] = x;
                            cptr[0].coord[point,1] = y;
                        }

                        cptr[0].coord[point,0] = cptr[0].coord[0,0];
                        cptr[0].coord[point,1] = top;
                    }
                    else
                    {
                        cptr = null;
                    }
                }
            }

            /* now project the horizon into pcs */
            if ( cptr != null )
            {
                // Zeroes the caller's parm[2] before projecting, so the outline is taken around a
                // zero central meridian. The branches that return null leave parm[2] as it was.
                parm[2] = 0.0;
                i = PePrjNeyModifiedConic.forward( sph, parm, cptr[0].size, cptr[0].coord, null, null );
            }

            cptr2 = cptr;
            return cptr2;
        }

        /// <summary>
        /// Fills slots 0, 1, 5, 2, 6, 3 and 4 and returns 7; slots 3, 4 and 5 are the ones the
        /// horizon routines read.
        /// </summary>
        internal static int defaults( PeParameter[] parms )
        {

            parms[0] = PeParmList.getParameter( 100001 );
            parms[1] = PeParmList.getParameter( 100002 );
            parms[5] = PeParmList.getParameter( 100003 );
            parms[2] = PeParmList.getParameter( 100010 );

            parms[6] = PeParmList.getParameter( 100021 );
            parms[3] = PeParmList.getParameter( 100025 );
            parms[4] = PeParmList.getParameter( 100026 );


            return 7;
        }

        /// <summary>
        /// Reports pole locations for the same cases the horizon builders handle. When no horizon
        /// exists it returns -1 and leaves the central meridian fields unset; otherwise it returns
        /// 0. The map is never reported as the whole world.
        /// </summary>
        internal static int pcsinfo( PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm )
        {

            double cent, tlat, bdry;
            double pi;


            tlat = parm[3];
            bdry = parm[4];


            pcsinfo.is_horizon_edge_duplicated = false;
            pcsinfo.is_entire_world = false;

            pi = Math.PI;

            /* the special case where slat1 == slat2 == +-90 */
            if ( PeMacros.PE_EQ( tlat, bdry ) && PeMacros.PE_EQ( PeMacros.PE_ABS( tlat ), pi / 2d ) )
            {

                // Pole-cap case: the pole the parallels sit on is inside, and the other pole is
                // outside with no geometry.
                pcsinfo.is_horizon_convex_hull = true;

                if ( tlat > 0.0 )
                {
                    pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                    pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                    pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
                }
                else
                {
                    pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                    pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
                    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                    pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                }

            }
            else if ( PeMacros.PE_EQ( tlat, -bdry ) )
            {
                // not possible
                return -1;

            }
            else if ( PeMacros.PE_EQ( PeMacros.PE_ABS( tlat ), pi / 2d ) || PeMacros.PE_EQ( PeMacros.PE_ABS( bdry ), pi / 2d ) )
            {
                // not possible        
                return -1;

            }
            else
            {
                // Same sign rule as the horizon builders, so the pole on the side of the parallel
                // farther from the equator is inside and the other is outside.
                int sign;
                /* 90 degrees is excluded because of
                   discontinuities, and singularity
                */

                if ( PeMacros.PE_ABS( tlat ) > PeMacros.PE_ABS( bdry ) )
                {
                    sign = (int)PeMacros.PE_SGN( 1d, tlat );
                }
                else
                {
                    sign = (int)PeMacros.PE_SGN( 1d, bdry );


                }

                if ( sign == 1 )
                {
                    pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                    pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                    pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
                }
                else
                {
                    pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                    pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
                    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                    pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                }
                pcsinfo.is_horizon_convex_hull = true;
                // Only the general case asks for densification; the pole-cap case leaves that
                // field untouched.
                pcsinfo.is_densification_needed = true;
            }

            pcsinfo.is_central_meridian_vertical = true;

            cent = parm[2];
            // central_meridian is parm[2] divided by ang.
            pcsinfo.central_meridian = cent / ang;

            return 0;
        }

        /// <summary>
        /// Table entry binding id 43062 to this class's routines, with the two null slots left
        /// empty.
        /// </summary>
        internal static PeHorzListEntry vector = new PeHorzListEntry
            (
                43062,
                horizonGCS,
                horizonPCS,
                null,
                null,
                defaults,
                pcsinfo
            );
    }
}
