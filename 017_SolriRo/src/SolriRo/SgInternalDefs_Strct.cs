/*
 * Declares small value records used by the geometry code: integer-coordinate lines, circle and
 * ellipse descriptions, a shell record with paired index fields and an envelope, a snapped point
 * with a mask, and enums for the duplicate-shift mode and for shape-pair combinations.
 */
namespace SolriRo
{
    internal struct ZLINE
    {
        /// <summary>
        /// Both endpoints are stored as four plain long coordinates rather than as point structs.
        /// </summary>
        public long x1, y1, x2, y2;
    }

    internal struct SgIntLine
    {
        public SgIntPoint p1, p2;
    }

    internal struct SgSimpleIntLine
    {
        public SgSimpleIntPoint p1, p2;
    }

    internal struct SgHorizonList
    {
        public ESRI.ArcGIS.PE.PeHorizon horizon;
        public int fromPe;
        public SgShapeEnvelope envelope;
    }

    internal struct SgEllipse
    {
        public SgIntPoint centerPoint;
        public long semiMajorAxis, semiMinorAxis;
        public double angleOfRotation;
        public int numberOfPoints;
    }

    internal struct SgCircle
    {
        public SgIntPoint centerPoint;
        public long radius;
        public int numberOfPoints;
    }

    internal struct SHELL
    {
        public int ifirst, ilast, ifirstpath, ilastpath, ifirstgroup, ilastgroup;
        public double area;
        public ENVELOPE win;
        public uint partno, shellno;
        public ushort type, state;
    }

    internal struct SNAPPED_POINT
    {
        public long x, y, z;
        public uint mask;
    }

    internal enum SgDuplicateShift
    {
        SgNoDuplicate = 0,
        SgDuplicateAndShiftPositive360 = 1,
        SgDuplicateAndShiftNegative360 = 2
    }

    internal enum SgShapeCombinationType
    {
        eSgPointPoint = 0,
        eSgPointLine = 1,
        eSgLinePoint = 2,
        eSgPointArea = 3,
        eSgAreaPoint = 4,
        eSgLineLine = 5,
        eSgLineArea = 6,
        eSgAreaLine = 7,
        eSgAreaArea = 8
    }

    /// <summary>
    /// The same pair names carry different numbers here than in SgShapeCombinationType: point-point
    /// is 5 here but 0 there, so values must not be cast between the two enums. eSgsLastDim equals
    /// the count of the eight members before it.
    /// </summary>
    internal enum SgsDimIndex
    {
        eSgsLiLi = 0,
        eSgsPtLi = 1,
        eSgsLiPt = 2,
        eSgsPtArea = 3,
        eSgsAreaPt = 4,
        eSgsPtPt = 5,
        eSgsLiArea = 6,
        eSgsAreaLi = 7,
        eSgsLastDim = 8
    }
}
