// Stand-in for the CAD drawing database (namespace Autodesk.AutoCAD.Geometry): 2D and 3D points and the
// plane points are projected onto.
namespace Autodesk.AutoCAD.Geometry
{
    public struct Point2d
    {
        public Point2d(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double X { get; }

        public double Y { get; }
    }

    public struct Point3d
    {
        public Point3d(double x, double y, double z)
        {
            X = x;
            Y = y;
            Z = z;
        }

        public double X { get; }

        public double Y { get; }

        public double Z { get; }

        /// <summary>The point in the plane's 2D coordinates.</summary>
        public Point2d Convert2d(Plane plane) => new Point2d(X - plane.Origin.X, Y - plane.Origin.Y);
    }

    /// <summary>A plane parallel to XY; the default one is the XY plane through the origin.</summary>
    public class Plane
    {
        public Point3d Origin { get; } = new Point3d(0, 0, 0);
    }
}
