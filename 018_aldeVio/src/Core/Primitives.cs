/*
 * Supplies the value types and small helpers the rest of the engine builds on: 2D and 3D points,
 * 1D and 2D envelopes that mark emptiness with NaN, an affine 2D transform, the engine's exception
 * and progress callback, and enums for conversion modes and geodetic line types. Envelopes grow
 * through Merge, which seeds the bounds from the first value when the envelope is empty, so a run
 * of merges must start from SetEmpty, as SetFromPoints does. The structs are copied by value, so
 * mutating methods only change the variable they are called on.
 */
using System;

namespace aldeVio
{
    /// <summary>
    /// A 2D position or vector, copied by value.
    /// </summary>
    public struct Point2D
    {
        public double x;
        public double y;

        public Point2D(double x, double y)
        {
            this.x = x;
            this.y = y;
        }

        public void SetCoords(double x, double y)
        {
            this.x = x;
            this.y = y;
        }

        /// <summary>
        /// Plain Euclidean distance. For example, from (0,0) to (3,4) it is 5.
        /// </summary>
        public static double Distance(Point2D pt1, Point2D pt2)
        {
            return Math.Sqrt((pt1.x - pt2.x) * (pt1.x - pt2.x) + (pt1.y - pt2.y) * (pt1.y - pt2.y));
        }

        /// <summary>
        /// Signed distance of this point from the line through p1 and p2, positive to the right
        /// of the direction p1 to p2 (the inner side of a clockwise ring).
        /// </summary>
        public double Offset(Point2D p1, Point2D p2)
        {
            // Worked example: with p1 (0,0), p2 (1,0) and this point at (0,-1), cross is 1*(-1) -
            // 0*0 = -1 and len is 1, so the result is 1. A point below a rightward line lies to
            // its right and comes out positive.
            double len = Distance(p1, p2);
            double cross = (p2.x - p1.x) * (y - p1.y) - (p2.y - p1.y) * (x - p1.x);
            // When p1 and p2 coincide there is no line, so the unsigned distance to p1 is returned
            // instead.
            if (len == 0)
                return Distance(this, p1);
            return -cross / len;
        }

        public double Length()
        {
            return Math.Sqrt(x * x + y * y);
        }

        /// <summary>
        /// Exact comparison with no tolerance. A NaN coordinate never compares equal, not even to
        /// itself.
        /// </summary>
        public bool IsEqual(Point2D other)
        {
            return x == other.x && y == other.y;
        }

        public bool IsNaN()
        {
            return double.IsNaN(x) || double.IsNaN(y);
        }

        public override string ToString()
        {
            // String concatenation formats the doubles with the current culture, so the decimal
            // separator can vary.
            return "(" + x + ", " + y + ")";
        }
    }

    public struct Point3D
    {
        public double x;
        public double y;
        public double z;

        public Point3D(double x, double y, double z)
        {
            this.x = x;
            this.y = y;
            this.z = z;
        }

        public void SetCoords(double x, double y, double z)
        {
            this.x = x;
            this.y = y;
            this.z = z;
        }
    }

    /// <summary>
    /// A closed interval [vmin, vmax]; vmin greater than vmax means empty.
    /// </summary>
    public struct Envelope1D
    {
        public double vmin;
        public double vmax;

        public Envelope1D(double vmin, double vmax)
        {
            this.vmin = vmin;
            this.vmax = vmax;
        }

        public void SetCoords(double vmin, double vmax)
        {
            this.vmin = vmin;
            this.vmax = vmax;
        }

        /// <summary>
        /// Empty is marked by NaN. IsEmpty looks only at vmin.
        /// </summary>
        public void SetEmpty()
        {
            vmin = double.NaN;
            vmax = double.NaN;
        }

        public bool IsEmpty()
        {
            return double.IsNaN(vmin);
        }

        /// <summary>
        /// Makes vmin the smaller end. Comparisons with NaN are false, so an empty interval stays
        /// empty.
        /// </summary>
        public void Normalize()
        {
            if (vmin > vmax)
            {
                double t = vmin;
                vmin = vmax;
                vmax = t;
            }
        }

        /// <summary>
        /// NaN for an empty interval.
        /// </summary>
        public double GetWidth()
        {
            return vmax - vmin;
        }

        /// <summary>
        /// Both ends are inclusive. An empty interval contains nothing, because every comparison
        /// with NaN is false.
        /// </summary>
        public bool Contains(double v)
        {
            return v >= vmin && v <= vmax;
        }

        public bool Contains(Envelope1D other)
        {
            return other.vmin >= vmin && other.vmax <= vmax;
        }

        /// <summary>
        /// The first value on an empty interval gives zero width. For example, from empty, merging
        /// 5 and then 2 gives [2, 5].
        /// </summary>
        public void Merge(double v)
        {
            if (IsEmpty())
            {
                vmin = v;
                vmax = v;
                return;
            }
            if (v < vmin) vmin = v;
            if (v > vmax) vmax = v;
        }
    }

    /// <summary>
    /// An axis-aligned rectangle. An empty envelope has NaN xmin.
    /// </summary>
    public struct Envelope2D
    {
        public double xmin;
        public double ymin;
        public double xmax;
        public double ymax;

        public Envelope2D(double xmin, double ymin, double xmax, double ymax)
        {
            this.xmin = xmin;
            this.ymin = ymin;
            this.xmax = xmax;
            this.ymax = ymax;
        }

        public static Envelope2D Construct(double xmin, double ymin, double xmax, double ymax)
        {
            return new Envelope2D(xmin, ymin, xmax, ymax);
        }

        public void SetCoords(double xmin, double ymin, double xmax, double ymax)
        {
            this.xmin = xmin;
            this.ymin = ymin;
            this.xmax = xmax;
            this.ymax = ymax;
        }

        public void SetCoords(Envelope2D other)
        {
            // Copies all four fields of other in one assignment.
            this = other;
        }

        public void SetEmpty()
        {
            xmin = double.NaN;
            ymin = double.NaN;
            xmax = double.NaN;
            ymax = double.NaN;
        }

        /// <summary>
        /// Only xmin is tested. Every method in this struct that checks emptiness goes through this
        /// call.
        /// </summary>
        public bool IsEmpty()
        {
            return double.IsNaN(xmin);
        }

        public double GetWidth()
        {
            return xmax - xmin;
        }

        public double GetHeight()
        {
            return ymax - ymin;
        }

        /// <summary>
        /// NaN coordinates for an empty envelope.
        /// </summary>
        public Point2D GetCenter()
        {
            return new Point2D((xmin + xmax) * 0.5, (ymin + ymax) * 0.5);
        }

        /// <summary>
        /// Worked example: from empty, merging (1,2) and then (3,-1) gives x [1,3] and y [-1,2].
        /// </summary>
        public void Merge(double x, double y)
        {
            if (IsEmpty())
            {
                xmin = xmax = x;
                ymin = ymax = y;
                return;
            }
            if (x < xmin) xmin = x;
            if (x > xmax) xmax = x;
            if (y < ymin) ymin = y;
            if (y > ymax) ymax = y;
        }

        public void Merge(Point2D pt)
        {
            Merge(pt.x, pt.y);
        }

        /// <summary>
        /// Merging the two opposite corners is enough to cover the whole of other. An empty other
        /// changes nothing.
        /// </summary>
        public void Merge(Envelope2D other)
        {
            if (other.IsEmpty())
                return;
            Merge(other.xmin, other.ymin);
            Merge(other.xmax, other.ymax);
        }

        /// <summary>
        /// Grows each side by dx or dy, so the width grows by 2*dx. An empty envelope stays empty,
        /// and negative amounts shrink the box.
        /// </summary>
        public void Inflate(double dx, double dy)
        {
            if (IsEmpty())
                return;
            xmin -= dx;
            xmax += dx;
            ymin -= dy;
            ymax += dy;
        }

        public void Move(double dx, double dy)
        {
            if (IsEmpty())
                return;
            xmin += dx;
            xmax += dx;
            ymin += dy;
            ymax += dy;
        }

        /// <summary>
        /// Boundaries are inclusive. An empty envelope contains nothing.
        /// </summary>
        public bool Contains(double x, double y)
        {
            return !IsEmpty() && x >= xmin && x <= xmax && y >= ymin && y <= ymax;
        }

        public bool Contains(Point2D pt)
        {
            return Contains(pt.x, pt.y);
        }

        public bool Contains(Envelope2D other)
        {
            return !IsEmpty() && !other.IsEmpty() && other.xmin >= xmin && other.xmax <= xmax && other.ymin >= ymin && other.ymax <= ymax;
        }

        /// <summary>
        /// Touching edges count as intersecting. For example, x ranges [0,1] and [1,2] with
        /// overlapping y give true. QuickTest2D relies on this to leave touching geometries
        /// undecided.
        /// </summary>
        public bool IsIntersecting(Envelope2D other)
        {
            return !IsEmpty() && !other.IsEmpty() && xmin <= other.xmax && other.xmin <= xmax && ymin <= other.ymax && other.ymin <= ymax;
        }

        public void Normalize()
        {
            if (IsEmpty())
                return;
            if (xmin > xmax) { double t = xmin; xmin = xmax; xmax = t; }
            if (ymin > ymax) { double t = ymin; ymin = ymax; ymax = t; }
        }

        /// <summary>
        /// The envelope of the first count points of an n-by-2 array.
        /// </summary>
        public void SetFromPoints(double[,] coords, int count)
        {
            // Clearing first lets the first point seed the bounds. A count of 0 leaves the
            // envelope empty, and count must not exceed the array's rows.
            SetEmpty();
            for (int i = 0; i < count; i++)
                Merge(coords[i, 0], coords[i, 1]);
        }

        /// <summary>
        /// Copies the raw bounds, so an empty envelope gives an interval whose vmin is NaN, which
        /// Envelope1D.IsEmpty also reports as empty.
        /// </summary>
        public void QueryIntervalX(ref Envelope1D interval)
        {
            interval.SetCoords(xmin, xmax);
        }

        public void QueryIntervalY(ref Envelope1D interval)
        {
            interval.SetCoords(ymin, ymax);
        }

        public Envelope1D QueryIntervalX()
        {
            return new Envelope1D(xmin, xmax);
        }
    }

    /// <summary>
    /// An affine transformation x' = xx*x + xy*y + xd, y' = yx*x + yy*y + yd.
    /// </summary>
    public class Transformation2D : CloneableObject
    {
        /// <summary>
        /// The defaults form the identity: xx and yy are 1 and the other terms are 0.
        /// </summary>
        public double xx = 1, xy, xd, yx, yy = 1, yd;

        public Transformation2D()
        {
        }

        public Transformation2D(double scale)
        {
            SetScale(scale);
        }

        public void SetIdentity()
        {
            xx = 1; xy = 0; xd = 0;
            yx = 0; yy = 1; yd = 0;
        }

        /// <summary>
        /// Resets to the identity first, so any earlier scale or rotation is dropped rather than
        /// combined.
        /// </summary>
        public void SetShift(double dx, double dy)
        {
            SetIdentity();
            xd = dx;
            yd = dy;
        }

        public void SetScale(double scale)
        {
            SetScale(scale, scale);
        }

        /// <summary>
        /// Also starts from the identity, so an earlier shift is lost.
        /// </summary>
        public void SetScale(double scaleX, double scaleY)
        {
            SetIdentity();
            xx = scaleX;
            yy = scaleY;
        }

        public bool IsIdentity()
        {
            return xx == 1 && xy == 0 && xd == 0 && yx == 0 && yy == 1 && yd == 0;
        }

        public Point2D Transform(Point2D pt)
        {
            return new Point2D(xx * pt.x + xy * pt.y + xd, yx * pt.x + yy * pt.y + yd);
        }

        public void Transform(Point2D[] pts, int count, Point2D[] dst)
        {
            for (int i = 0; i < count; i++)
                dst[i] = Transform(pts[i]);
        }

        /// <summary>
        /// Worked example: for x' = 2x + 4, det is 2, ixx is 0.5 and ixd is -(0.5*4) = -2, giving x
        /// = 0.5x' - 2. When det is 0 there is no inverse, and every term is set to 0, which maps
        /// all points to the origin.
        /// </summary>
        public void Invert()
        {
            double det = xx * yy - xy * yx;
            if (det == 0)
            {
                xx = xy = xd = yx = yy = yd = 0;
                return;
            }
            double ixx = yy / det, ixy = -xy / det, iyx = -yx / det, iyy = xx / det;
            double ixd = -(ixx * xd + ixy * yd), iyd = -(iyx * xd + iyy * yd);
            xx = ixx; xy = ixy; xd = ixd; yx = iyx; yy = iyy; yd = iyd;
        }

        /// <summary>
        /// The fields are all doubles, so the member-wise copy is fully independent of the
        /// original.
        /// </summary>
        public override object Clone()
        {
            return MemberwiseClone();
        }
    }

    /// <summary>
    /// Base of the engine's classes that copy themselves.
    /// </summary>
    public abstract class CloneableObject : ICloneable
    {
        public abstract object Clone();
    }

    internal static class MathUtils
    {
        public static double CopySign(double x, double y)
        {
            // Returns the magnitude of x with the sign of y. A y of -0.0 passes the >= 0 test and
            // counts as positive, while a NaN y gives a negative result.
            return y >= 0 ? Math.Abs(x) : -Math.Abs(x);
        }

        public static double FMod(double x, double y)
        {
            // C#'s % keeps the sign of x. For example, -7 % 3 is -1.
            return x % y;
        }

        public static double Sqr(double v)
        {
            return v * v;
        }
    }

    internal static class NumberUtils
    {
        public static double NaN()
        {
            return double.NaN;
        }

        public static bool IsNaN(double v)
        {
            return double.IsNaN(v);
        }

        public static long DoubleToInt64Bits(double v)
        {
            return BitConverter.DoubleToInt64Bits(v);
        }

        public static int DoubleToInt(double v)
        {
            // The cast truncates toward zero. For example, -2.7 becomes -2.
            return (int)v;
        }
    }

    internal static class AngleUtils
    {
        public static double ConvertToDegrees(double radians)
        {
            return radians * 180.0 / Math.PI;
        }

        /// <summary>
        /// Signed shortest turn from a1 to a2 in degrees, in (-180, 180].
        /// </summary>
        public static double ShorterArcDistance(double a1, double a2)
        {
            // Because % keeps the sign of its left operand, d starts within (-360, 360), and one
            // adjustment brings it into range. For example, from 350 to 10, d is -340 and becomes
            // 20. From 10 to 350, d is 340 and becomes -20.
            double d = (a2 - a1) % 360.0;
            if (d > 180.0) d -= 360.0;
            else if (d <= -180.0) d += 360.0;
            return d;
        }
    }

    /// <summary>
    /// The error every engine call throws; Reason tells the kind.
    /// </summary>
    public class GeometryException : Exception
    {
        /// <summary>
        /// Static and shared by all callers. When it is set, the engine's throw sites fire a debug
        /// assertion before throwing.
        /// </summary>
        public static bool m_assertOnException = false;

        public enum Reason
        {
            invalid_argument,
            invalid_call,
            index_out_of_bounds,
            internal_error,
            not_implemented,
            conversion_failed,
            user_canceled,
            sg_error
        }

        /// <summary>
        /// sgErrorCode stays 0 unless the two-argument constructor is used. That constructor also
        /// appends the code to the message.
        /// </summary>
        public Reason reason;
        public int sgErrorCode;

        public GeometryException(Reason reason)
            : base(reason.ToString())
        {
            this.reason = reason;
        }

        public GeometryException(Reason reason, int sgError)
            : base(reason.ToString() + " " + sgError)
        {
            this.reason = reason;
            sgErrorCode = sgError;
        }
    }

    /// <summary>
    /// Lets a caller follow and cancel a long operation: Progress returns false to cancel.
    /// </summary>
    public abstract class ProgressTracker
    {
        /// <summary>
        /// A false return asks the operation to stop. OperatorProjectCursor reacts by throwing
        /// user_canceled.
        /// </summary>
        public abstract bool Progress(int step, int totalExpectedSteps);
    }

    public enum MgrsConversionMode
    {
        mgrsAutomatic = 0,
        mgrsNewStyle = 1,
        mgrsOldStyle = 2,
        mgrsNewWith180InZone01 = 3,
        mgrsOldWith180InZone01 = 4
    }

    /// <summary>
    /// Flag values are meant to be combined bitwise, and 0 means no option is set.
    /// </summary>
    [Flags]
    public enum UtmConversionModeFlags
    {
        utmDefault = 0,
        utmNorthSouthIndicators = 1
    }

    [Flags]
    public enum GlobalAreaConversionModeFlags
    {
        garsLowerLeft = 0,
        garsCenter = 1
    }

    public class GeodeticCurve
    {
        /// <summary>
        /// The values are the projection engine's line-type codes.
        /// </summary>
        public enum Type
        {
            TYPE_GEODESIC = 0,
            TYPE_LOXODROME = 1,
            TYPE_GREAT_ELLIPTIC = 2,
            TYPE_NORMAL_SECTION = 3,
            TYPE_SHAPE_PRESERVING = 4
        }
    }
}
