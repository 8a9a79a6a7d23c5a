/*
 * Builds the horizon data for Lambert Azimuthal Equal Area (id 43033). Every routine first asks
 * whether parm[6] lies within 2e-7 of ±90 degrees. In that polar case the GCS horizon is a
 * rectangle that leaves out a 2e-7 radian cap at the opposite pole, and the PCS horizon is a ring
 * of points just inside that pole. Otherwise both horizons come from circleSetup with a 179.75
 * degree limit and 0.25 degree sampling. horizonPCS projects its result with the LAEA forward
 * routine, and pcsinfo places each pole by comparing parm[6] against how far the horizon reaches.
 */
using System;
using System.Linq;
using ESRI.ArcGIS;

namespace ESRI.ArcGIS.PE
{
    internal class PeHznLambertAzimuthalEqualArea
    {
        internal static PeHorizon[] horizonGCS( double[] sph, double[] parm )
        {
            // Returns a one-entry horizon in radians: the polar rectangle built here, or whatever
            // circleSetup returns in the oblique case.
            var cptr = new PeHorizon[1];
            PeHorizon[] cptr2;
            double d2r;
            const double two_pi = 2 * Math.PI;
            double limit;

            var origin_phi = parm[2];
            double obl_ang;

            obl_ang = parm[6];
            // Polar test: obl_ang = 1.5707962 is about 1.3e-7 from pi/2, so it counts as polar.
            if ( Math.PI / 2 - Math.Abs( obl_ang ) < 2e-7 )
            {
                // Longitudes span slightly more than -360 to +360 degrees, so every longitude
                // falls inside.
                var min = -two_pi - 2e-7;
                var max = two_pi + 2e-7;

                double vertical_min, vertical_max;

                // For a north aspect the lower bound is -(pi/2 - 2e-7), which keeps the south pole
                // itself out; a south aspect does the same at the north pole.
                if ( obl_ang > 0.0 )
                {
                    vertical_min = ( -1.5707961267948967 );
                    vertical_max = ( 1.5707963267948966 );

                }
                else
                {
                    vertical_min = ( -1.5707963267948966 );
                    vertical_max = ( 1.5707961267948967 );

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
                    cptr[0].coord = new double[cptr[0].size, 2];
                    if ( cptr[0].coord != null )
                    {

                        cptr[0].coord[0, 0] = min;
                        cptr[0].coord[0, 1] = vertical_min;

                        cptr[0].coord[1, 0] = max;
                        cptr[0].coord[1, 1] = vertical_max;

                    }
                    else
                    {
                        cptr = null;
                    }
                }
            }
            else
            {
                d2r = PeDefs.PE_PI180;
                // 179.75 degrees in radians, stopping 0.25 degrees short of the full 180.
                limit = 179.75 * d2r;
                cptr = PeHorizonGCSrtns.circleSetup( sph[0], 0, origin_phi, obl_ang, limit, 0.25 );
            }

            cptr2 = cptr;
            return cptr2;
        }


        /// <summary>
        /// Same split as horizonGCS, except the polar case builds a closed line instead of a
        /// rectangle. Either result then goes through the forward projection with parm unchanged,
        /// including parm[2].
        /// </summary>
        internal static PeHorizon[] horizonPCS( double[] sph, double[] parm )
        {
            var cptr = new PeHorizon[1];
            PeHorizon[] cptr2;


            double r;
            double d2r;
            double inc_phi;
            double limit;



            double origin_phi;
            double obl_ang;

            origin_phi = parm[2];
            obl_ang = parm[6];
            if ( Math.PI / 2 - Math.Abs( obl_ang ) < 2e-7 )
            {
                int point;
                double x;

                double sign;
                double y_const;
                double delta_angle;
                int nsteps;
                r = 0.25;
                sign = PeMacros.PE_SGN( 1, obl_ang );
                // A latitude about 2e-7 inside the opposite pole: for sign +1 it is roughly -(pi/2
                // - 2e-7).
                y_const = -1.5707961267948964 * sign;
                // (int)(1440 + 0.5) = 1440 samples around the full circle of longitude, plus one
                // closing point, giving 1441.
                nsteps = (int)( 360d / r + 0.5 );

                cptr = new PeHorizon[1];


                if ( cptr != null )
                {
                    cptr[0] = new PeHorizon();
                    cptr[0].nump = 1;
                    cptr[0].kind = PeDefs.PE_HORIZON_LINE;
                    cptr[0].inclusive = 1;
                    cptr[0].replicate = 0;
                    cptr[0].size = nsteps + 1;
                    cptr[0].coord = new double[cptr[0].size, 2];
                    if ( cptr[0].coord != null )
                    {
                        // For sign +1 the longitude starts at pi and drops 0.25 degrees per step
                        // to -179.75 degrees; for -1 it starts at -pi and rises. The last point
                        // copies the first to close the ring.
                        x = Math.PI * PeMacros.PE_SGN( 1, obl_ang );
                        d2r = PeDefs.PE_PI180;
                        delta_angle = d2r * ( -PeMacros.PE_SGN( r, obl_ang ) );
                        for ( point = 0; point < nsteps; point++ )
                        {
                            cptr[0].coord[point, 0] = x;
                            cptr[0].coord[point, 1] = y_const;
                            x = x + delta_angle;
                        }
                        cptr[0].coord[point, 0] = cptr[0].coord[0, 0];
                        cptr[0].coord[point, 1] = cptr[0].coord[0, 1];
                    }
                    else
                    {
                        cptr = null;
                    }
                }
            }
            else
            {
                d2r = PeDefs.PE_PI180;
                limit = 179.75 * d2r;
                // Same limit and sampling as the GCS horizon, but built by the PCS helper.
                cptr = PeHorizonPCSrtns.circleSetup( sph[0], 0, origin_phi, obl_ang, limit, 0.25 );
            }

            if ( cptr != null )
            {
                // Converts the horizon coordinates with the LAEA forward routine.
                inc_phi = PePrjLambertAzimuthalEqualArea.forward( sph, parm, cptr[0].size, cptr[0].coord, null, null );
            }

            cptr2 = cptr;
            return cptr2;
        }


        /// <summary>
        /// Fills slots 0, 1, 2 and 6 and returns 4; slot 6 is the one the other routines read as
        /// obl_ang.
        /// </summary>
        internal static int defaults( PeParameter[] parms )
        {


            parms[0] = PeParmList.getParameter( 100001 );
            parms[1] = PeParmList.getParameter( 100002 );

            parms[2] = PeParmList.getParameter( 100010 );

            parms[6] = PeParmList.getParameter( 100021 );

            return 4;


        }

        /// <summary>
        /// Sets pole locations by comparing |obl_ang| with how far the horizon reaches past a
        /// hemisphere. In the oblique case the limit is 179.75 degrees, leaving a margin of 89.75
        /// once the hemisphere is removed. An obl_ang of 45 degrees is below that margin, so both
        /// poles are inside; 89.9 degrees is above it, so the north pole is inside and the south
        /// pole outside.
        /// </summary>
        internal static int pcsinfo( PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm )
        {


            double cent, obl_ang;
            double limit;

            obl_ang = parm[6];
            pcsinfo.is_horizon_edge_duplicated = false;
            pcsinfo.is_horizon_convex_hull = true;

            // get the angle of the horizon from the pole
            if ( Math.PI / 2 - Math.Abs( obl_ang ) < 2e-7 )
            {
                // Polar case: limit is pi - 2e-7 minus the aspect's distance from exactly ±90, so
                // it is pi - 2e-7 for obl_ang = pi/2.
                limit = ( Math.PI - 2e-7 ) - Math.Abs( Math.PI / 2 - Math.Abs( obl_ang ) );
                pcsinfo.is_entire_world = true;
            }
            else
            {
                // 179.75 degrees exceeds 179, so the oblique case also reports the whole world.
                limit = PeMacros.PE_DEG_TO_RAD( 179.75 );

                // If the region is greater than 179 degrees.
                pcsinfo.is_entire_world = limit > PeMacros.PE_DEG_TO_RAD( 179d );
            }

            // If the region is greater than a hemisphere.
            if ( limit > Math.PI / 2 )
            {
                // limit becomes the margin beyond a hemisphere; an aspect latitude below it leaves
                // both poles within the horizon.
                limit = limit - Math.PI / 2;
                if ( Math.Abs( obl_ang ) < limit )
                {
                    pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                    pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                    pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                }
                else if ( PeMacros.PE_EQ( Math.Abs( obl_ang ), limit ) )
                {
                    // When |obl_ang| equals the margin, the pole on the aspect's side is inside
                    // and the other lies on the edge.
                    if ( obl_ang > 0.0 )
                    {
                        pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                        pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                        pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
                        pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                    }
                    else
                    {
                        pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
                        pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                        pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
                        pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                    }
                }
                else if ( obl_ang > 0.0 )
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
            else if ( PeMacros.PE_EQ( limit, Math.PI / 2 ) )
            {
                // A horizon of exactly one hemisphere puts both poles on the edge for an
                // equatorial aspect; any other aspect has one pole inside and one outside.
                if ( PeMacros.PE_ZERO( obl_ang ) )
                {
                    pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
                    pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
                    pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                }
                else if ( obl_ang > 0.0 )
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
            else
            {
                // A horizon smaller than a hemisphere: limit becomes its shortfall from 90
                // degrees. An aspect latitude below that leaves both poles outside, and an equal
                // one puts the near pole on the edge.
                limit = Math.PI / 2 - limit;
                if ( Math.Abs( obl_ang ) < limit )
                {
                    pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                    pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
                    pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                    pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
                }
                else if ( PeMacros.PE_EQ( Math.Abs( obl_ang ), limit ) )
                {
                    if ( obl_ang > 0.0 )
                    {
                        pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
                        pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                        pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                        pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
                    }
                    else
                    {
                        pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.OUTSIDE_PCS;
                        pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.NONE;
                        pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
                        pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
                    }
                }
                else if ( obl_ang > 0.0 )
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
            // The central meridian is reported as vertical here, and its value is parm[2] divided
            // by ang.
            pcsinfo.is_central_meridian_vertical = true;

            cent = parm[2];
            pcsinfo.central_meridian = cent / ang;

            return 0;
        }

        /// <summary>
        /// Table entry binding id 43033 to this class's routines.
        /// </summary>
        internal static PeHorzListEntry vector = new PeHorzListEntry
            (
                43033,
                horizonGCS,
                horizonPCS,
                null, null,
                defaults,
                pcsinfo
            );



    }
}
