/*
 * Supplies horizon and parameter callbacks for three projections, and each class registers its
 * callbacks in a static PeHorzListEntry along with a numeric code and two null raster slots.
 * Geographic horizons built here are in radians and consist of one PeHorizon holding two corner
 * points, plus a replicate code chosen from where the normalized central meridian falls. Projected
 * horizons are built in one of two ways. The two Mercator classes compute two corners directly in
 * projected units, while the transverse Mercator class builds a geographic ring and
 * forward-projects it in place. The defaults callbacks fill slots of a caller-supplied parameter
 * array and return how many they set, the info callbacks fill a PePCSInfo, and PeHTTransformations
 * runs a PeAdjhcs method's forward or inverse function over a coordinate array.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// Horizon callbacks that send spheres to the Gauss-Kruger routines and handle ellipsoids with
    /// an 80-degree band around the central meridian.
    /// </summary>
    class PeHznTransverseMercatorComplex
    {
        /// <summary>
        /// Registration record under code 43056; both raster horizon slots are null, so only the
        /// vector GCS and PCS horizons are provided.
        /// </summary>
        static internal PeHorzListEntry vector = new PeHorzListEntry(
            43056,  /* Code */
            new PeHorizonFunction(horizonGCS),   /* function horizonGCS is below */
            new PeHorizonFunction(horizonPCS),   /* function horizonPCS is below */
            null,
            null,
            new PePCSDefaultsFunction(defaults),
            new PePCSInfoFunction(pcsinfo));

        /*
        ** Geographic Horizons
        */

        static internal PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            PeHorizon[] hznarray = null;
            // PE_SPHERE tests this value to choose between delegating to Gauss-Kruger and building
            // the ellipsoidal band below.
            var a = sph[1]; /* Eccentricity */
            if (PeMacros.PE_SPHERE(a))
            {
                // A sphere reuses the Gauss-Kruger geographic horizon unchanged, so its shape and
                // replicate code come from that routine.
                hznarray = PeHznGaussKruger.horizonGCS(sph, parm);
            }
            else
            {
                /* !PE_SPHERE(a) */
                double a0 = sph[0]; /* Semimajor axis of ellipsoid */
                double c  = parm[2];  /* Central meridian */
                var angleConvert = 0.017453292519943295;
                // Half-width of the band in radians: the horizon spans the central meridian plus
                // or minus 80 degrees of longitude.
                var angDiff = 80.0 * angleConvert;
                double minlng, minlat, maxlng, maxlat;
                int replicate;

                /* Handle normalization */
                c = PeMath.delta(c);

                /* Create edges */
                minlng = c - angDiff;
                maxlng = c + angDiff;
                minlat = -89.0 * angleConvert;
                maxlat =  89.0 * angleConvert;

                /* Determine if edges should be replicated */
                if (PeMacros.PE_ABS(c) <= angDiff)
                {
                    // Chosen when the normalized meridian lies within 80 degrees of zero. For
                    // example, c = 30 degrees gives edges from -50 to 110 degrees.
                    replicate = 3;
                }
                else if (c > angDiff)
                {
                    // For example, c = 100 degrees gives edges from 20 to 180 degrees. A value of
                    // c below -80 degrees takes the last branch instead, so c = -100 gives edges
                    // from -180 to -20 with replicate 1.
                    replicate = 2;
                }
                else
                {
                    /* if (c < -angDiff) */
                    replicate = 1;
                }
                
                /* Allocate hznarray */
                hznarray = new PeHorizon[1];
                if (hznarray!=null)
                {
                    hznarray[0] = new PeHorizon();
                    hznarray[0].nump = 1;
                    hznarray[0].kind = 0;
                    hznarray[0].inclusive = 1;
                    hznarray[0].replicate = replicate;
                    hznarray[0].size = 2;
                    // The array is indexed [point, axis], where axis 0 is longitude and axis 1 is
                    // latitude. Point 0 is the lower-left corner and point 1 is the upper-right
                    // corner.
                    hznarray[0].coord = new double[hznarray[0].size,2];
                    if (hznarray[0].coord!=null)
                    {
                        /* Fill in hznarray coordinates */
                        hznarray[0].coord[0,0] = minlng;
                        hznarray[0].coord[0,1] = minlat;
                        hznarray[0].coord[1,0] = maxlng;
                        hznarray[0].coord[1,1] = maxlat;
                    }
                    else
                    {
                        // A null result is how failure reaches the caller, since no error code is
                        // returned.
                        hznarray = null; /* PE_ERROR_GENERAL_FAILURE */
                    }
                }
            }
            // On the sphere path this is whatever Gauss-Kruger returned, which may be null.
            return hznarray;
        }

        /*
        ** Positive Coordinate Horizons
        */

        static internal PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            PeHorizon[] hznarray = null;
            PeHorizon[] hzn      = null;
            var a = sph[1]; /* Eccentricity */
            int npts, k, n, kimax, ret;
            // On a sphere, the projected horizon is the Gauss-Kruger geographic ring reversed and
            // then projected; on an ellipsoid, a fixed ring around longitude zero is built and
            // projected.
            if (PeMacros.PE_SPHERE(a))
            {
                // If this returns null, both nested blocks are skipped and null is returned.
                hzn = PeHznGaussKruger.horizonGCS(sph, parm);
                if (hzn!=null)
                {
                    // The reversed copy keeps the same number of points as the Gauss-Kruger ring.
                    npts = hzn[0].size;
                    hznarray = new PeHorizon[1];
                    if (hznarray != null)
                    {
                        hznarray[0] = new PeHorizon();
                        hznarray[0].nump = 1;
                        // Kind 1 is used for this full point list, whereas every two-corner
                        // horizon in this code uses kind 0.
                        hznarray[0].kind = 1;
                        hznarray[0].inclusive = 1;
                        hznarray[0].replicate = 0;
                        hznarray[0].size = npts;
                        hznarray[0].coord = new double[hznarray[0].size,2];
                        if (hznarray[0].coord!=null)
                        {
                            /* Fill coords in opposite sequence so splitting will not create wrong graphic. */
                            for (n=0, k=npts-1; n<npts; n++, k--)
                            {
                                // k walks backwards while n walks forwards. With npts = 5, output
                                // point 0 takes input point 4, and output point 4 takes input
                                // point 0.
                                hznarray[0].coord[n,0] = hzn[0].coord[k,0];
                                hznarray[0].coord[n,1] = hzn[0].coord[k,1];
                            }
                        }
                        else
                        {
                            hznarray = null; /* PE_ERROR_GENERAL_FAILURE */
                        }
                    }
                    // Drops the references to the temporary Gauss-Kruger horizon now that its
                    // points have been copied.
                    hzn[0].coord = null; /* Free the previously allocated coord array */
                    hzn = null; /* Free the previously allocated array handle */
                }
                if (hznarray!=null)
                {
                    // Converts the reversed geographic ring into projected coordinates in place,
                    // so the returned horizon holds projected values.
                    ret = PePrjGaussKruger.forward(sph, parm, hznarray[0].size, hznarray[0].coord, null, null);
                }
            }
            else
            { /* !PE_SPHERE(a) */
                // Step between ring points, in degrees.
                var inc = 0.1;
                double k1, y;
                double x  = 1.3962634015954636; /* 80.0 longitude */
                double yuse = 1.5533430342749535; /* 89.0 latitude */
                double yuse2 = -1.5533430342749535; /* -89.0 latitude */
                // The four sides total 178 + 160 + 178 + 160 = 676 degrees. At 0.1 degrees per
                // step this gives 6760 points, plus one closing point, for 6761 in all.
                var totalpts = (int)(676.0/inc+0.5)+1;
                
                hznarray = new PeHorizon[1];
                if (hznarray!=null)
                {
                    hznarray[0] = new PeHorizon();
                    hznarray[0].nump = 1;
                    hznarray[0].kind = 1;
                    hznarray[0].inclusive = 1;
                    hznarray[0].replicate = 0;
                    hznarray[0].size = totalpts;
                    hznarray[0].coord = new double[hznarray[0].size,2];
                    if (hznarray[0].coord!=null)
                    {
                        // k1 is the 0.1-degree step in radians.
                        k1 = 0.017453292519943295*inc; /* inc (degs) to rads */
                        x  = 1.3962634015954636; /* 80.0 longitude */
                        yuse = 1.5533430342749535; /* 89.0 latitude */
                        yuse2 = -1.5533430342749535; /* -89.0 latitude */
                        // The first side uses 1780 slots (indices 0 to 1779).
                        kimax = (int)(178.0/inc+0.5);
                        /*
                        ** Upper
                        */
                        hznarray[0].coord[0,0] = x;
                        hznarray[0].coord[0,1] = yuse;
                        // The first side holds longitude at +80 degrees and steps latitude down
                        // from 89 degrees to -88.9 degrees.
                        for (k=1; k<kimax; k++)
                        {
                            y = yuse - k*k1;
                            hznarray[0].coord[k,0] = x;
                            hznarray[0].coord[k,1] = y;
                        }
                        /*
                        ** Right
                        */
                        npts = kimax;
                        // Index 1780 is the corner at (+80, -89) degrees, and npts then becomes
                        // 1781.
                        hznarray[0].coord[npts,0] = x;
                        hznarray[0].coord[npts,1] = yuse2;
                        npts++;
                        // The second side has 1599 more points along latitude -89, with longitude
                        // stepping from 79.9 down to -79.9 degrees.
                        kimax = (int)(160.0/inc+0.5);
                        for (k=1; k<kimax; k++)
                        {
                            y = x - k*k1;
                            hznarray[0].coord[npts,0] = y;
                            hznarray[0].coord[npts,1] = yuse2;
                            npts++;
                        }
                        /*
                        ** Lower
                        */
                        hznarray[0].coord[npts,0] =-x;
                        // Index 3380 is the corner at (-80, -89) degrees.
                        hznarray[0].coord[npts,1] = yuse2;
                        npts++;
                        kimax = (int)(178.0/inc+0.5);
                        // The third side holds longitude at -80 degrees and climbs latitude from
                        // -88.9 to 88.9 degrees, ending with npts at 5160.
                        for (k=1; k<kimax; k++)
                        {
                            y = yuse2 + k*k1;
                            hznarray[0].coord[npts,0] =-x;
                            hznarray[0].coord[npts,1] = y;
                            npts++;
                        }
                        /*
                        ** Left
                        */
                        hznarray[0].coord[npts,0] =-x;
                        // Index 5160 is the corner at (-80, 89) degrees.
                        hznarray[0].coord[npts,1] = yuse;
                        npts++;
                        kimax = (int)(160.0/inc+0.5);
                        // The fourth side runs along latitude 89 degrees, with longitude going
                        // from -79.9 to 79.9 degrees and npts ending at 6760.
                        for (k=1; k<kimax; k++)
                        {
                            y =-x + k*k1;
                            hznarray[0].coord[npts,0] = y;
                            hznarray[0].coord[npts,1] = yuse;
                            npts++;
                        }
                        // Index 6760 is totalpts - 1, so copying point 0 here both closes the ring
                        // and fills the array exactly.
                        hznarray[0].coord[npts,0] = hznarray[0].coord[0,0]; /* Close the ring */
                        hznarray[0].coord[npts,1] = hznarray[0].coord[0,1];
                        // This writes into the caller's parameter array, so parm[2] is still zero
                        // after return. The ring is then projected as if centred on longitude
                        // zero, which matches its ±80-degree layout.
                        parm[2] = 0.0; /* Force central meridian to zero */
                        // Projects all 6761 geographic points in place with this projection's own
                        // forward routine.
                        ret = PePrjTransverseMercatorComplex.forward(sph, parm, hznarray[0].size, hznarray[0].coord, null, null);
                    }
                    else
                    {
                        hznarray = null; /* PE_ERROR_GENERAL_FAILURE */
                    }
                }
            }
            return hznarray;
        }

        /// <summary>
        /// Fills slots 0, 1, 2, 5 and 6 of the caller's array in any order and leaves the other
        /// slots untouched. The return value counts the five slots set.
        /// </summary>
        static internal int defaults(PeParameter[] parms)
        {
            parms[0] = PeParmList.getParameter(100001);
            parms[1] = PeParmList.getParameter(100002);
            parms[5] = PeParmList.getParameter(100003);
            parms[2] = PeParmList.getParameter(100010);
            parms[6] = PeParmList.getParameter(100021);
            return 5; /* Total number of parameters */
        }

        /// <summary>
        /// Sets the pole flags and whole-world flags from whether the spheroid is a sphere, and on
        /// both paths marks the central meridian as vertical.
        /// </summary>
        static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            var a = sph[1];
            if (PeMacros.PE_SPHERE(a))
            {
                // Spheres get pole location 2 and geometry 1 and are marked as covering the entire
                // world with a convex horizon; ellipsoids get zeros and false instead.
                pcsinfo.north_pole_location = 2;
                pcsinfo.north_pole_geometry = 1;
                pcsinfo.south_pole_location = 2;
                pcsinfo.south_pole_geometry = 1;
                pcsinfo.is_horizon_convex_hull = true;
                pcsinfo.is_entire_world = true;
            }
            else
            {
                pcsinfo.north_pole_location = 0;
                pcsinfo.north_pole_geometry = 0;
                pcsinfo.south_pole_location = 0;
                pcsinfo.south_pole_geometry = 0;
                pcsinfo.is_horizon_convex_hull = false;
                pcsinfo.is_entire_world = false;
            }
            pcsinfo.is_central_meridian_vertical = true;
            // Dividing by ang rescales the stored angle. For example, parm[2] = pi/2 with ang =
            // pi/180 reports 90.
            pcsinfo.central_meridian = parm[2] / ang;
            return 0;
        }
    }

    #region PeHznMercatorAuxiliarySphere.cs

    /// <summary>
    /// Horizon callbacks for the auxiliary-sphere Mercator, where parm[12] selects how the
    /// ellipsoid is reduced to a sphere.
    /// </summary>
    class PeHznMercatorAuxiliarySphere
    {
	    /// <summary>
	    /// Registration record under code 43104, with null raster horizon slots.
	    /// </summary>
	    static internal PeHorzListEntry vector = new PeHorzListEntry(
                                                                     43104,  /* Code */
                                                                     new PeHorizonFunction(horizonGCS),   /* function horizonGCS is below */
                                                                     new PeHorizonFunction(horizonPCS),   /* function horizonPCS is below */
                                                                     null,
                                                                     null,
                                                                     new PePCSDefaultsFunction(defaults),
                                                                     new PePCSInfoFunction(pcsinfo));

        /*
        ** Geographic Horizons
        */

        static internal PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
	        PeHorizon[] hznarray = null;
	        double a  = sph[1]; /* Eccentricity */
	        double cm = parm[2];  /* Central meridian */
	        var twopi = 6.283185307179586;
	        var angleConvert = 0.017453292519943295;
            double minlng = 0.0, minlat;
            double maxlng = 0.0;
            // This stays 0, as do both longitude edges, only when cm1 matches none of the three
            // branches below, which requires cm1 to be NaN.
            int replicate = 0;
            double[] beta_cof = new double[18];
            double cm1, lng;
            bool convert = false;
            // Adding 0.001 before truncating keeps a stored value such as 2.9999999 from becoming
            // 2 instead of 3.
            int auth_flag = (int)(parm[12] + 0.001);

            // The latitude conversion is used only for an ellipsoid with flag 3; every other
            // combination uses plain latitudes.
            if (!PeMacros.PE_SPHERE(a) && auth_flag == 3)
                convert = true;
            if (convert)
            {
                switch (auth_flag)
                {
                    case 3: PeMath3.beta_authalic_constants(a,beta_cof,3); break;
                }
                minlat = 1.5707963267948966-angleConvert; /* Small offset from pole */
                // Moves the 89-degree bound into authalic latitude using the constants computed
                // just above. Those same constants are reused in the back-conversion at the end.
                minlat = PeMath3.phi_to_beta_wconst(a,minlat,beta_cof);
            }
            else
            {
                minlat = 1.5707963267948966 - angleConvert;
            }

	        /* Handle normalization */
	        cm = PeMath.delta(cm);

	        /* Create edges */
	        cm1 = cm>0.0 ? -Math.PI + cm : Math.PI + cm;

	        /* Determine if edges should be replicated */
	        if (PeMacros.PE_ABS(cm1)<=2e-07)
	        {
		        // cm1 is the meridian opposite the normalized cm: cm - pi when cm > 0, otherwise
		        // cm + pi. When cm1 is within 2e-7 of zero, the band runs from about 0 to 2*pi
		        // with replicate 2.
		        minlng = cm1+2e-07;
		        maxlng = cm1 + twopi - 2e-07;
		        replicate = 2;
	        }
	        else if (cm1<0.0)
	        {
		        // For example, cm = 30 degrees gives cm1 = -150 degrees. The edges are then -150
		        // and 210 degrees, each pulled in by 2e-7 radians.
		        minlng = cm1+2e-07;
		        maxlng = cm1 + twopi - 2e-07;
		        replicate = 3;
            }
	        else if (cm1>0.0)
	        {
		        // For example, cm = 0 gives cm1 = pi. The edges are then -pi + 2e-7 and pi - 2e-7,
		        // so the 360-degree band is centred on cm.
		        minlng = cm1 - twopi + 2e-07;
		        maxlng = cm1 - 2e-07;
		        replicate = 3;
            }

	        /* Allocate hznarray */
            hznarray = new PeHorizon[1];
	        if (hznarray!=null)
	        {
		        hznarray[0] = new PeHorizon();
		        hznarray[0].nump = 1;
		        hznarray[0].kind = 0;
		        hznarray[0].inclusive = 1;
		        hznarray[0].replicate = replicate;
		        hznarray[0].size = 2;
		        hznarray[0].coord = new double[hznarray[0].size,2];
		        if (hznarray[0].coord!=null)
		        {
			        /* Fill in hznarray coordinates */
        			hznarray[0].coord[0,0] = minlng;
			        // The two corners use -minlat and +minlat, so the latitude band is symmetric
			        // about the equator.
			        hznarray[0].coord[0,1] =-minlat;
			        hznarray[0].coord[1,0] = maxlng;
			        hznarray[0].coord[1,1] = minlat;
		        }
                else
                {
                    hznarray = null;    /* PE_ERROR_GENERAL_FAILURE */
                }
	        }
	        if (convert && hznarray!=null)
	        {
                // Each latitude is mapped back through beta_to_phi_wconst with the same beta_cof.
                // nump is 1, so only hznarray[0] is visited.
                for (var n=0; n < hznarray[0].nump; n++)
                {
                    if (hznarray[n].coord != null)
                    {
                        for (var k = 0; k < hznarray[n].size; k++)
                        {
                            // Despite its name, lng holds the converted latitude and is written to
                            // axis 1.
                            lng = PeMath3.beta_to_phi_wconst(a,hznarray[n].coord[k,1],beta_cof);
                            hznarray[n].coord[k,1] = lng;
                        }
                    }
                }
	        }
	        return hznarray;
        }

        /*
        ** Positive Coordinate Horizons
        */

        static internal PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
	        PeHorizon[] hznarray = null;
	        double r0 = sph[0]; /* Semimajor axis of ellipsoid */
	        double a  = sph[1]; /* Eccentricity */
	        // Despite the inline label, this value only serves as the latitude whose cosine scales
	        // both extents.
	        double cm = parm[3];  /* Standard parallel */
            var angleConvert = 0.017453292519943295;
            double web;  /* Auxiliary radius of sphere */
            double cos_cm;
            double minlng, minlat;
            double maxlng, maxlat;

            if (PeMacros.PE_SPHERE(a))
            {
                web = r0;
                cos_cm = web*Math.Cos(cm);
            }
            else
            {
                // The same rounding guard as in horizonGCS. Unlisted values fall through to the
                // default case, which matches case 0.
                int aux_flag = (int)(parm[12] + 0.001);
                switch (aux_flag)
                {
                    case 0:
                        web = r0;
                        cos_cm = web*Math.Cos(cm);
                        break;
                    case 1:
                        // Case 1 scales the semimajor axis by sqrt(1 - sph[1]), while cases 2 and
                        // 3 use the authalic radius.
                        web = r0*Math.Sqrt(1.0-a);
                        cos_cm = web*Math.Cos(cm);
                        break;
                    case 2:
                        web = PeMath.auth_r(r0,a);
                        cos_cm = web*Math.Cos(cm);
                        break;
                    case 3:
                        web = PeMath.auth_r(r0,a);
                        // Only case 3 also converts the latitude with phi_to_beta before taking
                        // its cosine.
                        cos_cm = web*Math.Cos(PeMath.phi_to_beta(a,cm));
                        break;
                    default:
                        web = r0;
                        cos_cm = web*Math.Cos(cm);
                        break;
                };
            }
	        // The x extent is ±pi * cos_cm, and the y extent uses ln(tan(pi/4 + phi/2)) at phi =
	        // ±89 degrees, which is about ±4.741. With r0 = 6378137 and a zero latitude this gives
	        // x about ±2.0037e7 and y about ±3.024e7.
	        minlng = cos_cm*-Math.PI;
	        minlat = cos_cm*Math.Log(Math.Tan(Math.PI/4+(-1.5707963267948966+angleConvert)/2.0));
	        maxlng = cos_cm*Math.PI;
	        maxlat = cos_cm*Math.Log(Math.Tan(Math.PI/4+(1.5707963267948966-angleConvert)/2.0));

	        hznarray = new PeHorizon[1];
	        if (hznarray!=null)
	        {
		        hznarray[0] = new PeHorizon();
		        hznarray[0].nump = 1;
		        hznarray[0].kind = 0;
		        hznarray[0].inclusive = 1;
		        hznarray[0].replicate = 0;
		        hznarray[0].size = 2;
		        hznarray[0].coord = new double[hznarray[0].size,2];
		        if (hznarray[0].coord!=null)
		        {
			        /* Fill in hznarray coordinates */
			        hznarray[0].coord[0,0] = minlng + 0.000001;
			        hznarray[0].coord[0,1] = minlat;
			        hznarray[0].coord[1,0] = maxlng - 0.000001;
			        hznarray[0].coord[1,1] = maxlat;
		        }
                else
                {
                    hznarray = null;    /* PE_ERROR_GENERAL_FAILURE */
                }
	        }
	        return hznarray;
        }

        /// <summary>
        /// Fills slots 0, 1, 2, 3 and 12 and returns 5. Slot 12 is the one read back as the flag in
        /// both horizon functions.
        /// </summary>
        static internal int defaults(PeParameter[] parms)
        {
	        parms[0] = PeParmList.getParameter(100001);
	        parms[1] = PeParmList.getParameter(100002);
	        parms[2] = PeParmList.getParameter(100010);
	        parms[3] = PeParmList.getParameter(100025);
	        parms[12] = PeParmList.getParameter(100035);
	        return 5; /* Total number of parameters */
        }

        static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double  ang, double[] parm)
        {
            // Reuses the plain Mercator flags unchanged, so both projections report identical pole
            // and pannable properties.
            var envcode = PeHznMercator.pcsinfo(pcsinfo,projcs,sph,ang,parm);
            return envcode;
        }
    }
    #endregion

    /// <summary>
    /// Horizon callbacks for the plain Mercator, covering ±89 degrees of latitude on both spheres
    /// and ellipsoids.
    /// </summary>
    class PeHznMercator
    {
	    /// <summary>
	    /// Registration record under code 43004, with null raster horizon slots.
	    /// </summary>
	    static internal PeHorzListEntry vector = new PeHorzListEntry(
                                                    43004,  /* Code */
                                                    new PeHorizonFunction(horizonGCS),   /* function horizonGCS is below */
                                                    new PeHorizonFunction(horizonPCS),   /* function horizonPCS is below */
                                                    null,
                                                    null,
                                                    new PePCSDefaultsFunction(defaults),
                                                    new PePCSInfoFunction(pcsinfo));

        /*
        ** ----------------------------------Geographic Horizons----------------------------------
        */

        static internal PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
	        PeHorizon[] hznarray = null;
	        double cm = parm[2];  /* Central meridian */
	        var twopi = 6.283185307179586;
            var angleConvert = 0.017453292519943295;
	        double minlng = 0;
	        double maxlng = 0;
	        int replicate = 0;

	        /* Handle normalization */
	        cm = PeMath.delta(cm);

	        /* Create edges */
	        var cm1 = cm>0.0 ? -Math.PI + cm : Math.PI + cm;

	        /* Determine if edges should be replicated */
	        if (PeMacros.PE_ABS(cm1)<=2e-07)
	        {
		        // This uses the same opposite-meridian edge selection as
		        // PeHznMercatorAuxiliarySphere.horizonGCS, including the NaN case that leaves the
		        // edges at 0.
		        minlng = cm1 + 2e-07;
		        maxlng = cm1 + twopi - 2e-07;
		        replicate = 2;
	        }
	        else if (cm1<0.0)
	        {
		        minlng = cm1 + 2e-07;
		        maxlng = cm1 + twopi - 2e-07;
		        replicate = 3;
	        }
	        else if (cm1>0.0)
	        {
		        minlng = cm1 - twopi + 2e-07;
		        maxlng = cm1 - 2e-07;
		        replicate = 3;
	        }

	        /* Allocate hznarray */
            hznarray = new PeHorizon[1];
	        if (hznarray!=null)
	        {
		        hznarray[0] = new PeHorizon();
		        hznarray[0].nump = 1;
		        hznarray[0].kind = 0;
		        hznarray[0].inclusive = 1;
		        hznarray[0].replicate = replicate;
		        hznarray[0].size = 2;
		        hznarray[0].coord = new double[hznarray[0].size,2];
		        if (hznarray[0].coord!=null)
		        {
			        /* Fill in hznarray coordinates */
			        hznarray[0].coord[0,0] = minlng;
                    // Latitudes are fixed at ±89 degrees with no latitude conversion, unlike the
                    // auxiliary-sphere version.
                    hznarray[0].coord[0,1] = -1.5707963267948966 + angleConvert;
                    hznarray[0].coord[1,0] = maxlng;
                    hznarray[0].coord[1,1] = 1.5707963267948966 - angleConvert;
		        }
                else
                {
                    hznarray = null;    /* PE_ERROR_GENERAL_FAILURE */
                }
	        }
	        return hznarray;
        }

        /*
        ** ----------------------------Positive Coordinate Horizons-------------------------------
        */

        static internal PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
	        PeHorizon[] hznarray = null;
	        double r0 = sph[0]; /* Semimajor axis of ellipsoid */
	        double a  = sph[1]; /* Eccentricity */
	        double cm = parm[3];  /* Standard parallel */

            var angleConvert = 0.017453292519943295;

	        /* Calculate Earth oblateness - determine if it's a sphere or not */
	        double radadj;  /* rad / (w*tm(lat))  */
	        if (PeMacros.PE_SPHERE(a))
	        {
		        // On a sphere, the scale is the radius times the cosine of parm[3].
		        radadj = r0 * Math.Cos(cm);
	        }
	        else
	        {
		        // On an ellipsoid, the scale is further divided by PeMath.w evaluated at the same
		        // latitude.
		        radadj = r0 * Math.Cos(cm) / PeMath.w(a, cm);
	        }

	        double minlng = radadj*-Math.PI;
	        double minlat;
	        double maxlng = radadj*Math.PI;
	        double maxlat;

	        if (PeMacros.PE_SPHERE(a))
	        {
		        // ln(tan(pi/4 + 44.5 degrees)) is ln(114.59), or about 4.741, so the y limits are
		        // roughly ±4.741 * radadj.
		        minlat = radadj*Math.Log(Math.Tan(Math.PI/4+(-1.5707963267948966+angleConvert)/2.0));
		        maxlat = radadj*Math.Log(Math.Tan(Math.PI/4+(1.5707963267948966-angleConvert)/2.0));
	        }
	        else
	        {
		        // On an ellipsoid, each 89-degree bound first goes through phi_to_chi, and the
		        // result is then used in the same logarithmic formula.
		        var chi = PeMath.phi_to_chi(a, (-1.5707963267948966) + angleConvert);
		        minlat = radadj * Math.Log(Math.Tan(Math.PI / 4 + (chi / 2.0)));

                chi = PeMath.phi_to_chi(a, ((1.5707963267948966) - angleConvert));
		        maxlat = radadj * Math.Log(Math.Tan(Math.PI / 4 + (chi / 2.0)));
	        }

	        hznarray = new PeHorizon[1];
	        if (hznarray!=null)
	        {
		        hznarray[0] = new PeHorizon();
		        hznarray[0].nump = 1;
		        hznarray[0].kind = 0;
		        hznarray[0].inclusive = 1;
		        hznarray[0].replicate = 0;
		        hznarray[0].size = 2;
		        hznarray[0].coord = new double[hznarray[0].size,2];
		        if (hznarray[0].coord!=null)
		        {
			        /* Fill in hznarray coordinates */
			        hznarray[0].coord[0,0] = minlng + 0.000001;
			        hznarray[0].coord[0,1] = minlat;
			        hznarray[0].coord[1,0] = maxlng - 0.000001;
			        hznarray[0].coord[1,1] = maxlat;
		        }
                else
                {
                    hznarray = null;    /* PE_ERROR_GENERAL_FAILURE */
                }
	        }
	        return hznarray;
        }

        /*
        ** -------------------------------------Support Routines---------------------------------------
        */

        static internal int defaults(PeParameter[] parms)
        {
	        parms[0] = PeParmList.getParameter(100001);
	        parms[1] = PeParmList.getParameter(100002);
	        parms[2] = PeParmList.getParameter(100010);
	        parms[3] = PeParmList.getParameter(100025);
	        // Only slots 0 through 3 are set, so the return value is 4.
	        return 4; /* Total number of parameters */
        }

        /// <summary>
        /// Pole flags are all zero and the horizon is marked convex and pannable whether or not the
        /// spheroid is a sphere. The central meridian is rescaled by ang.
        /// </summary>
        static internal int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            pcsinfo.north_pole_location = 0;
            pcsinfo.north_pole_geometry = 0;
            pcsinfo.south_pole_location = 0;
            pcsinfo.south_pole_geometry = 0;
            pcsinfo.is_horizon_convex_hull = true;
            pcsinfo.is_central_meridian_vertical = true;
            pcsinfo.is_pannable_rectangle = true;
            pcsinfo.central_meridian = parm[2] / ang;
            return 0;
        }
    }

    /// <summary>
    /// Immutable-by-convention bundle of one projection code and its six callbacks; the classes in
    /// this code build one each as a static field.
    /// </summary>
    internal class PeHorzListEntry
    {
        internal int mCode;
        internal PeHorizonFunction mHorizonGCS;
        internal PeHorizonFunction mHorizonPCS; 
        internal PeHorizonFunction mHorizonGCSRaster;
        internal PeHorizonFunction mHorizonPCSRaster;
        internal PePCSDefaultsFunction mPCSdefaultsfunc;
        internal PePCSInfoFunction mPCSinfofunc;
        /// <summary>
        /// Stores each argument as given with no null checks, so the raster slots here stay null.
        /// </summary>
        internal PeHorzListEntry(int code, PeHorizonFunction horizonGCS, PeHorizonFunction horizonPCS, 
            PeHorizonFunction horizonGCSRaster, PeHorizonFunction horizonPCSRaster,
            PePCSDefaultsFunction PCSdefaultsfunc,
            PePCSInfoFunction PCSinfofunc)
        {
            mCode = code;
            mHorizonGCS = horizonGCS;
            mHorizonPCS = horizonPCS;
            mHorizonGCSRaster = horizonGCSRaster;
            mHorizonPCSRaster = horizonPCSRaster;
            mPCSdefaultsfunc = PCSdefaultsfunc;
            mPCSinfofunc = PCSinfofunc;
        }
    }

    /// <summary>
    /// Static helpers that run a PeAdjhcs method over n points of coord.
    /// </summary>
    public class PeHTTransformations
    {
        /// <summary>
        /// Fetches the method's forward function and passes it the parameter count, the parameter
        /// values, the point count and the coordinate array. The function's return code is passed
        /// back unchanged.
        /// </summary>
        public static int coordsysToAdjhcs(PeAdjhcs adjhcs, int n, double[,] coord)
        {
            var ret = 0;
            var htm = adjhcs.getHTMethod();
            var array = adjhcs.getArray();
            var func = htm.getForward();
            var num = array.getNumValues();
            var parms = array.getValues();
            // Whether the coordinates are changed in place depends on the invoked function; this
            // method only forwards its result.
            ret = func.Invoke(num, parms, n, coord);
            return ret;
        }

        /// <summary>
        /// Identical to coordsysToAdjhcs except that it uses the method's inverse function, so the
        /// two calls are meant as a pair.
        /// </summary>
        public static int adjhcsToCoordsys(PeAdjhcs adjhcs, int n, double[,] coord)
        {
            var ret = 0;
            var htm = adjhcs.getHTMethod();
            var array = adjhcs.getArray();
            var func = htm.getInverse();
            var num = array.getNumValues();
            var parms = array.getValues();
            ret = func.Invoke(num, parms, n, coord);
            return ret;
        }
    }
}
