// Stand-in for DotSpatial.Projections: reprojection of interleaved x,y arrays in place, handing on to
// GDAL's OSR coordinate transformation (through the OSGeo.GDAL stand-in).
using OSGeo.OSR;

namespace DotSpatial.Projections
{
    public static class Reproject
    {
        /// <summary>Reprojects numPoints x,y pairs of xy, starting at pair startIndex, in place; z (may be null) likewise.</summary>
        public static void ReprojectPoints(double[] xy, double[] z, ProjectionInfo source, ProjectionInfo dest, int startIndex, int numPoints)
        {
            if (numPoints <= 0) return;
            var x = new double[numPoints];
            var y = new double[numPoints];
            var h = new double[numPoints];
            for (int i = 0; i < numPoints; i++)
            {
                x[i] = xy[(startIndex + i) * 2];
                y[i] = xy[(startIndex + i) * 2 + 1];
                if (z != null) h[i] = z[startIndex + i];
            }
            using (var transformation = new CoordinateTransformation(source.Reference, dest.Reference))
                transformation.TransformPoints(numPoints, x, y, h);
            for (int i = 0; i < numPoints; i++)
            {
                xy[(startIndex + i) * 2] = x[i];
                xy[(startIndex + i) * 2 + 1] = y[i];
                if (z != null) z[startIndex + i] = h[i];
            }
        }
    }
}
