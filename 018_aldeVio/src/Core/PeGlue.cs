/*
 * Gives the geometry engine its link to the ArcGIS projection engine. It copies points between
 * Point2D arrays and the engine's n-by-2 coordinate storage, holds engine objects in small
 * wrappers that convert to the raw object and test for null with `!`, and wraps engine units so
 * that every conversion factor comes from UnitFactoryImpl.ConversionFactor. OperatorProjectCursor
 * pulls one geometry at a time from an input cursor and passes it to InternalUtils.Project with a
 * single shared ProjectionTransformation. Before projecting, it densifies an envelope as a
 * polygon. Operator's default AccelerateGeometry is also here.
 */
using System;
using ESRI.ArcGIS.PE;

namespace aldeVio
{
    /// <summary>
    /// The projection engine's coordinate array, filled from and read back as the engine's
    /// points.
    /// </summary>
    internal class PeCoordinateArray : ESRI.ArcGIS.PE.PeCoordinateArray
    {
        public PeCoordinateArray(int count)
            : base(count)
        {
        }

        public PeCoordinateArray(double[,] coords, int count)
            : base(coords, count)
        {
        }

        /// <summary>
        /// Writes x into column 0 and y into column 1 of m_coords, which is the layout ToArray
        /// reads back. points.Length sets the capacity, so every point fits.
        /// </summary>
        public PeCoordinateArray(Point2D[] points)
            : base(points.Length)
        {
            for (int i = 0; i < points.Length; i++)
            {
                m_coords[i, 0] = points[i].x;
                m_coords[i, 1] = points[i].y;
            }
        }

        /// <summary>
        /// Reads back the first Count() rows and rebuilds a new Point2D array from them, so
        /// changing the result does not touch the engine's storage.
        /// </summary>
        public Point2D[] ToArray()
        {
            Point2D[] pts = new Point2D[Count()];
            for (int i = 0; i < pts.Length; i++)
                pts[i] = new Point2D(m_coords[i, 0], m_coords[i, 1]);
            return pts;
        }
    }

    /// <summary>
    /// Holds a projection engine object for the scope of a call.
    /// </summary>
    internal class AutoPEObject<T> where T : class
    {
        /// <summary>
        /// May be null. The `!` operator and op_LogicalNot both report that case.
        /// </summary>
        protected T m_object;

        public AutoPEObject(T peObject)
        {
            m_object = peObject;
        }

        /// <summary>
        /// op_Implicit and op_LogicalNot are named methods that give the same results as the
        /// implicit conversion and the `!` operator below.
        /// </summary>
        public T op_Implicit()
        {
            return m_object;
        }

        public bool op_LogicalNot()
        {
            return m_object == null;
        }

        /// <summary>
        /// True when nothing is held. The holder itself must not be null, or reading m_object
        /// throws NullReferenceException.
        /// </summary>
        public static bool operator !(AutoPEObject<T> holder)
        {
            return holder.m_object == null;
        }

        /// <summary>
        /// Lets a holder be passed wherever T is expected. It yields null when the held object is
        /// null.
        /// </summary>
        public static implicit operator T(AutoPEObject<T> holder)
        {
            return holder.m_object;
        }
    }

    /// <summary>
    /// Fixes T to an engine coordinate system; the two classes below fix it to a linear or angular
    /// unit and to an area unit.
    /// </summary>
    internal class AutoPECoordSys : AutoPEObject<PeCoordsys>
    {
        public AutoPECoordSys(PeCoordsys coordSys) : base(coordSys) { }
    }

    internal class AutoPEUnit : AutoPEObject<PeUnit>
    {
        public AutoPEUnit(PeUnit unit) : base(unit) { }
    }

    internal class AutoPEAreaUnit : AutoPEObject<PeAreaunit>
    {
        public AutoPEAreaUnit(PeAreaunit unit) : base(unit) { }
    }

    /// <summary>
    /// Units over the projection engine's unit objects; the factor takes a value to the base
    /// unit (meter, radian, square meter).
    /// </summary>
    internal class LinearUnitImpl : LinearUnit
    {
        /// <summary>
        /// The source of every name, code and abbreviation. The factor is copied into m_factor
        /// once, at construction.
        /// </summary>
        PeUnit m_peUnit;

        public LinearUnitImpl(PeUnit unit)
        {
            m_peUnit = unit;
            m_factor = unit.getUnitFactor();
        }

        public override string GetAbbreviation() { return m_peUnit.getAbbr(); }
        public override int GetID() { return m_peUnit.getCode(); }
        public override string GetDisplayName() { return m_peUnit.getDisplay(); }
        public override string GetName() { return m_peUnit.getName(); }
        public override string GetPluralDisplayName() { return m_peUnit.getPlural(); }

        /// <summary>
        /// dstUnit must have the same unit type, or ConversionFactor throws GeometryException with
        /// invalid_argument.
        /// </summary>
        public override double GetConversionFactor(Unit dstUnit)
        {
            return UnitFactoryImpl.ConversionFactor(this, dstUnit);
        }

        /// <summary>
        /// Two units are equal only when their unit type, exact base factor and code all match.
        /// GetHashCode uses the factor alone, which stays consistent because equal units share that
        /// factor.
        /// </summary>
        public override bool Equals(object obj)
        {
            Unit u = obj as Unit;
            return u != null && u.GetUnitType() == GetUnitType() && u.GetUnitToBaseFactor() == m_factor && u.GetID() == GetID();
        }

        public override int GetHashCode()
        {
            return m_factor.GetHashCode();
        }
    }

    /// <summary>
    /// Works like LinearUnitImpl, but for angles. Because Equals compares GetUnitType(), an angular
    /// unit never equals a linear unit that has the same factor and code.
    /// </summary>
    internal class AngularUnitImpl : AngularUnit
    {
        PeUnit m_peUnit;

        public AngularUnitImpl(PeUnit unit)
        {
            m_peUnit = unit;
            m_factor = unit.getUnitFactor();
        }

        public override string GetAbbreviation() { return m_peUnit.getAbbr(); }
        public override int GetID() { return m_peUnit.getCode(); }
        public override string GetDisplayName() { return m_peUnit.getDisplay(); }
        public override string GetName() { return m_peUnit.getName(); }
        public override string GetPluralDisplayName() { return m_peUnit.getPlural(); }

        public override double GetConversionFactor(Unit dstUnit)
        {
            return UnitFactoryImpl.ConversionFactor(this, dstUnit);
        }

        public override bool Equals(object obj)
        {
            Unit u = obj as Unit;
            return u != null && u.GetUnitType() == GetUnitType() && u.GetUnitToBaseFactor() == m_factor && u.GetID() == GetID();
        }

        public override int GetHashCode()
        {
            return m_factor.GetHashCode();
        }
    }

    /// <summary>
    /// Reads the same names, code and factor as the two classes above, from an engine area unit.
    /// </summary>
    internal class AreaUnitImpl : AreaUnit
    {
        PeAreaunit m_peUnit;

        public AreaUnitImpl(PeAreaunit unit)
        {
            m_peUnit = unit;
            m_factor = unit.getUnitFactor();
        }

        public override string GetAbbreviation() { return m_peUnit.getAbbr(); }
        public override int GetID() { return m_peUnit.getCode(); }
        public override string GetDisplayName() { return m_peUnit.getDisplay(); }
        public override string GetName() { return m_peUnit.getName(); }
        public override string GetPluralDisplayName() { return m_peUnit.getPlural(); }

        public override double GetConversionFactor(Unit dstUnit)
        {
            return UnitFactoryImpl.ConversionFactor(this, dstUnit);
        }
    }

    internal static class UnitFactoryImpl
    {
        /// <summary>
        /// The unit of a coordinate system: angular for geographic, linear for projected, meters
        /// when there is none.
        /// </summary>
        public static Unit Create(PeCoordsys coordSys)
        {
            // A null system matches neither test, because `is` is false for null, and so falls
            // through to meters just like an unrecognized system.
            if (coordSys is PeGeogcs)
                return new AngularUnitImpl(((PeGeogcs)coordSys).getUnit());
            if (coordSys is PeProjcs)
                return new LinearUnitImpl(((PeProjcs)coordSys).getUnit());
            return Unit.Create((int)LinearUnit.Code.METER);
        }

        public static double ConversionFactor(Unit from, Unit to)
        {
            // Mixing kinds, such as degrees with meters, has no common base unit, so it is
            // rejected. Before the throw there is a debug assertion, but only while
            // GeometryException.m_assertOnException is set.
            if (from.GetUnitType() != to.GetUnitType())
            {
                if (GeometryException.m_assertOnException)
                    System.Diagnostics.Debug.Assert(false);
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            // Worked example: for kilometers (factor 1000) to meters (factor 1) this returns 1000,
            // so a value in the source unit times the result gives the target unit.
            return from.GetUnitToBaseFactor() / to.GetUnitToBaseFactor();
        }
    }

    public enum GeometryAccelerationDegree
    {
        enumMild,
        enumMedium,
        enumHot
    }

    /// <summary>
    /// A scale and shift in three dimensions.
    /// </summary>
    internal class Transformation3D
    {
        /// <summary>
        /// Every scale starts at 1, so an untouched instance copies points unchanged.
        /// </summary>
        double m_sx = 1, m_sy = 1, m_sz = 1;

        public void SetScale(double sx, double sy, double sz)
        {
            m_sx = sx;
            m_sy = sy;
            m_sz = sz;
        }

        /// <summary>
        /// Both arrays need at least count elements. They may be the same array, because each
        /// element is read in full before it is written.
        /// </summary>
        public void Transform(Point3D[] pointsIn, int count, Point3D[] pointsOut)
        {
            for (int i = 0; i < count; i++)
                pointsOut[i] = new Point3D(pointsIn[i].x * m_sx, pointsIn[i].y * m_sy, pointsIn[i].z * m_sz);
        }
    }

    /// <summary>
    /// Projects each geometry: from the input's projected system to its geographic one, through
    /// the geographic transformations, then into the output's projected system.
    /// </summary>
    internal class OperatorProjectCursor : GeometryCursor
    {
        GeometryCursor m_inputs;
        ProjectionTransformation m_transform;
        ProgressTracker m_progressTracker;

        public OperatorProjectCursor(GeometryCursor inputGeoms, ProjectionTransformation transform, ProgressTracker progressTracker)
        {
            if (inputGeoms == null || transform == null)
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            m_inputs = inputGeoms;
            m_transform = transform;
            m_progressTracker = progressTracker;
        }

        public override Geometry Next()
        {
            // A null from the input ends the stream, and that end is passed through as null.
            Geometry g = m_inputs.Next();
            if (g == null)
                return null;
            // An empty geometry is returned as it is, without projecting.
            if (g.IsEmpty())
                return g;
            // An envelope is turned into a densified polygon so that points along its edges, not
            // only its four corners, are projected and can widen the result. The answer is the
            // envelope of the projected polygon. This path returns before the progress check.
            if (g.GetGeometryType() == Geometry.GeometryType.enumEnvelope)
            {
                Polygon poly = new Polygon(g.GetDescription());
                poly.AddEnvelope((Envelope)g, false);
                Geometry projected = InternalUtils.Project(m_transform, InternalUtils.Densify(poly));
                Envelope env = new Envelope();
                Envelope2D e = new Envelope2D();
                projected.QueryEnvelope(ref e);
                env.SetEnvelope(e);
                return env;
            }
            // The tracker is called with -1 for both arguments. A false reply cancels the whole
            // cursor by throwing user_canceled.
            if (m_progressTracker != null && !m_progressTracker.Progress(-1, -1))
                throw new GeometryException(GeometryException.Reason.user_canceled);
            return InternalUtils.Project(m_transform, g);
        }

        /// <summary>
        /// Passes the input's ID through, so callers can match each output to its source.
        /// </summary>
        public override int GetGeometryID()
        {
            return m_inputs.GetGeometryID();
        }
    }

    public abstract partial class Operator
    {
        /// <summary>
        /// Prepares a geometry for repeated use with this operator; returns whether it did.
        /// Nothing is prepared in this engine, relations run on the geometry as it is.
        /// </summary>
        public virtual bool AccelerateGeometry(Geometry geometry, SpatialReference sr, GeometryAccelerationDegree accelDegree)
        {
            // Always false. Relations run on the geometry as given, and accelDegree has no effect.
            return false;
        }
    }
}
