/*
 * Classes that register and implement a map projection, a parameter catalogue, a geocentric datum
 * transformation and horizon builders, each handed to the engine through a list-entry object that
 * bundles delegates. Engine code calls the forward and inverse routines with a parm array whose
 * slots follow the index column of PeParmListTable; for example, slot 12 holds the auxiliary
 * sphere type and geographic-transform slots 0 to 9 hold translations, rotations, scale difference
 * and the rotation origin. Coordinates travel in a double[n,2] array, with column 0 as longitude
 * and column 1 as latitude, and are overwritten in place. Optional constant arrays from a
 * constants function can be passed back in so repeated calls skip recomputing them.
 */
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.PE
{
    /// <exclude/>
    internal class PePrjEckertVIAuxiliarySphere
    {
        /// <summary>
        /// Registers the projection's code, authority, name and its forward, inverse and constants
        /// delegates; engine lookups go through this static entry rather than the methods directly.
        /// </summary>
        internal static PeProjListEntry vector = new PeProjListEntry(43110, "ESRI", "10.1.0", @"Eckert_VI_Auxiliary_Sphere", new PeProjectionFunction(forward), new PeProjectionFunction(inverse), new PePCSConstFunction(constants));
        /// <summary>
        /// Projects n_in geographic points in coord in place by mapping the ellipsoid onto a sphere
        /// and then running the plain spherical projection on it. The sphere's radius, and whether
        /// latitudes are converted first, depend on the auxiliary sphere type in parm[12].
        /// </summary>
        internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double major;

            double ecc;

            double lat, _ref;

            PeConstants constant = null;

            double[] vals = null;

            int auxSphereType;

            bool transformLats = false;
            int result;
            int i;
            double[] tmpsph = new double[2];

            major = sph[0];
            ecc = sph[1];

            // When the eccentricity value counts as a sphere, there is no auxiliary sphere to
            // build, so the call goes straight through with the caller's sphere and constants.
            if (PeMacros.PE_SPHERE(ecc))
            {
                result = PePrjEckertVI.forward(sph, parm, n_in, coord, iconst, dconst);

            }
            else
            {
                // Adding .001 before truncating keeps a stored value such as 2.9999999 from
                // becoming 2; a stored 3.0 or 2.9999999 both give type 3.
                auxSphereType = (int)(parm[12] + .001);
                // Constants are built only when the caller passed none. For types other than 3
                // they come back as null arrays, which is harmless because vals is read only when
                // transformLats is set.
                if (dconst == null)
                {
                    constant = PePrjEckertVIAuxiliarySphere.constants(sph, parm);
                    if (constant == null)
                    {
                        // A return of 0 tells the caller no points were processed.
                        return 0;
                    }
                    dconst = constant.getDvals();
                    iconst = constant.getIvals();
                }
                vals = dconst;

                // Picks the sphere radius. Type 0 keeps the semi-major axis, type 1 scales it by
                // the square root of one minus sph[1], and types 2 and 3 use the authalic radius
                // from PeMath.auth_r. Any other value falls back to the semi-major axis.
                switch (auxSphereType)
                {
                    case 0:
                        _ref = major;
                        break;
                    case 1:
                        _ref = major * Math.Sqrt(1.0 - ecc);
                        break;
                    case 2:
                        _ref = PeMath.auth_r(major, ecc);
                        break;
                    case 3:
                        _ref = PeMath.auth_r(major, ecc);
                        // Only type 3 also swaps geodetic latitudes for the auxiliary latitude
                        // computed with the precomputed constants, so only this type needs the
                        // 18-value constant array.
                        transformLats = true;
                        break;
                    default:
                        _ref = major;
                        break;
                }

                // The conversion must run before projecting, because the spherical routine expects
                // latitudes on the auxiliary sphere; it overwrites coord[i,1] in place.
                if (transformLats)
                {
                    for (i = 0; i < n_in; i++)
                    {
                        lat = coord[i, 1];

                        lat = PeMath3.phi_to_beta_wconst(ecc, lat, vals);

                        coord[i, 1] = lat;
                    }

                }

                // A zero second element makes the delegated call treat the body as a sphere of
                // radius _ref.
                tmpsph[0] = _ref;
                tmpsph[1] = 0.0;

                result = PePrjEckertVI.forward(tmpsph, parm, n_in, coord, iconst, dconst);

                if (result == 0)
                {
                    if (transformLats)
                    {
                        for (i = 0; i < n_in; i++)
                        {
                            lat = coord[i, 1];

                            lat = PeMath3.beta_to_phi_wconst(ecc, lat, vals);

                            coord[i, 1] = lat;
                        }
                    }
                }
            }

            return (result);
        }
        /// <summary>
        /// Undoes forward. It runs the spherical inverse on a sphere of the same radius, then, for
        /// type 3 only, converts the resulting auxiliary latitudes back to geodetic ones in place.
        /// </summary>
        internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst)
        {
            double major;

            double ecc;

            double lat, _ref;

            PeConstants constant = null;

            double[] vals = null;

            int result, i;

            int auxSphereType;

            bool transformLats = false;

            double[] tmpsph = new double[2];

            major = sph[0];
            ecc = sph[1];

            if (PeMacros.PE_SPHERE(ecc))
            {
                result = PePrjEckertVI.inverse(sph, parm, n_in, coord, iconst, dconst);

            }
            else
            {
                // Type and radius selection mirror forward exactly; if one switch changes, the
                // other must change with it or round trips will not match.
                auxSphereType = (int)(parm[12] + .001);
                if (dconst == null)
                {
                    constant = PePrjEckertVIAuxiliarySphere.constants(sph, parm);
                    if (constant == null)
                    {
                        return 0;
                    }
                    dconst = constant.getDvals();
                    iconst = constant.getIvals();
                }
                vals = dconst;

                switch (auxSphereType)
                {
                    case 0:
                        _ref = major;
                        break;
                    case 1:
                        _ref = major * Math.Sqrt(1.0 - ecc);
                        break;
                    case 2:
                        _ref = PeMath.auth_r(major, ecc);
                        break;
                    case 3:
                        _ref = PeMath.auth_r(major, ecc);
                        transformLats = true;
                        break;
                    default:
                        _ref = major;
                        break;
                }
                tmpsph[0] = _ref;
                tmpsph[1] = 0.0;

                result = PePrjEckertVI.inverse(tmpsph, parm, n_in, coord, iconst, dconst);

                // Latitudes are converted back only when the spherical inverse reports a nonzero
                // result.
                if (result != 0)
                {
                    if (transformLats)
                    {

                        for (i = 0; i < n_in; i++)
                        {
                            lat = coord[i, 1];

                            lat = PeMath3.beta_to_phi_wconst(ecc, lat, vals);

                            coord[i, 1] = lat;
                        }
                    }
                }
            }
            return (result);
        }
        /// <summary>
        /// Builds the cached constant arrays for a sphere and parameter set. Only a non-spherical
        /// type 3 setup needs any; every other case returns a PeConstants whose two arrays are
        /// null.
        /// </summary>
        internal static PeConstants constants(double[] sph, double[] parm)
        {
            int[] ivals = null;
            double[] dvals = null;

            double ecc;

            double[] vals = null;
            int size = 0;
            int auxSphereType;

            ecc = sph[1];

            auxSphereType = (int)(parm[12] + .001);

            if (PeMacros.PE_SPHERE(ecc))
            {
                size = 0;
            }
            else
            {
                // 18 doubles is the size the latitude conversion tables use; the GCS horizon
                // routine below allocates the same count.
                switch (auxSphereType)
                {

                    case 3:
                        size = 18;
                        break;

                    default:
                        size = 0;
                        break;
                }
            }

            if (size > 0)
            {
                const int idval_size = 2;

                ivals = new int[idval_size];
                dvals = new double[size];

                if (ivals == null || dvals == null)
                {
                    return null;
                }

                // The integer array records its own length and the length of the double array, in
                // that order.
                ivals[0] = idval_size;
                ivals[1] = size;


                switch (auxSphereType)
                {

                    case 3:

                        vals = dvals;
                        // Fills the double array with the auxiliary-latitude constants that
                        // phi_to_beta_wconst and beta_to_phi_wconst read later.
                        PeMath3.beta_authalic_constants(ecc, vals, 0);
                        break;
                }

            }

            // The caller reads the arrays through getDvals and getIvals, so they may get null
            // references here.
            return new PeConstants() { ivals = ivals, dvals = dvals };
        }

    }
    /// <exclude/>
    internal class PeParmListTable
    {
        public PeParmListTable() { }

        /// <summary>
        /// Catalogue of every known parameter. Each entry gives its identifier, name, default
        /// value, the slot it occupies in a parm array, and a mask of the coordinate-system or
        /// transformation types it belongs to. Slots are per type, so False_Easting and
        /// X_Axis_Translation can both use slot 0, and alternate names such as Central_Meridian and
        /// Longitude_Of_Origin share slot 2. The Dataset_ entry ORs two type flags to serve both
        /// transformation kinds.
        /// </summary>
        internal static PeParmListEntry[] mList =
    {
	new PeParmListEntry (PeParameterDefs.PE_PAR_FALSE_EASTING, "ESRI", "10.1.0", "False_Easting", 0.00, 0, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_FALSE_NORTHING, "ESRI", "10.1.0", "False_Northing", 0.00, 1,(int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_SCALE_FACTOR, "ESRI", "10.1.0", "Scale_Factor", 1.00, 5, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_AZIMUTH, "ESRI", "10.1.0", "Azimuth", 45.00, 7, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_HEIGHT, "ESRI", "10.1.0", "Height", 0.00, 15,(int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_VERTICAL_SHIFT, "ESRI", "10.1.0", "Vertical_Shift", 0.00, 0,(int)PeDefs.PE_TYPE_VERTCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_DIRECTION, "ESRI", "10.1.0", "Direction", 1.00, 1,(int)PeDefs.PE_TYPE_VERTCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN, "ESRI", "10.1.0", "Central_Meridian", 0.0, 2, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LONGITUDE_OF_ORIGIN, "ESRI", "10.1.0", "Longitude_Of_Origin", 0.0, 2, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LONGITUDE_OF_CENTER, "ESRI", "10.1.0", "Longitude_Of_Center", -75.0, 10, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LONGITUDE_OF_1ST, "ESRI", "10.1.0", "Longitude_Of_1st_Point", 0.0, 8, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LONGITUDE_OF_2ND, "ESRI", "10.1.0", "Longitude_Of_2nd_Point", 60.0, 9, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_CENTRAL_PARALLEL, "ESRI", "10.1.0", "Central_Parallel", 0.0, 6, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LATITUDE_OF_ORIGIN, "ESRI", "10.1.0", "Latitude_Of_Origin", 0.0, 6, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LATITUDE_OF_CENTER, "ESRI", "10.1.0", "Latitude_Of_Center", 40.0, 11, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LATITUDE_OF_1ST, "ESRI", "10.1.0", "Latitude_Of_1st_Point", 0.0, 3, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LATITUDE_OF_2ND, "ESRI", "10.1.0", "Latitude_Of_2nd_Point", 60.0, 4, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_STANDARD_PARALLEL_1, "ESRI", "10.1.0", "Standard_Parallel_1", 60.0, 3, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_STANDARD_PARALLEL_2, "ESRI", "10.1.0", "Standard_Parallel_2", 60.0, 4, (int)PeDefs.PE_TYPE_PROJCS),
    new PeParmListEntry (PeParameterDefs.PE_PAR_PSEUDO_STANDARD_PARALLEL_1, "ESRI", "10.1.0", "Pseudo_Standard_Parallel_1", 60.0, 3, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_AUXILIARY_SPHERE_TYPE, "ESRI", "10.1.0", "Auxiliary_Sphere_Type", 0.0, 12,(int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_OPTION, "ESRI", "10.1.0", "Option", 0.0, 15, (int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_X_SCALE, "ESRI", "10.1.0", "X_Scale", 1.0, 12,(int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_Y_SCALE, "ESRI", "10.1.0", "Y_Scale", 1.0, 13,(int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_XY_PLANE_ROTATION, "ESRI", "10.1.0", "XY_Plane_Rotation", 0.0, 14,(int)PeDefs.PE_TYPE_PROJCS),
	new PeParmListEntry (PeParameterDefs.PE_PAR_X_AXIS_TRANSLATION, "ESRI", "10.1.0", "X_Axis_Translation", 0.0, 0,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_Y_AXIS_TRANSLATION, "ESRI", "10.1.0", "Y_Axis_Translation", 0.0, 1,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_Z_AXIS_TRANSLATION, "ESRI", "10.1.0", "Z_Axis_Translation", 0.0, 2,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_X_AXIS_ROTATION, "ESRI", "10.1.0", "X_Axis_Rotation", 0.0, 3,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_Y_AXIS_ROTATION, "ESRI", "10.1.0", "Y_Axis_Rotation", 0.0, 4,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_Z_AXIS_ROTATION, "ESRI", "10.1.0", "Z_Axis_Rotation", 0.0, 5,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_SCALE_DIFFERENCE, "ESRI", "10.1.0", "Scale_Difference", 0.0, 6,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_NAME_DATASET, "ESRI", "10.1.0", "Dataset_", 0.0, 15, (int)PeDefs.PE_TYPE_GEOGTRAN | (int)PeDefs.PE_TYPE_VERTTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_X_COORD_OF_ROTATION_ORIGIN, "ESRI", "10.1.0", "X_Coordinate_of_Rotation_Origin", 0.0, 7,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_Y_COORD_OF_ROTATION_ORIGIN, "ESRI", "10.1.0", "Y_Coordinate_of_Rotation_Origin", 0.0, 8,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_Z_COORD_OF_ROTATION_ORIGIN, "ESRI", "10.1.0", "Z_Coordinate_of_Rotation_Origin", 0.0, 9,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LONGITUDE_OFFSET, "ESRI", "10.1.0", "Longitude_Offset", 0.0, 10,(int)PeDefs.PE_TYPE_GEOGTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LATITUDE_OFFSET, "ESRI", "10.1.0", "Latitude_Offset", 0.0, 11,(int)PeDefs.PE_TYPE_GEOGTRAN),
    new PeParmListEntry (PeParameterDefs.PE_PAR_VERTICAL_OFFSET, "ESRI", "10.1.0", "Vertical_Offset", 0.0, 0, (int)PeDefs.PE_TYPE_VERTTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LATITUDE_OF_EVALUATION, "ESRI", "10.1.0", "Latitude_Of_Evaluation", 0.0, 6, (int)PeDefs.PE_TYPE_VERTTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_LONGITUDE_OF_EVALUATION, "ESRI", "10.1.0", "Longitude_Of_Evaluation", 0.0, 2, (int)PeDefs.PE_TYPE_VERTTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_INCLINATION_NORTH, "ESRI", "10.1.0", "Inclination_North", 0.0, 13, (int)PeDefs.PE_TYPE_VERTTRAN),
	new PeParmListEntry (PeParameterDefs.PE_PAR_INCLINATION_EAST, "ESRI", "10.1.0", "Inclination_East", 0.0, 14, (int)PeDefs.PE_TYPE_VERTTRAN),
    new PeParmListEntry (PeParameterDefs.PE_PAR_INTERPOLATION_TYPE, "ESRI", "10.1.0", "Interpolation_Type", 0.0, 12, (int)PeDefs.PE_TYPE_VERTTRAN),

};
    }
    /// <exclude/>
    internal class PeMthMolodenskyBadekas
    {
        /// <summary>
        /// Registers the datum transformation with forward and inverse delegates and a defaults
        /// delegate. The constants slot is null because each call builds its matrix from parm
        /// directly.
        /// </summary>
        internal static PeMethListEntry vector = new PeMethListEntry(9636, "EPSG", "7.8.4", "Molodensky_Badekas",
            new PeMethodFunction(forward), new PeMethodFunction(inverse), null, new PeGTDefaultsFunction(defaults));

        /// <summary>
        /// Converts n points from the first ellipsoid to the second through earth-centred Cartesian
        /// coordinates. Each point is converted to X, Y, Z on sph1, multiplied by a scaled rotation
        /// matrix, shifted, and then converted back to latitude, longitude and height on sph2. It
        /// overwrites coord, and h when given.
        /// </summary>
        internal static int forward(PeGeogtran geogtran,
                double[] sph1, double[] sph2, double[] parm, int n,
                double[,] coord, double[] h)
        {
            int i;
            double maj1, ecc1, lat1, lon1, hgt1;
            double maj2, ecc2, lat2, lon2, hgt2;
            double tx, ty, tz, rx, ry, rz, ds, rox, roy, roz;
            double X1, Y1, Z1, X2, Y2, Z2;
            double sx, cx, sy, cy, sz, cz;
            double so;
            double[,] m = new double[3, 3];
            PeDouble doutlat = new PeDouble();
            PeDouble doutlon = new PeDouble();
            PeDouble douth=new PeDouble();

            maj1 = sph1[0];
            ecc1 = sph1[1];

            maj2 = sph2[0];
            ecc2 = sph2[1];

            // Slot order follows the geographic-transform indices in the parameter table: three
            // translations, three rotations, scale difference, then the rotation origin X, Y, Z.
            tx = parm[0];
            ty = parm[1];
            tz = parm[2];
            rx = parm[3];
            ry = parm[4];
            rz = parm[5];
            ds = parm[6];
            rox = parm[7];
            roy = parm[8];
            roz = parm[9];

            // Math.Sin and Math.Cos take radians, so rotations must already be in radians when
            // they reach parm.
            sx = Math.Sin(rx);
            sy = Math.Sin(ry);
            sz = Math.Sin(rz);
            cx = Math.Cos(rx);
            cy = Math.Cos(ry);
            cz = Math.Cos(rz);

            // For small angles this matrix reduces to rows [1, rz, -ry], [-rz, 1, rx] and [ry,
            // -rx, 1]. With all three rotations zero it is the identity.
            m[0, 0] = cy * cz;
            m[0, 1] = cx * sz + sx * sy * cz;
            m[0, 2] = sx * sz - cx * sy * cz;

            m[1, 0] = -cy * sz;
            m[1, 1] = cx * cz - sx * sy * sz;
            m[1, 2] = sx * cz + cx * sy * sz;

            m[2, 0] = sy;
            m[2, 1] = -sx * cy;
            m[2, 2] = cx * cy;

            // Folding 1 + ds into the matrix makes one multiply apply both scale and rotation; ds
            // = 0 leaves the matrix unscaled.
            so = 1.0 + ds;

            for (i = 0; i < 3; i++)
            {
                for (int k = 0; k < 3; k++)
                {
                    m[i, k] *= so;
                }
            }

            // Rewrites M*(X - ro) + ro + t as M*X + t'. Example with no rotation, ds = 1e-6 and
            // rox = 1000: tx' = tx + 1000 - 1000.001 = tx - 0.001. The rotation origin is
            // therefore not needed inside the per-point loop.
            tx = tx + rox - (m[0, 0] * rox + m[0, 1] * roy + m[0, 2] * roz);
            ty = ty + roy - (m[1, 0] * rox + m[1, 1] * roy + m[1, 2] * roz);
            tz = tz + roz - (m[2, 0] * rox + m[2, 1] * roy + m[2, 2] * roz);

            double lat2out = 0.0, lon2out = 0.0, h2out = 0.0;

            for (i = 0; i < n; i++)
            {
                lat1 = coord[i, 1];
                lon1 = coord[i, 0];
                // Heights are optional; without an array every point is treated as lying on the
                // ellipsoid surface.
                hgt1 = (h != null) ? h[i] : 0.0;


                // The three PeDouble holders are reused as out parameters; here they return X, Y
                // and Z despite their names.
                PeMath.curv_to_cart(maj1, ecc1, lat1, lon1, hgt1,
                    doutlat, doutlon, douth);
                X1 = doutlat.val;
                Y1 = doutlon.val;
                Z1 = douth.val;

                X2 = m[0, 0] * X1 + m[0, 1] * Y1 + m[0, 2] * Z1;
                Y2 = m[1, 0] * X1 + m[1, 1] * Y1 + m[1, 2] * Z1;
                Z2 = m[2, 0] * X1 + m[2, 1] * Y1 + m[2, 2] * Z1;

                X2 += tx;
                Y2 += ty;
                Z2 += tz;

                PeMath.cart_to_curv(maj2, ecc2, X2, Y2, Z2,
                    doutlat, doutlon, douth);

                lat2 = doutlat.val;
                lon2 = doutlon.val;
                hgt2 = douth.val;

                // The latitude is clamped to plus or minus half pi, so rounding cannot yield a
                // value just past a pole.
                lat2out = (lat2 > PeDefs.PE_PI / 2) ? PeDefs.PE_PI / 2 : (lat2 < -(PeDefs.PE_PI / 2)) ? -(PeDefs.PE_PI / 2) : lat2;
                // PeMath.delta normalises the longitude before it is stored.
                lon2out = PeMath.delta(lon2);
                h2out = hgt2;

                coord[i, 1] = lat2out;
                coord[i, 0] = lon2out;
                // Without a height array, the computed ellipsoidal height is dropped.
                if (h != null)
                {
                    h[i] = h2out;
                }
            }

            // There is no per-point failure path, so the count returned is always n.
            return (n);
        }

        /// <summary>
        /// Reverses forward by building the same matrix and shift, inverting the matrix, and
        /// applying X1 = Mi * (X2 - t') before converting on the first ellipsoid.
        /// </summary>
        internal static int inverse(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm, int n, double[,] coord, double[] h)
        {

            int i;
            double maj1, ecc1, lat1, lon1, hgt1;
            double maj2, ecc2, lat2, lon2, hgt2;
            double tx, ty, tz, rx, ry, rz, ds, rox, roy, roz;
            double X1, Y1, Z1, X2, Y2, Z2;
            double sx, cx, sy, cy, sz, cz;
            double dt, si, so;
            double[,] m = new double[3, 3];
            double[,] mi = new double[3, 3];
            PeDouble doutlat = new PeDouble();
            PeDouble doutlon = new PeDouble();
            PeDouble douth = new PeDouble();

            maj1 = sph1[0];
            ecc1 = sph1[1];

            maj2 = sph2[0];
            ecc2 = sph2[1];

            tx = parm[0];
            ty = parm[1];
            tz = parm[2];
            rx = parm[3];
            ry = parm[4];
            rz = parm[5];
            ds = parm[6];
            rox = parm[7];
            roy = parm[8];
            roz = parm[9];

            sx = Math.Sin(rx);
            sy = Math.Sin(ry);
            sz = Math.Sin(rz);
            cx = Math.Cos(rx);
            cy = Math.Cos(ry);
            cz = Math.Cos(rz);

            m[0, 0] = cy * cz;
            m[0, 1] = cx * sz + sx * sy * cz;
            m[0, 2] = sx * sz - cx * sy * cz;

            m[1, 0] = -cy * sz;
            m[1, 1] = cx * cz - sx * sy * sz;
            m[1, 2] = sx * cz + cx * sy * sz;

            m[2, 0] = sy;
            m[2, 1] = -sx * cy;
            m[2, 2] = cx * cy;

            // Determinant of the unscaled matrix, expanded by cofactors; it is the divisor for the
            // adjugate below.
            dt = m[0, 0] * m[1, 1] * m[2, 2] - m[0, 0] * m[1, 2] * m[2, 1]
              - m[0, 1] * m[1, 0] * m[2, 2] + m[0, 1] * m[1, 2] * m[2, 0]
              + m[0, 2] * m[1, 0] * m[2, 1] - m[0, 2] * m[1, 1] * m[2, 0];


            // Each element of the inverse is a 2x2 cofactor divided by the determinant.
            mi[0, 0] = (m[1, 1] * m[2, 2] - m[1, 2] * m[2, 1]) / dt;
            mi[0, 1] = (-m[0, 1] * m[2, 2] + m[0, 2] * m[2, 1]) / dt;
            mi[0, 2] = (m[0, 1] * m[1, 2] - m[0, 2] * m[1, 1]) / dt;

            mi[1, 0] = (-m[1, 0] * m[2, 2] + m[1, 2] * m[2, 0]) / dt;
            mi[1, 1] = (m[0, 0] * m[2, 2] - m[0, 2] * m[2, 0]) / dt;
            mi[1, 2] = (-m[0, 0] * m[1, 2] + m[0, 2] * m[1, 0]) / dt;

            mi[2, 0] = (m[1, 0] * m[2, 1] - m[1, 1] * m[2, 0]) / dt;
            mi[2, 1] = (-m[0, 0] * m[2, 1] + m[0, 1] * m[2, 0]) / dt;
            mi[2, 2] = (m[0, 0] * m[1, 1] - m[0, 1] * m[1, 0]) / dt;

            // The scale is the reciprocal of forward's, so Mi undoes both rotation and scale.
            // Example: ds = 1e-6 gives so of about 0.999999.
            so = 1.0 / (1.0 + ds);
            for (i = 0; i < 3; i++)
            {
                for (int k = 0; k < 3; k++)
                {
                    mi[i, k] *= so;
                }
            }

            // Scaling m here serves only to compute the same t' forward uses; m is not applied to
            // points in this method.
            si = 1.0 + ds;
            for (i = 0; i < 3; i++)
            {
                for (int k = 0; k < 3; k++)
                {
                    m[i, k] *= si;
                }
            }

            tx = tx + rox - (m[0, 0] * rox + m[0, 1] * roy + m[0, 2] * roz);
            ty = ty + roy - (m[1, 0] * rox + m[1, 1] * roy + m[1, 2] * roz);
            tz = tz + roz - (m[2, 0] * rox + m[2, 1] * roy + m[2, 2] * roz);

            double lat1out = 0.0, lon1out = 0.0, h1out = 0.0;

            for (i = 0; i < n; i++)
            {
                lat2 = coord[i, 1];
                lon2 = coord[i, 0];
                hgt2 = (h != null) ? h[i] : 0.0;


                PeMath.curv_to_cart(maj2, ecc2, lat2, lon2, hgt2, doutlat, doutlon, douth);
                X2 = doutlat.val;
                Y2 = doutlon.val;
                Z2 = douth.val;


                // Subtracting the shift before multiplying by the inverse is the exact reverse of
                // forward's multiply-then-add; reversing this order would not return the original
                // point.
                X2 -= tx;
                Y2 -= ty;
                Z2 -= tz;

                X1 = mi[0, 0] * X2 + mi[0, 1] * Y2 + mi[0, 2] * Z2;
                Y1 = mi[1, 0] * X2 + mi[1, 1] * Y2 + mi[1, 2] * Z2;
                Z1 = mi[2, 0] * X2 + mi[2, 1] * Y2 + mi[2, 2] * Z2;


                // The inverse result lands on the first ellipsoid, so sph1 is used here where
                // forward used sph2.
                PeMath.cart_to_curv(maj1, ecc1, X1, Y1, Z1, doutlat, doutlon, douth);

                lat1 = doutlat.val;
                lon1 = doutlon.val;
                hgt1 = douth.val;

                lat1out = (lat1 > PeDefs.PE_PI / 2) ? PeDefs.PE_PI / 2 : (lat1 < -(PeDefs.PE_PI / 2)) ? -(PeDefs.PE_PI / 2) : lat1;
                lon1out = PeMath.delta(lon1);
                h1out = hgt1;

                coord[i, 1] = lat1out;
                coord[i, 0] = lon1out;
                if (h != null)
                {
                    h[i] = h1out;
                }
            }

            return (n);
        }

        /// <summary>
        /// Fills the ten parameter slots with their catalogue definitions and returns how many it
        /// filled. Slot 6, the scale difference, is written last but lands in the same position
        /// forward and inverse read.
        /// </summary>
        internal static int defaults(PeParameter[] parms)
        {
            parms[0] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_X_AXIS_TRANSLATION);
            parms[1] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_Y_AXIS_TRANSLATION);
            parms[2] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_Z_AXIS_TRANSLATION);
            parms[3] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_X_AXIS_ROTATION);
            parms[4] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_Y_AXIS_ROTATION);
            parms[5] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_Z_AXIS_ROTATION);
            parms[7] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_X_COORD_OF_ROTATION_ORIGIN);
            parms[8] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_Y_COORD_OF_ROTATION_ORIGIN);
            parms[9] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_Z_COORD_OF_ROTATION_ORIGIN);
            parms[6] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_SCALE_DIFFERENCE);

            return (10);
        }

    }

    /// <exclude/>
    internal class PeMsgtbl    {
        public PeMsgtbl() { }

        /// <summary>
        /// A one-element list of message language codes.
        /// </summary>
        internal static string[] list = { "en" };
    };
    /// <summary>
    /// Defines the Method information.
    /// <para>More information on the EPSG parameter and method codes can be found at
    /// http://www.epsg.org</para>
    /// </summary>
    public class PeMethListEntry
    {
        internal int mCode;
        internal string mAuthName;
        internal string mAuthVersion;
        internal string mName;

        /// <summary>
        /// Delegates that run the transformation each way; the engine calls them with the same
        /// argument lists.
        /// </summary>
        internal PeMethodFunction mFwd;
        internal PeMethodFunction mInv;
        /// <summary>
        /// May be null, as for the Molodensky-Badekas entry, so callers must check it before
        /// invoking.
        /// </summary>
        internal PeGTConstFunction mGTconstfunc;
        internal PeGTDefaultsFunction mGTdefaultsfunc;

        /// <summary>
        /// Stores the arguments unchanged; there is no validation, so null names or delegates are
        /// kept as given.
        /// </summary>
        internal PeMethListEntry(int code, string authName, string authVersion, string name,
            PeMethodFunction fwd, PeMethodFunction inv, PeGTConstFunction gtconstfunc,
            PeGTDefaultsFunction gtdefaultsfunc)
        {
            mCode = code;
            mAuthName = authName;
            mAuthVersion = authVersion;
            mName = name;
            mFwd = fwd;
            mInv = inv;
            mGTconstfunc = gtconstfunc;
            mGTdefaultsfunc = gtdefaultsfunc;
        }

        /// <summary>
        /// Gets the code for the Method List entry.
        /// </summary>
        /// <returns>Code for the Method List entry.</returns>
        public int getCode()
        {
            return (mCode);
        }
        /// <summary>
        /// Gets the name of the Method List entry.
        /// </summary>
        /// <returns>Name of the Method List entry.</returns>
        public string getName()
        {
            return (mName);
        }
        /// <summary>
        /// Gets the authority name for the Method List entry.
        /// </summary>
        /// <returns>Authority name for the Method List entry.</returns>
        public string getAuthName()
        {
            return (mAuthName);
        }
        /// <summary>
        /// Gets the authority version for the Method List entry.
        /// </summary>
        /// <returns>Authority version for the Method List entry.</returns>
        public string getAuthVersion()
        {
            return (mAuthVersion);
        }
    }
    /// <exclude/>
    internal class PeHznStereographicAuxiliarySphere
    {
        /// <summary>
        /// Registers the horizon builders for geographic and projected space, the defaults and the
        /// info delegate; the two middle slots are null.
        /// </summary>
        internal static PeHorzListEntry vector = new PeHorzListEntry(43126, new PeHorizonFunction(horizonGCS),
            new PeHorizonFunction(horizonPCS), null, null, new PePCSDefaultsFunction(defaults), new PePCSInfoFunction(pcsinfo));

        /// <summary>
        /// Returns the boundary polygons, in geographic coordinates, of the area the projection can
        /// show. The area is a circle around (parm[2], parm[6]) whose angular size is derived from
        /// parm[5]. For non-spherical type 3 setups the circle is built on the auxiliary sphere and
        /// its latitudes are mapped back to geodetic ones.
        /// </summary>
        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
        {
            PeHorizon[] hzn;
            double major = sph[0];
            double ecc = sph[1];
            double f1 = PeDefs.PE_PI180 * 1.0; /* One degree in radians */
            double clon = parm[2];
            double lcenter = parm[6];
            double radius = parm[5];
            double ring, ref1;
            int auxSphereType;
            bool transformLats = false;

            auxSphereType = (int)(parm[12] + .001);

            // Latitude conversion is needed only when the body is an ellipsoid and the type is 3,
            // which matches the projection's own rule.
            if ((!PeMacros.PE_SPHERE(ecc)) && (auxSphereType == 3))
            {
                transformLats = true;
            }

            // A larger parm[5] shrinks the circle's angular radius, measured from PI down.
            ring = PeDefs.PE_PI - (((double)0.7853981633974483) * radius);
            ref1 = PeDefs.PE_PI - f1;

            // Clamps the ring into one degree to 179 degrees, in radians. Example: parm[5] = 0
            // gives ring = PI, which is cut to PI minus one degree.
            ring = (ring > ref1) ? ref1 : ring;
            ring = (ring < f1) ? f1 : ring;

            if (!transformLats)
            {

                // The circle is laid out on a sphere (second argument 0.0) with a spacing of .25
                // passed through.
                hzn = PeHorizonGCSrtns.circleSetup(major, 0.0, clon, lcenter,
                    ring, .25);
            }
            else
            {
                // The same 18-value table size that constants() allocates for type 3.
                double[] vals = new double[18];
                int i, p1;
                double beta;

                if (auxSphereType == 3)
                {
                    PeMath3.beta_authalic_constants(ecc, vals, 3);
                }

                // The centre latitude must be moved to the auxiliary sphere first, or the circle
                // would be centred on the wrong parallel.
                beta = PeMath3.phi_to_beta_wconst(ecc, lcenter, vals);

                hzn = PeHorizonGCSrtns.circleSetup(major, 0.0, clon, beta,
                    ring, .25);

                if (hzn!=null)
                {
                    // The number of polygons is read from the first element's nump, and each
                    // polygon's coord array is checked for null before use.
                    for (i = 0; i < hzn[0].nump; i++)
                    {
                        if (hzn[i].coord!=null)
                        {
                            for (p1 = 0; p1 < hzn[i].size; p1++)
                            {
                                // Converts each vertex latitude back to geodetic so the polygon is
                                // in the caller's geographic space.
                                double lat = PeMath3.beta_to_phi_wconst(ecc, hzn[i].coord[p1, 1], vals);
                                hzn[i].coord[p1, 1] = lat;
                            }
                        }
                    }
                }
            }

            return (hzn);
        }
        /// <summary>
        /// Builds the same circle as horizonGCS, then projects its first polygon's vertices in
        /// place with the stereographic forward routine, so the result is in projected space.
        /// </summary>
        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
        {
            PeHorizon[] hzn;
            double major = sph[0];
            double ecc = sph[1];
            double radius = parm[5];
            double clon = parm[2];
            double lcenter = parm[6];
            double epsilon = (double).25;
            double f1 = PeDefs.PE_PI180 * 1.0; /* One degree in radians */
            double ring, ref1;
            int auxSphereType;
            bool transformLats = false;

            ring = PeDefs.PE_PI - (((double)0.7853981633974483) * radius);
            ref1 = PeDefs.PE_PI - f1;

            ring = (ring > ref1) ? ref1 : ring;
            ring = (ring < f1) ? f1 : ring;

            auxSphereType = (int)(parm[12] + .001);

            if ((!PeMacros.PE_SPHERE(ecc)) && (auxSphereType == 3))
            {
                transformLats = true;
            }

            if (!transformLats)
            {
                // A null constants pair makes the projection compute its own constants on each
                // call.
                hzn = PeHorizonPCSrtns.circleSetup(major, 0.0, clon, lcenter, ring, epsilon);
                if (hzn!=null)
                    PePrjStereographicAuxiliarySphere.forward(sph, parm, hzn[0].size, hzn[0].coord, null, null);
            }
            else
            {
                double beta;
                double[] tmp_sph = new double[2];

                if (auxSphereType == 3)
                {
                    // This writes into the caller's parm array. After the call, the
                    // latitude-of-centre slot holds the auxiliary latitude and the type slot holds
                    // 0, and any later use of the same array sees those values. Together with the
                    // authalic-radius sphere, this makes the projection call treat the body as a
                    // plain sphere.
                    beta = PeMath.phi_to_beta(ecc, lcenter);
                    parm[(int)PeDefs.PE_PARM_LAMC] = beta;
                    parm[(int)PeDefs.PE_PARM_AUXS] = 0.0;
                    tmp_sph[0] = PeMath.auth_r(major, ecc);
                    tmp_sph[1] = 0.0;
                }
                else
                {
                    tmp_sph[0] = major;
                    tmp_sph[1] = ecc;
                    beta = lcenter;
                }

                // The circle is centred on the auxiliary latitude so that it agrees with the
                // sphere used for projecting.
                hzn = PeHorizonPCSrtns.circleSetup(major, 0.0, clon, beta, ring, epsilon);

                // Only hzn[0] is projected here; any further polygons are left in geographic
                // coordinates.
                if (hzn != null)
                    PePrjStereographicAuxiliarySphere.forward(tmp_sph, parm, hzn[0].size, hzn[0].coord, null, null);
            }

            return (hzn);
        }



        /// <summary>
        /// Fills the six projected-system slots this projection reads, using the engine's slot
        /// constants, and returns that count.
        /// </summary>
        internal static int defaults(PeParameter[] parms)
        {
            parms[(int)PeDefs.PE_PARM_X0] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_FALSE_EASTING);
            parms[(int)PeDefs.PE_PARM_Y0] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_FALSE_NORTHING);
            parms[(int)PeDefs.PE_PARM_K0] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_SCALE_FACTOR);
            parms[(int)PeDefs.PE_PARM_LAM0] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
            parms[(int)PeDefs.PE_PARM_LAMC] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_LATITUDE_OF_ORIGIN);
            parms[(int)PeDefs.PE_PARM_AUXS] = PeParmList.getParameter((int)PeParameterDefs.PE_PAR_AUXILIARY_SPHERE_TYPE);
            return 6;
        }

        /// <summary>
        /// Reuses the plain stereographic info routine unchanged, so both variants report the same
        /// information.
        /// </summary>
        internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
        {
            return (PeHznStereographic.pcsinfo(pcsinfo, projcs, sph, ang, parm));
        }

    }
}
