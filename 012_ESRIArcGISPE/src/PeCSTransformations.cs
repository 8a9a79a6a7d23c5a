/*
 * Converts point coordinates between a projected coordinate system and its geographic one, in
 * place. Each direction reads the spheroid, the units and 16 parameter slots from the PeProjcs,
 * scales angles and distances into the units the projection's delegate works in, makes sure PCS
 * constants are loaded, runs the forward or inverse delegate over the n-by-2 array and scales the
 * results back. The flat-array overloads copy into an n-by-2 array, reuse that path and copy back.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeCSTransformations
    {
        /// <summary>
        /// Direction 0 runs projected to geographic and 1 runs geographic to projected. Any other
        /// value returns 0 and leaves coord untouched.
        /// </summary>
        public static int projGeog(PeProjcs projcs, int n, double[,] coord, int direction)
        {
            switch (direction)
            {
                case 0:
                    return projToGeog(projcs, n, coord);

                case 1:
                    return geogToProj(projcs, n, coord);
            }
            return 0;
        }
        
        /// <summary>
        /// Returns the forward delegate's status. It returns 0 with coord untouched when the
        /// constant status is -1 or loading fails.
        /// </summary>
        public static int geogToProj(PeProjcs projcs, int n, double[,] coord)
        {
            PeGeogcs geogcs = projcs.getGeogcs();
            PeDatum datum = geogcs.getDatum();
            PeSpheroid spheroid = datum.getSpheroid();
            PeAngunit unit = geogcs.getUnit();
            PeProjection projection = projcs.getProjection();
            PeParameter[] parameters = projcs.getParameters();
            PeLinunit linunit = projcs.getUnit();
            double unitFactor = unit.getUnitFactor();
            double linearFactor = linunit.getUnitFactor();
            // sph holds the semi-major axis and, after the next two lines, f(2 - f), the squared
            // eccentricity. For f = 1/298.257223563 this is about 0.0066944.
            double[] sph = new double[2];
            sph[0] = spheroid.getAxis();
            sph[1] = spheroid.getFlattening();
            sph[1] = sph[1] * (2.0 - sph[1]);
            // parameters must have at least 16 slots. An absent slot stays 0 in parm unless a
            // default below sets it.
            double[] parm = new double[0x10];
            for (int i = 0; i < 0x10; i++)
            {
                if (parameters[i] != null)
                {
                    parm[i] = parameters[i].getValue();
                }
            }
            // Slots 2, 3, 4, 6, 7, 8, 9, 10, 11 and 14 are scaled as angles by the geographic unit
            // factor. Slots 0 and 1 are scaled as distances by the linear factor.
            parm[6] *= unitFactor;
            parm[2] *= unitFactor;
            parm[3] *= unitFactor;
            parm[8] *= unitFactor;
            parm[4] *= unitFactor;
            parm[9] *= unitFactor;
            parm[10] *= unitFactor;
            parm[11] *= unitFactor;
            parm[7] *= unitFactor;
            parm[14] *= unitFactor;
            parm[0] *= linearFactor;
            parm[1] *= linearFactor;
            // Slot 15 is scaled as a distance only when its parameter code is 100005.
            if ((parameters[15] != null) && (parameters[15].getCode() == 100005))
            {
                parm[15] *= linearFactor;
            }
            // Absent slots 5, 12 and 13 default to 1.0.
            if (parameters[5] == null)
            {
                parm[5] = 1.0;
            }
            // Slots 3 and 4 fill each other: a missing 4 takes 3's scaled value and a missing 3
            // takes 4's. If both are missing, both stay 0.
            if (parameters[4] == null)
            {
                parm[4] = parm[3];
            }
            if ((parameters[3] == null) && (parameters[4] != null))
            {
                parm[3] = parm[4];
            }
            if (parameters[12] == null)
            {
                parm[12] = 1.0;
            }
            if (parameters[13] == null)
            {
                parm[13] = 1.0;
            }
            // Status 0 means the constants must be loaded first. Any status other than -1 or 0
            // goes on with what getPCSConstants returns, and null constants give null arrays.
            switch (projcs.getConstStatus())
            {
                case -1:
                    return 0;

                case 0:
                    if (!projcs.loadConstants())
                    {
                        return 0;
                    }
                    break;
            }
            PeConstants constants = projcs.getPCSConstants();
            int[] iconst = null;
            double[] dconst = null;
            if (constants != null)
            {
                iconst = constants.getIvals();
                dconst = constants.getDvals();
            }
            for (int j = n - 1; j >= 0; j--)
            {
                coord[j, 1] *= unitFactor;
                coord[j, 0] *= unitFactor;
            }
            int status = projection.getForward().Invoke(sph, parm, n, coord, iconst, dconst);
            // On a non-negative status, slots 0 and 1 are added as offsets and the sum is divided
            // by the linear factor. With a factor of 0.3048, slot 0 = 1000 (scaled to 304.8) and a
            // delegate x of 100, the result is (100 + 304.8) / 0.3048 ≈ 1328.08. On a negative
            // status, coord keeps the delegate's raw values.
            if (status >= 0)
            {
                for (int k = n - 1; k >= 0; k--)
                {
                    coord[k, 0] += parm[0];
                    coord[k, 1] += parm[1];
                    coord[k, 0] /= linearFactor;
                    coord[k, 1] /= linearFactor;
                }
            }
            return status;
        }

        public static int projToGeog(PeProjcs projcs, int n, double[,] coord)
        {
            return projToGeogCenter(projcs, n, coord, 0.0);
        }
        
        /// <summary>
        /// Inverse of geogToProj. A center_lam given in the geographic unit and judged nonzero
        /// passes each longitude result through PeMath.delta_center.
        /// </summary>
        public static int projToGeogCenter(PeProjcs projcs, int n, double[,] coord, double center_lam)
        {
            PeGeogcs geogcs = projcs.getGeogcs();
            PeDatum datum = geogcs.getDatum();
            PeSpheroid spheroid = datum.getSpheroid();
            PeAngunit unit = geogcs.getUnit();
            PeProjection projection = projcs.getProjection();
            PeParameter[] parameters = projcs.getParameters();
            PeLinunit linunit = projcs.getUnit();
            double unitFactor = unit.getUnitFactor();
            double linearFactor = linunit.getUnitFactor();
            double[] sph = new double[2];
            sph[0] = spheroid.getAxis();
            sph[1] = spheroid.getFlattening();
            sph[1] = sph[1] * (2.0 - sph[1]);
            double[] parm = new double[0x10];
            double center = double.NaN;
            for (int i = 0; i < 0x10; i++)
            {
                if (parameters[i] != null)
                {
                    parm[i] = parameters[i].getValue();
                }
            }
            parm[6] *= unitFactor;
            parm[2] *= unitFactor;
            parm[3] *= unitFactor;
            parm[8] *= unitFactor;
            parm[4] *= unitFactor;
            parm[9] *= unitFactor;
            parm[11] *= unitFactor;
            parm[10] *= unitFactor;
            parm[7] *= unitFactor;
            parm[14] *= unitFactor;
            parm[0] *= linearFactor;
            parm[1] *= linearFactor;
            if ((parameters[15] != null) && (parameters[15].getCode() == 100005))
            {
                parm[15] *= linearFactor;
            }
            if (parameters[5] == null)
            {
                parm[5] = 1.0;
            }
            if (parameters[4] == null)
            {
                parm[4] = parm[3];
            }
            if ((parameters[3] == null) && (parameters[4] != null))
            {
                parm[3] = parm[4];
            }
            if (parameters[12] == null)
            {
                parm[12] = 1.0;
            }
            if (parameters[13] == null)
            {
                parm[13] = 1.0;
            }
            center = center_lam * unitFactor;
            switch (projcs.getConstStatus())
            {
                case -1:
                    return 0;

                case 0:
                    if (!projcs.loadConstants())
                    {
                        return 0;
                    }
                    break;
            }
            PeConstants constants = projcs.getPCSConstants();
            int[] iconst = null;
            double[] dconst = null;
            if (constants != null)
            {
                iconst = constants.getIvals();
                dconst = constants.getDvals();
            }
            // Undoes geogToProj's last step by scaling into internal distance and removing the
            // slot 0 and 1 offsets before the inverse delegate runs.
            for (int j = n - 1; j >= 0; j--)
            {
                coord[j, 0] *= linearFactor;
                coord[j, 1] *= linearFactor;
                coord[j, 0] -= parm[0];
                coord[j, 1] -= parm[1];
            }
            int status = projection.getInverse().Invoke(sph, parm, n, coord, iconst, dconst);
            // Results are scaled back to the geographic unit whatever status the delegate
            // returned. delta_center is applied before that scaling, while center and column 0
            // share internal units.
            if (!PeMacros.PE_ZERO(center))
            {
                for (int k = 0; k < n; k++)
                {
                    coord[k, 0] = PeMath.delta_center(coord[k, 0], center);
                    coord[k, 1] /= unitFactor;
                    coord[k, 0] /= unitFactor;
                }
            }
            else
            {
                for (int m = n - 1; m >= 0; m--)
                {
                    coord[m, 1] /= unitFactor;
                    coord[m, 0] /= unitFactor;
                }
            }
            return status;
        }

        public static int projGeog(PeProjcs projcs, int n, double[] coord, int direction)
        {
            int status = 0;
            switch (direction)
            {
                case 0:
                    status = projToGeog(projcs, n, coord);
                    break;


                case 1:
                    status = geogToProj(projcs, n, coord);
                    break;
            }
            return status;
        }
        
        /// <summary>
        /// PeArrays converts coord to an n-by-2 working array and back. The copy back happens
        /// whatever the status.
        /// </summary>
        public static int geogToProj(PeProjcs projcs, int n, double[] coord)
        {
            double[,] coord2 = new double[n, 2];
            int status = 0;
            PeArrays.toDoubleDimension(coord, coord2, n);
            status = geogToProj(projcs, n, coord2);
            PeArrays.toSingleDimension(coord2, coord, n);
            return status;
        }
        
        public static int projToGeog(PeProjcs projcs, int n, double[] coord)
        {
            return projToGeogCenter(projcs, n, coord, 0.0);
        }
        
        /// <summary>
        /// Same wrapper as above, around the two-dimensional projToGeogCenter.
        /// </summary>
        public static int projToGeogCenter(PeProjcs projcs, int n, double[] coord, double center_lam)
        {
            double[,] coord2 = new double[n, 2];
            PeArrays.toDoubleDimension(coord, coord2, n);
            int status = projToGeogCenter(projcs, n, coord2, center_lam);
            PeArrays.toSingleDimension(coord2, coord, n);
            return status;
        }
    }
}
