/*
 * Implements the longitude rotation method (9601). Both forward and inverse call ccw, which adds
 * parm[5] to every longitude and wraps the sum with PeMath.delta. Latitude is left unchanged.
 * defaults reports zero parameters.
 */
namespace ESRI.ArcGIS.PE
{
    internal class PeMthLongitudeRotation
    {
        internal static PeMethListEntry vector = new PeMethListEntry(9601, "EPSG", "7.8.4", "Longitude_Rotation", new PeMethodFunction(forward), new PeMethodFunction(inverse), null, new PeGTDefaultsFunction(defaults));


        private static int
        ccw(double[] parm,int n,double[,] coord)
        {
            double v;
            double cm=parm[5];
            for(int i=0;i<n;i++)
            {
                v=coord[i,0];
                // Forward and inverse both add parm[5] with the same sign. The return is always n,
                // the count of points touched.
                v+=cm;
                coord[i,0]=PeMath.delta(v);
            }
            return n;
        }

        internal static int 
        forward(PeGeogtran geogtran,double[] sph1,double[] sph2,double[] parm,int n,double[,] coord,double[] h)
        {
            return ccw(parm,n,coord);
        }
        internal static int 
        inverse(PeGeogtran geogtran,double[] sph1,double[] sph2,double[] parm,int n,double[,] coord,double[] h)
        {
            return ccw(parm,n,coord);
        }

        internal static int 
        defaults(PeParameter[] parms)
        {
            return 0;
        }


    }  // class PeMthLongitudeRotation
}  // namespace
