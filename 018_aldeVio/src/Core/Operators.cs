/*
 * Declares the geometry engine's operator model: each operation is an abstract Operator subclass
 * that reports its OperatorType and keeps the factory that made it. OperatorFactoryLocal is a
 * single shared factory. It maps a type to a constructor and hands out one cached instance per
 * type. Callers get the factory through GetInstance, ask GetOperator for a type, cast the result
 * to the matching abstract class and call its Execute overloads. Some abstract classes also
 * provide concrete single-geometry overloads. These wrap the input in a one-item cursor and return
 * the cursor's first result.
 */
using System;
using System.Collections.Generic;

namespace aldeVio
{
    public abstract partial class Operator
    {
        /// <summary>
        /// Identifies an operation: it is the key of the factory's creator table and cache, and the
        /// value each concrete class returns from GetOperatorType. Inserting a member changes the
        /// integer value of every member after it.
        /// </summary>
        public enum OperatorType
        {
            Project,
            ExportToJson,
            ImportFromJson,
            ExportToESRIShape,
            ImportFromESRIShape,
            Proximity2D,
            Centroid2D,
            Relate,
            Equals,
            Disjoint,
            Intersects,
            Within,
            Contains,
            Crosses,
            Touches,
            Overlaps,
            Buffer,
            Distance,
            Intersection,
            Clip,
            Cut,
            DensifyByLength,
            DensifyByAngle,
            LabelPoint,
            GeodesicBuffer,
            GeodeticDensifyByLength,
            ShapePreservingDensify,
            GeodeticLength,
            GeodeticArea,
            Simplify,
            SimplifyOGC,
            Offset,
            Generalize,
            ExportToWkb,
            ImportFromWkb,
            ExportToWkt,
            ImportFromWkt,
            ImportFromGeoJson,
            ExportToGeoJson,
            SymmetricDifference,
            ConvexHull,
            Boundary,
            ImportFromESRIShapeSG,
            ExportToESRIShapeSG,
            ShapePreservingLength,
            ShapePreservingArea,
            GeodeticDistance,
            Union,
            Difference
        }

        /// <summary>
        /// The factory that created this operator; OperatorFactoryLocal passes itself, so every
        /// operator it builds points back at the singleton.
        /// </summary>
        protected OperatorFactory m_engine;

        protected Operator(OperatorFactory engine)
        {
            m_engine = engine;
        }

        public abstract OperatorType GetOperatorType();

        /// <summary>
        /// Gives the operator's code a way back to the factory so it can fetch other operators
        /// through the same instance.
        /// </summary>
        public OperatorFactory GetEngine()
        {
            return m_engine;
        }
    }

    /// <summary>
    /// Contract for operator lookup: GetOperator returns an instance for a type, and
    /// IsOperatorSupported tells beforehand whether that call can succeed.
    /// </summary>
    public abstract class OperatorFactory
    {
        public abstract Operator GetOperator(Operator.OperatorType type);

        public abstract bool IsOperatorSupported(Operator.OperatorType type);
    }

    /// <summary>
    /// The engine's one operator factory: each operator is made on first request and then shared.
    /// </summary>
    public class OperatorFactoryLocal : OperatorFactory
    {
        /// <summary>
        /// Created once when the class is first used; because the constructor is private, this is
        /// the only instance and GetInstance always returns it.
        /// </summary>
        static readonly OperatorFactoryLocal st_instance = new OperatorFactoryLocal();

        /// <summary>
        /// Sends the relation operators to RelationalOperations instead of the SG shape library,
        /// whose relation code is not part of this build.
        /// </summary>
        public bool m_bNewRel = true;

        /// <summary>
        /// Cache of operators already built, one per type, filled by GetOperator and never emptied.
        /// It is also the lock object that serializes lookups.
        /// </summary>
        readonly Dictionary<Operator.OperatorType, Operator> m_operators = new Dictionary<Operator.OperatorType, Operator>();

        /// <summary>
        /// Fixed table of constructors, one per supported type; the creator receives the factory so
        /// the new operator can store it as its engine. A type without an entry is unsupported:
        /// Intersection, Clip and ConvexHull, for example, have enum values but no creator, so
        /// IsOperatorSupported returns false and GetOperator throws for them.
        /// </summary>
        static readonly Dictionary<Operator.OperatorType, Func<OperatorFactory, Operator>> st_creators = new Dictionary<Operator.OperatorType, Func<OperatorFactory, Operator>>
        {
            { Operator.OperatorType.Project, e => new OperatorProjectLocal(e) },
            { Operator.OperatorType.ImportFromJson, e => new OperatorImportFromJSONLocal(e) },
            { Operator.OperatorType.ImportFromESRIShape, e => new OperatorImportFromESRIShapeLocal(e) },
            { Operator.OperatorType.ExportToESRIShape, e => new OperatorExportToESRIShapeLocal(e) },
            { Operator.OperatorType.ImportFromWkb, e => new OperatorImportFromWKBLocal(e) },
            { Operator.OperatorType.ImportFromWkt, e => new OperatorImportFromWKTLocal(e) },
            { Operator.OperatorType.Relate, e => new OperatorRelateLocal(e) },
            { Operator.OperatorType.Equals, e => new OperatorEqualsLocal(e) },
            { Operator.OperatorType.Disjoint, e => new OperatorDisjointLocal(e) },
            { Operator.OperatorType.Intersects, e => new OperatorIntersectsLocal(e) },
            { Operator.OperatorType.Within, e => new OperatorWithinLocal(e) },
            { Operator.OperatorType.Contains, e => new OperatorContainsLocal(e) },
            { Operator.OperatorType.Crosses, e => new OperatorCrossesLocal(e) },
            { Operator.OperatorType.Touches, e => new OperatorTouchesLocal(e) },
            { Operator.OperatorType.Overlaps, e => new OperatorOverlapsLocal(e) },
            { Operator.OperatorType.Buffer, e => new OperatorBufferLocal(e) },
            { Operator.OperatorType.Distance, e => new OperatorDistanceLocal(e) },
            { Operator.OperatorType.Cut, e => new OperatorCutLocal(e) },
            { Operator.OperatorType.DensifyByLength, e => new OperatorDensifyByLengthLocal(e) },
            { Operator.OperatorType.LabelPoint, e => new OperatorLabelPointLocal(e) },
            { Operator.OperatorType.GeodeticDensifyByLength, e => new OperatorGeodeticDensifyByLengthLocal(e) },
            { Operator.OperatorType.GeodeticLength, e => new OperatorGeodeticLengthLocal(e) },
            { Operator.OperatorType.GeodeticArea, e => new OperatorGeodeticAreaLocal(e) },
            { Operator.OperatorType.GeodeticDistance, e => new OperatorGeodeticDistanceLocal(e) },
            { Operator.OperatorType.Simplify, e => new OperatorSimplifyLocal(e) },
            { Operator.OperatorType.Offset, e => new OperatorOffsetLocal(e) },
            { Operator.OperatorType.SymmetricDifference, e => new OperatorSymmetricDifferenceLocal(e) },
            { Operator.OperatorType.Union, e => new OperatorUnionLocal(e) },
            { Operator.OperatorType.Difference, e => new OperatorDifferenceLocal(e) }
        };

        /// <summary>
        /// Private so no second factory with its own cache can be made; use GetInstance.
        /// </summary>
        OperatorFactoryLocal()
        {
        }

        public static OperatorFactoryLocal GetInstance()
        {
            return st_instance;
        }

        /// <summary>
        /// Returns the cached operator for the type, creating and caching it on the first request,
        /// so repeated calls hand back the same object.
        /// </summary>
        public override Operator GetOperator(Operator.OperatorType type)
        {
            // The lookup, creation and store all run under one lock, so two threads asking for the
            // same new type get one shared instance and the constructor runs only once.
            lock (m_operators)
            {
                Operator op;
                if (m_operators.TryGetValue(type, out op))
                    return op;
                Func<OperatorFactory, Operator> create;
                // Unknown types throw not_implemented and leave the cache unchanged, so a later
                // call throws again.
                if (!st_creators.TryGetValue(type, out create))
                    throw new GeometryException(GeometryException.Reason.not_implemented);
                // The creator receives this factory as the engine; the new instance goes into the
                // cache before it is returned.
                op = create(this);
                m_operators[type] = op;
                return op;
            }
        }

        /// <summary>
        /// Reads only the static creator table, which nothing changes after initialization, so it
        /// needs no lock and never creates an operator.
        /// </summary>
        public override bool IsOperatorSupported(Operator.OperatorType type)
        {
            return st_creators.ContainsKey(type);
        }
    }

    /// <summary>
    /// Common base of the eight predicate operators: all share this Execute signature returning a
    /// bool for the pair, so a caller can cast any of them to OperatorSimpleRelation and call it
    /// the same way. Each subclass below only fixes the type it reports.
    /// </summary>
    public abstract class OperatorSimpleRelation : Operator
    {
        protected OperatorSimpleRelation(OperatorFactory engine) : base(engine) { }

        public abstract bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, ProgressTracker progressTracker);
    }

    public abstract class OperatorContains : OperatorSimpleRelation
    {
        protected OperatorContains(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Contains; }
    }

    public abstract class OperatorCrosses : OperatorSimpleRelation
    {
        protected OperatorCrosses(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Crosses; }
    }

    public abstract class OperatorDisjoint : OperatorSimpleRelation
    {
        protected OperatorDisjoint(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Disjoint; }
    }

    public abstract class OperatorEquals : OperatorSimpleRelation
    {
        protected OperatorEquals(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Equals; }
    }

    public abstract class OperatorIntersects : OperatorSimpleRelation
    {
        protected OperatorIntersects(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Intersects; }
    }

    public abstract class OperatorOverlaps : OperatorSimpleRelation
    {
        protected OperatorOverlaps(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Overlaps; }
    }

    public abstract class OperatorTouches : OperatorSimpleRelation
    {
        protected OperatorTouches(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Touches; }
    }

    public abstract class OperatorWithin : OperatorSimpleRelation
    {
        protected OperatorWithin(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Within; }
    }

    /// <summary>
    /// Kept apart from the simple relations because its Execute takes the extra string scl along
    /// with the two geometries.
    /// </summary>
    public abstract class OperatorRelate : Operator
    {
        protected OperatorRelate(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Relate; }

        public abstract bool Execute(Geometry inputGeom1, Geometry inputGeom2, SpatialReference sr, string scl, ProgressTracker progressTracker);
    }

    /// <summary>
    /// Offers a single-geometry Execute and a cursor Execute; bForceSimplify is passed through to
    /// the implementation.
    /// </summary>
    public abstract class OperatorSimplify : Operator
    {
        protected OperatorSimplify(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Simplify; }

        public abstract Geometry Execute(Geometry geom, SpatialReference sr, bool bForceSimplify, ProgressTracker progressTracker);

        public abstract GeometryCursor Execute(GeometryCursor geoms, SpatialReference sr, bool bForceSimplify, ProgressTracker progressTracker);
    }

    public abstract class OperatorUnion : Operator
    {
        protected OperatorUnion(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Union; }

        /// <summary>
        /// The cursor form is the one implementations must supply; both overloads below route
        /// through it.
        /// </summary>
        public abstract GeometryCursor Execute(GeometryCursor inputGeometries, SpatialReference sr, ProgressTracker progressTracker);

        /// <summary>
        /// Wraps the sequence in a SimpleGeometryCursor and defers to the cursor overload, so its
        /// result is whatever that overload yields.
        /// </summary>
        public GeometryCursor Execute(IEnumerable<Geometry> inputGeometries, SpatialReference sr, ProgressTracker progressTracker)
        {
            return Execute(new SimpleGeometryCursor(inputGeometries), sr, progressTracker);
        }

        /// <summary>
        /// Puts the two geometries in a two-item cursor and returns only the first geometry the
        /// resulting cursor yields, or null if it yields none.
        /// </summary>
        public Geometry Execute(Geometry geom1, Geometry geom2, SpatialReference sr, ProgressTracker progressTracker)
        {
            return Execute(new SimpleGeometryCursor(new[] { geom1, geom2 }), sr, progressTracker).Next();
        }
    }

    public abstract class OperatorDifference : Operator
    {
        protected OperatorDifference(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Difference; }

        /// <summary>
        /// The subtractor arrives as a cursor as well; the single-geometry overload takes one of
        /// each.
        /// </summary>
        public abstract GeometryCursor Execute(GeometryCursor inputGeometries, GeometryCursor subtractor, SpatialReference sr, ProgressTracker progressTracker);

        public abstract Geometry Execute(Geometry inputGeometry, Geometry subtractor, SpatialReference sr, ProgressTracker progressTracker);
    }

    public abstract class OperatorSymmetricDifference : Operator
    {
        protected OperatorSymmetricDifference(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.SymmetricDifference; }

        /// <summary>
        /// Takes the right-hand geometries as a cursor alongside the inputs.
        /// </summary>
        public abstract GeometryCursor Execute(GeometryCursor inputGeometries, GeometryCursor rightGeometry, SpatialReference sr, ProgressTracker progressTracker);
    }

    public abstract class OperatorCut : Operator
    {
        protected OperatorCut(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Cut; }

        /// <summary>
        /// Returns a cursor because one cut can produce several pieces; the cutter must be a
        /// Polyline.
        /// </summary>
        public abstract GeometryCursor Execute(bool bConsiderTouch, Geometry cuttee, Polyline cutter, SpatialReference sr, ProgressTracker progressTracker);
    }

    public abstract class OperatorBuffer : Operator
    {
        protected OperatorBuffer(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Buffer; }

        /// <summary>
        /// The cursor form takes an array of distances and a bUnion flag; the single form takes one
        /// distance.
        /// </summary>
        public abstract GeometryCursor Execute(GeometryCursor inputGeometries, SpatialReference sr, double[] distances, bool bUnion, ProgressTracker progressTracker);

        public abstract Geometry Execute(Geometry inputGeometry, SpatialReference sr, double distance, ProgressTracker progressTracker);
    }

    public abstract class OperatorDistance : Operator
    {
        protected OperatorDistance(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Distance; }

        public abstract double Execute(Geometry geom1, Geometry geom2, SpatialReference sr, ProgressTracker progressTracker);
    }

    public abstract class OperatorDensifyByLength : Operator
    {
        protected OperatorDensifyByLength(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.DensifyByLength; }

        public abstract GeometryCursor Execute(GeometryCursor inputGeometries, double maxLength, ProgressTracker progressTracker);

        public abstract Geometry Execute(Geometry inputGeometry, double maxLength, ProgressTracker progressTracker);
    }

    public abstract class OperatorLabelPoint : Operator
    {
        protected OperatorLabelPoint(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.LabelPoint; }

        public abstract Geometry Execute(Geometry geom, ProgressTracker progressTracker);

        public abstract GeometryCursor Execute(GeometryCursor geoms, ProgressTracker progressTracker);
    }

    public abstract class OperatorOffset : Operator
    {
        /// <summary>
        /// Corner style for offset curves.
        /// </summary>
        public enum JoinType
        {
            Round,
            Bevel,
            Miter,
            Square
        }

        protected OperatorOffset(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Offset; }

        /// <summary>
        /// Both overloads take the same offset parameters; the cursor form applies them to every
        /// geometry.
        /// </summary>
        public abstract Geometry Execute(Geometry inputGeometry, SpatialReference sr, double distance, JoinType joins, double bevelRation, double flattenError, ProgressTracker progressTracker);

        public abstract GeometryCursor Execute(GeometryCursor inputGeometries, SpatialReference sr, double distance, JoinType joins, double bevelRation, double flattenError, ProgressTracker progressTracker);
    }

    public abstract class OperatorProject : Operator
    {
        protected OperatorProject(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.Project; }

        public abstract Geometry Execute(Geometry inputGeom, ProjectionTransformation transform, ProgressTracker progressTracker);
        public abstract GeometryCursor Execute(GeometryCursor inputGeoms, ProjectionTransformation transform, ProgressTracker progressTracker);
        /// <summary>
        /// Transforms the first count points of pointsIn and writes them to pointsOut; there are
        /// overloads for 3D and 2D points.
        /// </summary>
        public abstract int Transform(ProjectionTransformation transform, Point3D[] pointsIn, int count, Point3D[] pointsOut);
        public abstract int Transform(ProjectionTransformation transform, Point2D[] pointsIn, int count, Point2D[] pointsOut);
        public abstract Geometry FoldInto360Range(Geometry geom, SpatialReference pannableSR);
        public abstract Geometry FoldInto360RangeGeodetic(Geometry geom, SpatialReference pannableSR, GeodeticCurve.Type curveType);
    }

    public abstract class OperatorImportFromESRIShape : Operator
    {
        protected OperatorImportFromESRIShape(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.ImportFromESRIShape; }

        public abstract GeometryCursor Execute(int importFlags, Geometry.GeometryType type, ByteBufferCursor shapeBuffers, ProgressTracker progressTracker);

        /// <summary>
        /// Wraps one buffer in a SimpleByteBufferCursor and returns the first geometry decoded from
        /// it.
        /// </summary>
        public Geometry Execute(int importFlags, Geometry.GeometryType type, ByteBuffer shapeBuffer, ProgressTracker progressTracker)
        {
            return Execute(importFlags, type, new SimpleByteBufferCursor(shapeBuffer), progressTracker).Next();
        }
    }

    public abstract class OperatorExportToESRIShape : Operator
    {
        protected OperatorExportToESRIShape(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.ExportToESRIShape; }

        public abstract ByteBufferCursor Execute(int exportFlags, GeometryCursor geometryCursor);

        /// <summary>
        /// Wraps the geometry in a one-item cursor and returns the first buffer produced;
        /// progressTracker is accepted but not passed to the cursor overload.
        /// </summary>
        public ByteBuffer Execute(int exportFlags, Geometry geometry, ProgressTracker progressTracker)
        {
            return Execute(exportFlags, new SimpleGeometryCursor(geometry)).Next();
        }
    }

    public abstract class OperatorImportFromWKB : Operator
    {
        protected OperatorImportFromWKB(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.ImportFromWkb; }

        public abstract GeometryCursor Execute(int importFlags, Geometry.GeometryType type, ByteBufferCursor wkbBuffers, ProgressTracker progressTracker);
    }

    public abstract class OperatorImportFromWKT : Operator
    {
        protected OperatorImportFromWKT(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.ImportFromWkt; }

        public abstract Geometry Execute(int importFlags, Geometry.GeometryType type, string wktString, ProgressTracker progressTracker);

        public abstract GeometryCursor Execute(int importFlags, Geometry.GeometryType type, StringCursor wktStrings, ProgressTracker progressTracker);
    }

    public abstract class OperatorImportFromJSON : Operator
    {
        protected OperatorImportFromJSON(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.ImportFromJson; }

        /// <summary>
        /// Parser and single-string forms return a MapGeometry; the StringCursor form returns a
        /// GeometryCursor. The last two methods read a geometry or a spatial reference alone from a
        /// parser.
        /// </summary>
        public abstract MapGeometry Execute(int importFlags, Geometry.GeometryType type, JSONParser jsonParser, ProgressTracker progressTracker);
        public abstract MapGeometry Execute(int importFlags, Geometry.GeometryType type, string @string, ProgressTracker progressTracker);
        public abstract GeometryCursor Execute(int importFlags, Geometry.GeometryType type, StringCursor strings, ProgressTracker progressTracker);
        public abstract Geometry ImportGeometry(int importFlags, Geometry.GeometryType type, JSONParser jsonParser, ProgressTracker progressTracker);
        public abstract SpatialReference ImportSpatialReference(JSONParser jsonParser, ProgressTracker progressTracker);
    }

    public abstract class OperatorGeodeticDensifyByLength : Operator
    {
        protected OperatorGeodeticDensifyByLength(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.GeodeticDensifyByLength; }

        public abstract GeometryCursor Execute(GeometryCursor geoms, double maxSegmentLengthMeters, SpatialReference sr, GeodeticCurve.Type curveType, ProgressTracker progressTracker);

        /// <summary>
        /// Single-geometry convenience: builds a one-item cursor, runs the cursor overload and
        /// returns its first result.
        /// </summary>
        public Geometry Execute(Geometry geom, double maxSegmentLengthMeters, SpatialReference sr, GeodeticCurve.Type curveType, ProgressTracker progressTracker)
        {
            return Execute(new SimpleGeometryCursor(geom), maxSegmentLengthMeters, sr, curveType, progressTracker).Next();
        }
    }

    public abstract class OperatorGeodeticDistance : Operator
    {
        protected OperatorGeodeticDistance(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.GeodeticDistance; }

        /// <summary>
        /// Takes the curve type as well as the spatial reference, like the geodetic length and area
        /// operators.
        /// </summary>
        public abstract double Execute(Geometry geom1, Geometry geom2, SpatialReference spatialRef, GeodeticCurve.Type curveType, ProgressTracker progressTracker);
    }

    public abstract class OperatorGeodeticLength : Operator
    {
        protected OperatorGeodeticLength(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.GeodeticLength; }

        public abstract double Execute(Geometry geom, SpatialReference sr, GeodeticCurve.Type curveType, ProgressTracker progressTracker);
    }

    public abstract class OperatorGeodeticArea : Operator
    {
        protected OperatorGeodeticArea(OperatorFactory engine) : base(engine) { }
        public override OperatorType GetOperatorType() { return OperatorType.GeodeticArea; }

        public abstract double Execute(Geometry geom, SpatialReference sr, GeodeticCurve.Type curveType, ProgressTracker progressTracker);
    }
}
