/*
 * Represents one coordinate reference: a shared, cached horizontal system (null for a local
 * system), an optional vertical system owned by the instance, a unit and a precision descriptor.
 * Static factories fill these fields and then compute the hash, which Equals relies on together
 * with the reference identity of the cached horizontal value. Snapping rounds coordinates to the
 * precision grid. Each notation converter (MGRS, USNG, UTM, GEOREF, GARS and the degree formats)
 * first moves projected points to the underlying GCS and lets PE format them, or parses strings to
 * GCS points and projects them back. The GCS reference and both transforms are built lazily and
 * stored under a per-instance lock.
 */
#pragma warning disable 0282

using System;
using System.Diagnostics;
using System.Collections.Generic;
using ESRI.ArcGIS.PE;

namespace aldeVio
{
    internal partial class SpatialReferenceImpl : SpatialReference, IDisposable
    {
        /// <summary>
        /// Maps well-known IDs to weak references of shared values, so the cache never keeps a
        /// value alive on its own.
        /// </summary>
        private static Dictionary<int, WeakReference> st_wkidToPE;
        /// <summary>
        /// Maps WKT text to weak references of shared values. This is the primary key, and equal
        /// WKT yields the same instance.
        /// </summary>
        private static Dictionary<string, WeakReference> st_wktToPE;
        /// <summary>
        /// Static lock object that guards both dictionaries.
        /// </summary>
        private static object st_crisecCache;
        /// <summary>
        /// Per-instance lock that guards the lazily built GCS reference and transforms.
        /// </summary>
        private object m_criSec;
        private static volatile bool st_cachesInitialized;
        /// <summary>
        /// Upper bounds for grid values at 32-bit and 64-bit integer precision.
        /// QueryValidCoordinateRange divides them by the grid units to get the largest usable
        /// coordinate offset.
        /// </summary>
        public const int c_SULIMIT32 = 2147483645;
        public const long c_SULIMIT64 = 9007199254740990L;
        /// <summary>
        /// Shared value from the cache, or null for a local system. Equals and HorizontalEqual
        /// compare it by reference, so a value built outside _Cache would never equal one from the
        /// cache, even for the same WKT.
        /// </summary>
        public PeCoordSysValue m_peCoordSysVal;
        /// <summary>
        /// Vertical system held by this instance. Dispose deletes whatever is stored here.
        /// </summary>
        public PeVertcs m_peVertSys;
        public SpatialReferencePrecisionDescriptor m_precisionDescriptor;
        public SolriRo.SgCoordRefRecord m_sgCoordRef;
        public Unit m_unit;
        /// <summary>
        /// ID reported by GetID. The wkid factory keeps the caller's ID; the other factories store
        /// the value's latest ID.
        /// </summary>
        public int m_userWkid;
        /// <summary>
        /// GCS reference for a projected system, created on first use and then reused.
        /// </summary>
        private SpatialReferenceImpl m_geogSpatialReference;
        /// <summary>
        /// Transforms between this system and its GCS, created on first use by the getters below.
        /// </summary>
        private ProjectionTransformation m_GCStoSR;
        private ProjectionTransformation m_SRtoGCS;
        /// <summary>
        /// Fixed once a factory calls _CalculateHashCode, so later changes to the fields do not
        /// alter it.
        /// </summary>
        private int m_hashCode;

        /// <summary>
        /// Leaves the horizontal value null, so an instance that no factory has filled reports
        /// Local.
        /// </summary>
        public SpatialReferenceImpl()
        {
            m_peVertSys = null;
            m_sgCoordRef = null;
            m_userWkid = 0;
            m_criSec = new object();
        }

        /// <summary>
        /// Creates the shared lock and dictionaries and marks the caches as initialised before any
        /// factory can run.
        /// </summary>
        static SpatialReferenceImpl()
        {
            st_crisecCache = new object();
            st_wkidToPE = new Dictionary<int, WeakReference>();
            st_wktToPE = new Dictionary<string, WeakReference>();
            st_cachesInitialized = true;
        }

        /// <summary>
        /// Builds a reference from a PE object and an optional vertical system, both of which stay
        /// owned by the caller. A null coordinate system raises invalid_argument.
        /// </summary>
        public static SpatialReferenceImpl CreateImpl(
            PeCoordsys peCoordSys,
            PeVertcs vertCS,
            SpatialReferencePrecisionDescriptor.Precision precision)
        {
            if (peCoordSys == null)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }

                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            SpatialReferenceImpl srp = new SpatialReferenceImpl();

            // The cache returns the shared value for this definition, possibly one rebuilt from
            // the factory's code.
            PeCoordSysValue pecsv = _Cache(peCoordSys);

            srp.m_precisionDescriptor._Init(pecsv, vertCS, precision);

            srp.m_peCoordSysVal = pecsv;

            srp.m_unit = UnitFactoryImpl.Create(pecsv.m_peCoordSys);

            // The vertical system is cloned because Dispose deletes this instance's copy; deleting
            // the caller's object instead would leave the caller with a dead one.
            srp.m_peVertSys = vertCS != null ? (PeVertcs)vertCS.clone() : null;

            // Must run after the horizontal and vertical fields are set, since the hash reads
            // both.
            srp._CalculateHashCode();

            // The latest ID, or whatever the cached value reports for a definition without a known
            // code.
            srp.m_userWkid = pecsv.GetLatestID();

            return srp;
        }

        public static SpatialReferenceImpl CreateImpl(
            string wkt)
        {
            // _Cache reports empty or unparsable text by throwing GeometryException, so a null
            // result is not expected from it.
            PeCoordSysValue pecsv = _Cache(wkt);
            if (pecsv == null)
            {
                return null;
            }

            SpatialReferenceImpl srp = new SpatialReferenceImpl();

            // Text-built references get 64-bit integer precision and no vertical system.
            srp.m_precisionDescriptor._Init(pecsv, null, SpatialReferencePrecisionDescriptor.Precision.enumInteger64);

            srp.m_peCoordSysVal = pecsv;

            srp.m_unit = UnitFactoryImpl.Create(pecsv.m_peCoordSys);

            srp._CalculateHashCode();

            srp.m_userWkid = pecsv.GetLatestID();

            return srp;
        }

        /// <summary>
        /// A well-known ID at or below zero, or one the factory does not know, raises
        /// invalid_argument inside _Cache.
        /// </summary>
        public static SpatialReferenceImpl CreateImpl(
            int wkid)
        {
            PeCoordSysValue pecsv = _Cache(wkid);

            if (pecsv == null)
            {
                return null;
            }

            SpatialReferenceImpl srp = new SpatialReferenceImpl();

            srp.m_peCoordSysVal = pecsv;

            srp.m_unit = UnitFactoryImpl.Create(pecsv.m_peCoordSys);

            srp.m_precisionDescriptor._Init(pecsv, null, SpatialReferencePrecisionDescriptor.Precision.enumInteger64);

            srp._CalculateHashCode();

            // Keeps the ID as requested, so GetID can return an older ID while GetLatestID reports
            // the value's current one.
            srp.m_userWkid = wkid;

            return srp;
        }

        /// <summary>
        /// A local reference has no PE system, so its type is Local and its equality and hash
        /// depend on the unit alone.
        /// </summary>
        public static SpatialReferenceImpl CreateLocalImpl(
            Unit unit)
        {
            SpatialReferenceImpl srp = new SpatialReferenceImpl();

            Unit unitToUse;

            if (unit != null)
            {
                unitToUse = unit;
            }
            else
            {
                // Without a unit, the one created from code 9001 is used.
                unitToUse = Unit.Create(9001);
            }

            srp.m_unit = unitToUse;

            // The precision grid is set up from the unit alone, because no coordinate system is
            // available.
            srp.m_precisionDescriptor._InitForLocalCS(unitToUse, SpatialReferencePrecisionDescriptor.Precision.enumInteger64);

            srp._CalculateHashCode();

            return srp;
        }

        /// <summary>
        /// A missing horizontal value means Local. With a PE system, a type code of 1 means
        /// geographic, 2 means projected, and any other code gives Invalid.
        /// </summary>
        public override CSType GetCoordinateSystemType()
        {
            PeCoordSysValue pecsv = this.m_peCoordSysVal;
            PeCoordsys pecs = pecsv != null ? pecsv.m_peCoordSys : null;

            if (pecs != null)
            {
                switch (pecs.getType())
                {
                    case 1:
                        return CSType.Geographic;

                    case 2:
                        return CSType.Projected;

                    default:
                        return CSType.Invalid;
                }
            }
            else
            {
                return CSType.Local;
            }
        }

        public override int GetID()
        {
            return this.m_userWkid;
        }

        /// <summary>
        /// Returns zero for a local reference.
        /// </summary>
        public override int GetLatestID()
        {
            PeCoordSysValue pecsv = m_peCoordSysVal;
            return pecsv == null ? 0 : pecsv.GetLatestID();
        }

        public override int GetOldID()
        {
            PeCoordSysValue pecsv = m_peCoordSysVal;
            return pecsv == null ? 0 : pecsv.GetOldID();
        }

        /// <summary>
        /// Returns null for a local reference; otherwise it returns the WKT of the shared PE
        /// system, built anew on each call.
        /// </summary>
        public override string GetText()
        {
            PeCoordSysValue pecsv = this.m_peCoordSysVal;
            PeCoordsys pecs = pecsv != null ? pecsv.m_peCoordSys : null;

            if (pecs == null)
            {
                return null;
            }

            string wkt = InternalUtils.GetWKT(pecs);
            return wkt;
        }

        /// <summary>
        /// Same result as GetPECoordSys: the shared PE object, which callers must not delete or
        /// modify.
        /// </summary>
        public PeCoordsys GetHorzCoordSys()
        {
            PeCoordSysValue pecsv = m_peCoordSysVal;
            return pecsv == null ? null : pecsv.m_peCoordSys;
        }

        public override Unit GetUnit()
        {
            return m_unit;
        }

        public PeCoordsys GetPECoordSys()
        {
            PeCoordSysValue pecsv = m_peCoordSysVal;
            return pecsv == null ? null : pecsv.m_peCoordSys;
        }

        public PeVertcs GetPEVerticalCoordSys()
        {
            return this.m_peVertSys;
        }

        /// <summary>
        /// A reference comparison is enough because the cache hands out one value per WKT. Two
        /// local references compare equal here since both are null. A null argument throws.
        /// </summary>
        public bool HorizontalEqual(SpatialReferenceImpl other)
        {
            return ((this.m_peCoordSysVal == other.m_peCoordSysVal) ? true : false);
        }

        /// <summary>
        /// True when both vertical systems are absent, PE equality when both are present, and false
        /// when only one side has one.
        /// </summary>
        public bool VerticalEqual(SpatialReferenceImpl other)
        {
            PeVertcs vert1 = this.m_peVertSys;
            if (vert1 != null)
            {
                PeVertcs vert2 = other.m_peVertSys;
                if (vert2 != null)
                {
                    return vert1.isEqual(vert2);
                }
            }
      
            if ((vert1 == null) && (other.m_peVertSys == null))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Replaces the horizontal value and re-derives the unit from it. The precision descriptor
        /// and the stored hash stay as they were.
        /// </summary>
        public void _SetHorzProj(PeCoordSysValue peCoordSysVal)
        {
            m_peCoordSysVal = peCoordSysVal;
            m_unit = UnitFactoryImpl.Create(peCoordSysVal.m_peCoordSys);
        }

        /// <summary>
        /// Stores the object itself, not a clone, so this instance then owns it and Dispose deletes
        /// it.
        /// </summary>
        public void _SetVertProj(PeVertcs peCoordSys)
        {
            m_peVertSys = peCoordSys;
        }

        /// <summary>
        /// Rounds each of the first pointCount points to the XY grid: x' = round((x - falseX) *
        /// units) / units + falseX. With falseX 0 and units 1000, 1.23456 gives 1234.56, which
        /// rounds to 1235, so the result is 1.235. Math.Round rounds half to even, so with units 1,
        /// 10.5 becomes 10.
        /// </summary>
        public void SnapCoordinates(Point2D[] pointsInOut, int pointCount)
        {
            int index;
            for (index = 0; index < pointCount; index++)
            {
                Point2D pt = pointsInOut[index];
                // Point2D is copied into pt, and the results are written back through the array
                // element.
                pointsInOut[index].x = Math.Round((pt.x - m_precisionDescriptor.GetFalseX()) * m_precisionDescriptor.GetGridUnitsXY()) / m_precisionDescriptor.GetGridUnitsXY() + m_precisionDescriptor.GetFalseX();
                pointsInOut[index].y = Math.Round((pt.y - m_precisionDescriptor.GetFalseY()) * m_precisionDescriptor.GetGridUnitsXY()) / m_precisionDescriptor.GetGridUnitsXY() + m_precisionDescriptor.GetFalseY();          
            }
        }

        /// <summary>
        /// Snaps one attribute stream in place with the same grid formula as SnapCoordinates.
        /// Streams of other semantics are left unchanged.
        /// </summary>
        public void SnapAttributes(VertexDescription.Semantics semantics, AttributeStreamBase attributesInOut, int pointCount)
        {
            int countit;
            if (semantics == VertexDescription.Semantics.POSITION)
            {
                int pos;
                AttributeStreamOfDbl asb = (AttributeStreamOfDbl)attributesInOut;
                // POSITION streams interleave x and y, so each point takes two slots and pos moves
                // by 2. Point k sits at 2k and 2k+1.
                for (pos = 0, countit = pointCount; countit-- > 0; pos += 2)
                {
                    asb.Write(pos, (Math.Round((asb.Read(pos) - m_precisionDescriptor.GetFalseX()) * m_precisionDescriptor.GetGridUnitsXY()) / m_precisionDescriptor.GetGridUnitsXY() + m_precisionDescriptor.GetFalseX()));
                    asb.Write(pos + 1, (Math.Round((asb.Read(pos + 1) - m_precisionDescriptor.GetFalseY()) * m_precisionDescriptor.GetGridUnitsXY()) / m_precisionDescriptor.GetGridUnitsXY() + m_precisionDescriptor.GetFalseY()));
                }
            }
            else if (semantics == VertexDescription.Semantics.Z)
            {
                // Z and M streams hold one value per point and use their own false origin and grid
                // units.
                for (int index = 0; index < pointCount; index++)
                {
                    AttributeStreamOfDbl asb = (AttributeStreamOfDbl)attributesInOut;
                    asb.Write(index, (Math.Round((asb.Read(index) - m_precisionDescriptor.GetFalseZ()) * m_precisionDescriptor.GetGridUnitsZ()) / m_precisionDescriptor.GetGridUnitsZ() + m_precisionDescriptor.GetFalseZ()));
                }
            }
            else if (semantics == VertexDescription.Semantics.M)
            {
                for (int index = 0; index < pointCount; index++)
                {
                    AttributeStreamOfDbl asb = (AttributeStreamOfDbl)attributesInOut;
                    asb.Write(index, (Math.Round((asb.Read(index) - m_precisionDescriptor.GetFalseM()) * m_precisionDescriptor.GetGridUnitsM()) / m_precisionDescriptor.GetGridUnitsM() + m_precisionDescriptor.GetFalseM()));
                }
            }
        }

        /// <summary>
        /// Snaps an empty geometry to nothing. Multi-vertex geometries snap every attribute stream,
        /// and a point snaps XY plus Z and M when present; any other geometry type is returned
        /// unchanged.
        /// </summary>
        public void SnapGeometry(Geometry geometryInOut)
        {
            if (geometryInOut.IsEmpty())
            {
                return;
            }

            Geometry.GeometryType gt = geometryInOut.GetGeometryType();
            if (Geometry.IsMultiVertex(gt))
            {
                // The implementation object exposes the raw attribute streams, which are changed
                // directly.
                MultiVertexGeometryImpl mvgi = (MultiVertexGeometryImpl)(((Geometry)geometryInOut)._GetImpl());
                VertexDescription desc = mvgi.GetDescription();

                int attributeIndex;
                int countit;
                for (attributeIndex = 0, countit = desc.m_attributeCount; countit-- > 0; attributeIndex++)
                {
                    VertexDescription.Semantics semantics = desc.GetSemantics(attributeIndex);
                    AttributeStreamBase ab = mvgi.GetAttributeStreamRef(semantics);
                    // Each stream is snapped according to its semantics, so only POSITION, Z and M
                    // are rounded and any other attribute passes through.
                    SnapAttributes(semantics, ab, mvgi.GetPointCount());
                }

                // The streams were changed behind the geometry's back, so it is told its
                // coordinates are dirty; without this, data it has derived from the old
                // coordinates would go stale.
                mvgi.NotifyModified(MultiVertexGeometryImpl.DirtyFlags.DirtyCoordinates);
            }
            else if (gt == Geometry.GeometryType.enumPoint)
            {
                // The point is changed through its setters, because GetXY hands back a value that
                // has to be written back.
                Point point = (Point)geometryInOut;
                Point2D coord = point.GetXY();
                coord.x = Math.Round((coord.x - m_precisionDescriptor.GetFalseX()) * m_precisionDescriptor.GetGridUnitsXY()) / m_precisionDescriptor.GetGridUnitsXY() + m_precisionDescriptor.GetFalseX();
                coord.y = Math.Round((coord.y - m_precisionDescriptor.GetFalseY()) * m_precisionDescriptor.GetGridUnitsXY()) / m_precisionDescriptor.GetGridUnitsXY() + m_precisionDescriptor.GetFalseY();
                point.SetXY(coord);

                if (point.HasAttribute(VertexDescription.Semantics.Z))
                {
                    double z = point.GetAttributeAsDbl(VertexDescription.Semantics.Z, 0);
                    z = Math.Round((z - m_precisionDescriptor.GetFalseZ()) * m_precisionDescriptor.GetGridUnitsZ()) / m_precisionDescriptor.GetGridUnitsZ() + m_precisionDescriptor.GetFalseZ();
                    point.SetAttribute(VertexDescription.Semantics.Z, 0, z);
                }
                
                if (point.HasAttribute(VertexDescription.Semantics.M))
                {
                    double m = point.GetAttributeAsDbl(VertexDescription.Semantics.M, 0);
                    m = Math.Round((m - m_precisionDescriptor.GetFalseM()) * m_precisionDescriptor.GetGridUnitsM()) / m_precisionDescriptor.GetGridUnitsM() + m_precisionDescriptor.GetFalseM();
                    point.SetAttribute(VertexDescription.Semantics.M, 0, m);
                }
            }
        }

        /// <summary>
        /// Unit-to-base factor of the unit, which for a local reference is the unit given at
        /// creation.
        /// </summary>
        public double GetHorzUnitFactor()
        {
            return m_unit.GetUnitToBaseFactor();
        }

        /// <summary>
        /// Squared, for area: a factor of 0.3048 gives 0.09290304.
        /// </summary>
        public double GetSquareUnitFactor()
        {
            double unitFactor = m_unit.GetUnitToBaseFactor();
            return unitFactor * unitFactor;
        }

        /// <summary>
        /// Returns this for geographic references. For projected ones it builds, caches
        /// and returns the underlying GCS, keeping the vertical system and precision. Throws
        /// invalid_call when the type is invalid or local.
        /// </summary>
        public override SpatialReference GetGCS()
        {
            CSType type = GetCoordinateSystemType();
            if (type == CSType.Invalid || type == CSType.Local)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }
            else if (type == CSType.Geographic)
            {
                return this;
            }
            else
            {
                // Fast path that reads the stored GCS without taking the lock.
                SpatialReferenceImpl geogSpatialReference = m_geogSpatialReference;
                if (geogSpatialReference != null)
                {
                    return geogSpatialReference;
                }

                PeCoordsys pecs = GetPECoordSys();
                Debug.Assert(pecs != null);
                Debug.Assert(pecs.getType() == 2);
                
                // The GCS embedded in the projected definition; having none raises internal_error.
                PeGeogcs cs = ((PeProjcs)pecs).getGeogcs();
                if (cs == null)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    
                    throw new GeometryException(GeometryException.Reason.internal_error);
                }

                PeVertcs vertCS = m_peVertSys;
                // Built outside the lock with the same vertical system and precision. If two
                // threads race, both build one, but only the first stored is kept and returned to
                // every caller.
                SpatialReferenceImpl geogrsp = CreateImpl(cs, vertCS, this.m_precisionDescriptor.GetPrecision());
                
                lock (m_criSec)
                {
                    // A second check under the lock, so that the instance stored first wins.
                    geogSpatialReference = this.m_geogSpatialReference;
                    if (geogSpatialReference != null)
                    {
                        return geogSpatialReference;
                    }

                    this.m_geogSpatialReference = geogrsp;

                    return geogrsp;
                }
            }
        }

        /// <summary>
        /// Delegates to the shared value; this and the following getters need a horizontal system.
        /// </summary>
        public Geometry GetGCSHorizon()
        {
            return m_peCoordSysVal.GetGCSHorizon();
        }

        public bool GCSHorisonIsInclusive()
        {
            return m_peCoordSysVal.GCSHorisonIsInclusive();
        }
        
        public Geometry GetPCSHorizon()
        {
            return m_peCoordSysVal.GetPCSHorizon();
        }

        public double GetOneDegreeGCSUnit()
        {
            return m_peCoordSysVal.GetOneDegreeGCSUnit();
        }

        public double GetOneMeterPCSUnit()
        {
            return m_peCoordSysVal.GetOneMeterPCSUnit();
        }

        public Point2D GetPole(bool south)
        {
            return m_peCoordSysVal.GetPole(south);
        }

        public Envelope2D GetDomainXY()
        {
            return m_peCoordSysVal.GetDomainXY();
        }

        public double GetPrimeMeridian()
        {
            return m_peCoordSysVal.GetPrimeMeridian();
        }

        /// <summary>
        /// Converts points in this system to MGRS strings, one per input point. Invalid systems
        /// raise invalid_call. For a local system, GetGCS raises invalid_call, except with empty
        /// input, which returns an empty array before any check beyond the type.
        /// </summary>
        public override string[] ToMilitaryGrid(MgrsConversionMode modeFlags, int numOfDigits, bool rounding, bool addSpaces, Point2D[] coordinates)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }

                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (coordinates.Length == 0)
            {
                return new string[0];
            }
            
            // Fetched even for a geographic reference, where it is this instance itself. Its PE
            // system is what PE formats against.
            SpatialReference sr = GetGCS();

            Point2D[] gcsPts;
            
            // Projected input is converted into a new array so the caller's points stay unchanged.
            // Any point that fails to convert raises invalid_argument.
            if (GetCoordinateSystemType() == CSType.Projected)
            {
                gcsPts = new Point2D[coordinates.Length];

                if (ToGCS(coordinates, gcsPts) < coordinates.Length)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            }

            else
            {
                // Geographic points are handed to PE as they are.
                gcsPts = coordinates;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(gcsPts);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geogcs = (PeGeogcs)pecs;

            PeStringArray mgrsStringsPA = new PeStringArray(coordinates.Length, 0);

            int flags;

            // The conversion mode picks the PE flag value; any mode not listed falls through to
            // 0x1200.
            if (modeFlags == MgrsConversionMode.mgrsOldStyle)
            {
                flags = 0x200;
            }
            else if (modeFlags == 0)
            {
                flags = 0x00;
            }
            else if (modeFlags == MgrsConversionMode.mgrsNewStyle)
            {
                flags = 0x100;
            }
            else if (modeFlags == MgrsConversionMode.mgrsNewWith180InZone01)
            {
                flags = 0x1100;
            }
            else
            {
                flags = 0x1200;
            }

            // Requests spaces between the string parts by setting one more flag bit.
            if (addSpaces)
            {
                flags |= 0x8000;
            }

            // PE reports how many points it converted; anything short of all of them raises
            // conversion_failed.
            if (PeNotationMgrs.geog_to_mgrs_extended(geogcs, coordinates.Length, pecoords.m_coords, numOfDigits, rounding, flags, mgrsStringsPA.GetPEArray()) != coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            string[] mgrsStrings = mgrsStringsPA.ToArray();

            return mgrsStrings;
        }

        /// <summary>
        /// Parses MGRS strings to GCS points, then projects them into this system. The same type
        /// and empty-input rules as ToMilitaryGrid apply.
        /// </summary>
        public override Point2D[] FromMilitaryGrid(string[] mgrsStrings, MgrsConversionMode mode)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (mgrsStrings.Length == 0)
            {
                return new Point2D[0];
            }
            
            SpatialReference sr = GetGCS();

            int flags;
            // Same mode-to-flag mapping as ToMilitaryGrid, without the spacing bit.
            if (mode == MgrsConversionMode.mgrsOldStyle)
            {
                flags = 0x200;
            }
            else if (mode == 0)
            {
                flags = 0x00;
            }
            else if (mode == MgrsConversionMode.mgrsNewStyle)
            {
                flags = 0x100;
            }
            else if (mode == MgrsConversionMode.mgrsNewWith180InZone01)
            {
                flags = 0x1100;
            }
            else
            {
                flags = 0x1200;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(mgrsStrings.Length);

            PeStringArray mgrsStringsPA = new PeStringArray(mgrsStrings);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geog = (PeGeogcs)pecs;
            if (PeNotationMgrs.mgrs_to_geog_extended(geog, mgrsStrings.Length, mgrsStringsPA.GetPEArray(), flags, pecoords.m_coords) != mgrsStrings.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            // FromGCS converts in place. For a geographic reference the arrays are identical, so
            // nothing is copied.
            Point2D[] coordinates = pecoords.ToArray();
            int ret = FromGCS(coordinates, coordinates);

            if (ret < coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return coordinates;
        }

        /// <summary>
        /// USNG counterpart of ToMilitaryGrid. PE takes the spacing choice as a flag of its own
        /// instead of a bit in a mode word.
        /// </summary>
        public override string[] ToUnitedStatesNationalGrid(int numOfDigits, bool rounding, bool addSpaces, Point2D[] coordinates)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (coordinates.Length == 0)
            {
                return new string[0];
            }

            SpatialReference sr = GetGCS();

            Point2D[] gcsPts;

            if (GetCoordinateSystemType() == CSType.Projected)
            {
                gcsPts = new Point2D[coordinates.Length];

                if (ToGCS(coordinates, gcsPts) < coordinates.Length)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            }

            else
            {
                gcsPts = coordinates;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(gcsPts);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geogcs = (PeGeogcs)pecs;

            PeStringArray usngStringsPA = new PeStringArray(coordinates.Length, 0);

            if (PeNotationUsng.geog_to_usng(geogcs, coordinates.Length, pecoords.m_coords, numOfDigits, rounding, addSpaces, usngStringsPA.GetPEArray()) !=
                coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            string[] usngStrings = usngStringsPA.ToArray();

            return usngStrings;
        }
        
        /// <summary>
        /// Parses USNG strings (the parameter name notwithstanding) to GCS points and then projects
        /// them into this system.
        /// </summary>
        public override Point2D[] FromUnitedStatesNationalGrid(string[] mgrsStrings)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (mgrsStrings.Length == 0)
            {
                return new Point2D[0];
            }
            
            SpatialReference sr = GetGCS();

            PeCoordinateArray pecoords = new PeCoordinateArray(mgrsStrings.Length);

            PeStringArray mgrsStringsPA = new PeStringArray(mgrsStrings);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geog = (PeGeogcs)pecs;

            if (PeNotationUsng.usng_to_geog(geog, mgrsStrings.Length, mgrsStringsPA.GetPEArray(),
                pecoords.m_coords) != mgrsStrings.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            Point2D[] coordinates = pecoords.ToArray();
            // A partial projection count raises invalid_argument rather than returning fewer
            // points.
            int ret = FromGCS(coordinates, coordinates);

            if (ret < coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return coordinates;
        }

        /// <summary>
        /// UTM counterpart. The default mode maps to flag 0, any other mode to 0x02, and spacing
        /// adds 0x01.
        /// </summary>
        public override string[] ToUniversalTransverseMercator(UtmConversionModeFlags modeFlags, bool addSpaces, Point2D[] coordinates)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (coordinates.Length == 0)
            {
                return new string[0];
            }
            
            SpatialReference sr = GetGCS();

            Point2D[] gcsPts;

            if (GetCoordinateSystemType() == CSType.Projected)
            {
                gcsPts = new Point2D[coordinates.Length];

                if (ToGCS(coordinates, gcsPts) < coordinates.Length)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            }

            else
            {
                gcsPts = coordinates;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(gcsPts);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geogcs = (PeGeogcs)pecs;

            PeStringArray utmStringsPA = new PeStringArray(coordinates.Length, 0);

            int flags = (modeFlags == UtmConversionModeFlags.utmDefault) ? 0x00 : 0x02;
            if (addSpaces)
            {
                flags |= 0x01;
            }

            if (PeNotationUtm.geog_to_utm(geogcs, coordinates.Length, pecoords.m_coords, flags, utmStringsPA.GetPEArray()) !=
                coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }

                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            string[] mgrsStrings = utmStringsPA.ToArray();

            return mgrsStrings;
        }
        
        /// <summary>
        /// Parses UTM strings with the same mode flag as the forward conversion; there is no
        /// spacing bit on the way in.
        /// </summary>
        public override Point2D[] FromUniversalTransverseMercator(UtmConversionModeFlags modeFlags, string[] usngStrings)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (usngStrings.Length == 0)
            {
                return new Point2D[0];
            }
            
            SpatialReference sr = GetGCS();

            PeCoordinateArray pecoords = new PeCoordinateArray(usngStrings.Length);

            int flags = (modeFlags == UtmConversionModeFlags.utmDefault) ? 0x00 : 0x02;
            
            PeStringArray utmStringsPA = new PeStringArray(usngStrings);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geog = (PeGeogcs)pecs;

            if (PeNotationUtm.utm_to_geog(geog, usngStrings.Length,
                    utmStringsPA.GetPEArray(), flags, pecoords.m_coords) != usngStrings.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            Point2D[] coordinates = pecoords.ToArray();
            int ret = FromGCS(coordinates, coordinates);

            if (ret < coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return coordinates;
        }

        /// <summary>
        /// GEOREF counterpart; the digit count and rounding choice go to PE unchanged.
        /// </summary>
        public override string[] ToWorldGeographicReference(Point2D[] coordinates, int numOfDigits, bool rounding)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (coordinates.Length == 0)
            {
                return new string[0];
            }

            SpatialReference sr = GetGCS();

            Point2D[] gcsPts;

            if (GetCoordinateSystemType() == CSType.Projected)
            {
                gcsPts = new Point2D[coordinates.Length];

                if (ToGCS(coordinates, gcsPts) < coordinates.Length)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            }

            else
            {
                gcsPts = coordinates;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(gcsPts);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geogcs = (PeGeogcs)pecs;

            PeStringArray georefStringsPA = new PeStringArray(coordinates.Length, 0);

            if (PeNotationGeoref.geog_to_georef(geogcs, coordinates.Length, pecoords.m_coords, numOfDigits, rounding,
                georefStringsPA.GetPEArray()) != coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            string[] georefStrings = georefStringsPA.ToArray();

            return georefStrings;
        }

        /// <summary>
        /// Parses GEOREF strings to GCS points, then projects them into this system.
        /// </summary>
        public override Point2D[] FromWorldGeographicReference(string[] strings)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (strings.Length == 0)
            {
                return new Point2D[0];
            }
            
            SpatialReference sr = GetGCS();

            PeCoordinateArray pecoords = new PeCoordinateArray(strings.Length);

            PeStringArray georefStringsPA = new PeStringArray(strings);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geog = (PeGeogcs)pecs;

            if (PeNotationGeoref.georef_to_geog(geog, strings.Length,
                georefStringsPA.GetPEArray(), pecoords.m_coords) != strings.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            Point2D[] coordinates = pecoords.ToArray();
            int ret = FromGCS(coordinates, coordinates);

            if (ret < coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return coordinates;
        }

        /// <summary>
        /// GARS counterpart. It takes no mode or digit options, so PE gets only the GCS, the points
        /// and the output array.
        /// </summary>
        public override string[] ToGlobalArea(Point2D[] coordinates)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (coordinates.Length == 0)
            {
                return new string[0];
            }

            SpatialReference sr = GetGCS();

            Point2D[] gcsPts;

            if (GetCoordinateSystemType() == CSType.Projected)
            {
                gcsPts = new Point2D[coordinates.Length];

                if (ToGCS(coordinates, gcsPts) < coordinates.Length)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                   
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            }

            else
            {
                gcsPts = coordinates;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(gcsPts);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geogcs = (PeGeogcs)pecs;

            PeStringArray garsStringsPA = new PeStringArray(coordinates.Length, 0);

            if (PeNotationGars.geog_to_gars(geogcs, coordinates.Length, pecoords.m_coords,
                garsStringsPA.GetPEArray()) != coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            string[] garsStrings = garsStringsPA.ToArray();

            return garsStrings;
        }
        
        /// <summary>
        /// Parses GARS strings. garsLowerLeft maps to flag 0 and every other mode to 1, which
        /// selects where in the cell PE places the point.
        /// </summary>
        public override Point2D[] FromGlobalArea(string[] strings, GlobalAreaConversionModeFlags mode)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (strings.Length == 0)
            {
                return new Point2D[0];
            }
            
            SpatialReference sr = GetGCS();

            PeCoordinateArray pecoords = new PeCoordinateArray(strings.Length);

            int flags = (mode == GlobalAreaConversionModeFlags.garsLowerLeft) ? 0x00 : 0x01;
            
            PeStringArray garsStringsPA = new PeStringArray(strings);
            
            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geog = (PeGeogcs)pecs;

            if (PeNotationGars.gars_to_geog(geog, strings.Length,
                    garsStringsPA.GetPEArray(), flags, pecoords.m_coords) != strings.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            Point2D[] coordinates = pecoords.ToArray();
            int ret = FromGCS(coordinates, coordinates);

            if (ret < coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return coordinates;
        }

        /// <summary>
        /// Degree-minute-second formatting, with the digit count passed to PE.
        /// </summary>
        public override string[] ToDegreeMinuteSecond(Point2D[] coordinates, int numOfDigits)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (coordinates.Length == 0)
            {
                return new string[0];
            }
            
            SpatialReference sr = GetGCS();

            Point2D[] gcsPts;

            if (GetCoordinateSystemType() == CSType.Projected)
            {
                gcsPts = new Point2D[coordinates.Length];

                if (ToGCS(coordinates, gcsPts) < coordinates.Length)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                   
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            }

            else
            {
                gcsPts = coordinates;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(gcsPts);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geogcs = (PeGeogcs)pecs;

            PeStringArray dmsStringsPA = new PeStringArray(coordinates.Length, 0);

            if (PeNotationDms.geog_to_dms(geogcs, coordinates.Length, pecoords.m_coords,
                numOfDigits, dmsStringsPA.GetPEArray()) != coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            string[] dmsStrings = dmsStringsPA.ToArray();

            return dmsStrings;
        }

        /// <summary>
        /// Parses degree-minute-second strings to GCS points, then projects them into this system.
        /// </summary>
        public override Point2D[] FromDegreeMinuteSecond(string[] strings)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (strings.Length == 0)
            {
                return new Point2D[0];
            }
            
            SpatialReference sr = GetGCS();

            PeCoordinateArray pecoords = new PeCoordinateArray(strings.Length);

            PeStringArray dmsStringsPA = new PeStringArray(strings);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geog = (PeGeogcs)pecs;

            if (PeNotationDms.dms_to_geog(geog, strings.Length,
                dmsStringsPA.GetPEArray(), pecoords.m_coords) != strings.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            Point2D[] coordinates = pecoords.ToArray();
            int ret = FromGCS(coordinates, coordinates);

            if (ret < coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return coordinates;
        }
        
        /// <summary>
        /// Degree-decimal-minute formatting, handled by the same PE notation class as the DMS form.
        /// </summary>
        public override string[] ToDegreeDecimalMinute(Point2D[] coordinates, int numOfDigits)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (coordinates.Length == 0)
            {
                return new string[0];
            }
            
            SpatialReference sr = GetGCS();

            Point2D[] gcsPts;

            if (GetCoordinateSystemType() == CSType.Projected)
            {
                gcsPts = new Point2D[coordinates.Length];

                if (ToGCS(coordinates, gcsPts) < coordinates.Length)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                   
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            }

            else
            {
                gcsPts = coordinates;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(gcsPts);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geogcs = (PeGeogcs)pecs;

            PeStringArray ddmStringsPA = new PeStringArray(coordinates.Length, 0);

            if (PeNotationDms.geog_to_ddm(geogcs, coordinates.Length, pecoords.m_coords,
                numOfDigits, ddmStringsPA.GetPEArray()) != coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            string[] ddmStrings = ddmStringsPA.ToArray();

            return ddmStrings;
        }

        /// <summary>
        /// Parses degree-decimal-minute strings to GCS points, then projects them into this system.
        /// </summary>
        public override Point2D[] FromDegreeDecimalMinute(string[] strings)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (strings.Length == 0)
            {
                return new Point2D[0];
            }
            
            SpatialReference sr = GetGCS();

            PeCoordinateArray pecoords = new PeCoordinateArray(strings.Length);

            PeStringArray ddmStringsPA = new PeStringArray(strings);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geog = (PeGeogcs)pecs;

            if (PeNotationDms.ddm_to_geog(geog, strings.Length,
                ddmStringsPA.GetPEArray(), pecoords.m_coords) != strings.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            Point2D[] coordinates = pecoords.ToArray();
            int ret = FromGCS(coordinates, coordinates);

            if (ret < coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return coordinates;
        }

        /// <summary>
        /// Decimal-degree formatting with the given digit count.
        /// </summary>
        public override string[] ToDecimalDegree(Point2D[] coordinates, int numOfDigits)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (coordinates.Length == 0)
            {
                return new string[0];
            }

            SpatialReference sr = GetGCS();

            Point2D[] gcsPts;

            if (GetCoordinateSystemType() == CSType.Projected)
            {
                gcsPts = new Point2D[coordinates.Length];

                if (ToGCS(coordinates, gcsPts) < coordinates.Length)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                   
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            }

            else
            {
                gcsPts = coordinates;
            }

            PeCoordinateArray pecoords = new PeCoordinateArray(gcsPts);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geogcs = (PeGeogcs)pecs;

            PeStringArray ddStringsPA = new PeStringArray(coordinates.Length, 0);

            if (PeNotationDms.geog_to_dd(geogcs, coordinates.Length, pecoords.m_coords,
                numOfDigits, ddStringsPA.GetPEArray()) != coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            string[] ddStrings = ddStringsPA.ToArray();

            return ddStrings;
        }

        /// <summary>
        /// Parses decimal-degree strings to GCS points, then projects them into this system.
        /// </summary>
        public override Point2D[] FromDecimalDegree(string[] strings)
        {
            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (strings.Length == 0)
            {
                return new Point2D[0];
            }

            SpatialReference sr = GetGCS();

            PeCoordinateArray pecoords = new PeCoordinateArray(strings.Length);

            PeStringArray ddStringsPA = new PeStringArray(strings);

            PeCoordSysValue cv = ((SpatialReferenceImpl)sr).m_peCoordSysVal;
            PeCoordsys pecs = cv != null ? cv.m_peCoordSys : null;
            PeGeogcs geog = (PeGeogcs)pecs;

            if (PeNotationDms.dd_to_geog(geog, strings.Length,
                ddStringsPA.GetPEArray(), pecoords.m_coords) != strings.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.conversion_failed);
            }

            Point2D[] coordinates = pecoords.ToArray();
            int ret = FromGCS(coordinates, coordinates);

            if (ret < coordinates.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return coordinates;
        }
        
        public PePCSInfo GetPCSInfo()
        {
            return m_peCoordSysVal.GetPCSInfo();
        }

        public bool HasVerticalCoordinateSystem()
        {
            return m_peVertSys == null ? false : true;
        }

        /// <summary>
        /// Compares references, so an instance that is Equals-equal but distinct still returns
        /// true.
        /// </summary>
        public bool RequiresReSimplify(SpatialReference dst)
        {
            return (dst != this) ? true : false;
        }

        public override double GetTolerance(VertexDescription.Semantics semantics)
        {
            return m_precisionDescriptor.GetTolerance(semantics);
        }

        /// <summary>
        /// Negative tolerances raise invalid_argument; zero is accepted.
        /// </summary>
        public void SetTolerance(VertexDescription.Semantics semantics, double newValue)
        {
            if (newValue < 0)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
               
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            m_precisionDescriptor.SetTolerance(semantics, newValue);
        }

        /// <summary>
        /// Hands the descriptor back through the ref parameter.
        /// </summary>
        public void QueryPrecisionDescriptor(ref SpatialReferencePrecisionDescriptor precisionDescriptor)
        {
            precisionDescriptor = m_precisionDescriptor;
        }

        /// <summary>
        /// Fills env2D with the coordinates the integer grid can hold. The range starts at the
        /// false origin and spans limit / gridUnits in x and y.
        /// </summary>
        public void QueryValidCoordinateRange(ref Envelope2D env2D)
        {
            double maxWorldValue = 0;
            switch (m_precisionDescriptor.GetPrecision())
            {
                case SpatialReferencePrecisionDescriptor.Precision.enumInteger32:
                    // Example: with grid units 1000 and falseX -100, the span is 2147483645 / 1000
                    // = 2147483.645, so x runs from -100 to 2147383.645.
                    maxWorldValue = c_SULIMIT32 / m_precisionDescriptor.GetGridUnitsXY();
                    break;
                case SpatialReferencePrecisionDescriptor.Precision.enumInteger64:
                    maxWorldValue = c_SULIMIT64 / m_precisionDescriptor.GetGridUnitsXY();
                    break;
                case SpatialReferencePrecisionDescriptor.Precision.enumFloatingPoint:
                    // Floating-point precision has no grid limit, so the whole double range is
                    // returned at once.
                    env2D.SetCoords(double.MinValue, double.MinValue, double.MaxValue, double.MaxValue);
                    return;
                // Any other precision value raises internal_error.
                default:
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    
                    throw new GeometryException(GeometryException.Reason.internal_error);
            }

            double ymin = m_precisionDescriptor.GetFalseY();
            double xmax = m_precisionDescriptor.GetFalseX() + (double)maxWorldValue;
            double ymax = m_precisionDescriptor.GetFalseY() + (double)maxWorldValue;

            env2D.xmin = m_precisionDescriptor.GetFalseX();
            env2D.ymin = ymin;
            env2D.xmax = xmax;
            env2D.ymax = ymax;

            env2D.Normalize();
        }

        /// <summary>
        /// Projects GCS points into this system and returns how many were converted. Callers treat
        /// a count below the input length as failure. Empty input returns 0 before any other check.
        /// </summary>
        public int FromGCS(Point2D[] coordsSrc, Point2D[] coordsDst)
        {
            int count = coordsSrc.Length;

            if (count == 0)
            {
                return 0;
            }
            
            // The destination may be longer than the source, but never shorter; only the first
            // count slots are written.
            if (count > coordsDst.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }

                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }

                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            // A geographic reference is its own GCS, so points are copied, or left alone when
            // source and destination are the same array.
            if (GetCoordinateSystemType() == CSType.Geographic)
            {
                if (coordsSrc != coordsDst)
                {
                    coordsSrc.CopyTo(coordsDst, 0);
                }

                return coordsSrc.Length;
            }

            Operator op = OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Project);
            
            OperatorProject opProject = (OperatorProject)op;

            // The transform is built once and reused, so later calls skip creating it.
            ProjectionTransformation pt = GetGCSToSRTransform();
            int retCount = opProject.Transform(pt, coordsSrc, coordsSrc.Length, coordsDst);

            return retCount;
        }

        /// <summary>
        /// Mirror of FromGCS: projects this system's points to its GCS with the same count, size
        /// and geographic shortcuts.
        /// </summary>
        public int ToGCS(Point2D[] coordsSrc, Point2D[] coordsDst)
        {
            int count = coordsSrc.Length;

            if (count == 0)
            {
                return 0;
            }
            
            if (count > coordsDst.Length)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }

                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            if (GetCoordinateSystemType() == CSType.Invalid)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }

                throw new GeometryException(GeometryException.Reason.invalid_call);
            }

            if (GetCoordinateSystemType() == CSType.Geographic)
            {
                if (coordsSrc != coordsDst)
                {
                    coordsSrc.CopyTo(coordsDst, 0);
                }

                return coordsSrc.Length;
            }

            Operator op = OperatorFactoryLocal.GetInstance().GetOperator(Operator.OperatorType.Project);

            OperatorProject opProject = (OperatorProject)op;

            ProjectionTransformation pt = GetSRToGCSTransform();
            
            int retCount =  opProject.Transform(pt, coordsSrc, coordsSrc.Length, coordsDst);

            return retCount;
        }

        /// <summary>
        /// Local references, which have no horizontal value, and invalid ones are never pannable;
        /// otherwise the shared value decides.
        /// </summary>
        public override bool IsPannable()
        {
            if (GetCoordinateSystemType() == CSType.Invalid || m_peCoordSysVal == null)
            {
                return false;
            }

            return m_peCoordSysVal.IsPannable();
        }

        /// <summary>
        /// Horizontal extent that can be panned across. Raises invalid_argument when the system is
        /// invalid or not pannable.
        /// </summary>
        public Envelope2D _GetPannableExtent()
        {
            if (GetCoordinateSystemType() == CSType.Invalid || !IsPannable())
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }

                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            Envelope2D extent = default(Envelope2D);

            if (GetCoordinateSystemType() == CSType.Projected)
            {
                double centralMeridian = m_peCoordSysVal.GetPCSInfo().getCentralMeridian();

                MultiPoint multiPoint = new MultiPoint();
                SpatialReferenceImpl gcs = (SpatialReferenceImpl)GetGCS();
                // The x offset is π divided by the GCS unit factor, which is half a turn in GCS
                // units. With degrees (factor about 0.0174533) it is 180, so the point lies on the
                // equator opposite the central meridian.
                multiPoint.Add(1.0 / gcs.m_unit.GetUnitToBaseFactor() * Math.PI + centralMeridian, 0.0);
                InternalUtils.PEgeogToProj(this, multiPoint);

                Point2D antimeridianPt = multiPoint.GetXY(0);
                // The first projection parameter is taken as the x centre; the half width is the
                // distance from it to the projected opposite-meridian point.
                double falseEasting = ((PeProjcs)GetPECoordSys()).getParameters()[0].getValue();

                // The y range comes from the envelope of the projected horizon, not from the
                // opposite-meridian point.
                Geometry horizon = m_peCoordSysVal.GetPCSHorizon();
                Envelope2D horizonEnv = default(Envelope2D);
                horizon.QueryEnvelope(ref horizonEnv);

                double halfWidth = Math.Abs(antimeridianPt.x - falseEasting);
                extent.xmin = falseEasting - halfWidth;
                extent.ymin = horizonEnv.ymin;
                extent.xmax = halfWidth + falseEasting;
                extent.ymax = horizonEnv.ymax;
                extent.Normalize();
            }
            else
            {
                // For a geographic system the extent is ±π/factor in x and half that in y; in
                // degrees that is ±180 by ±90.
                double halfSpan = 1.0 / m_unit.GetUnitToBaseFactor() * Math.PI;
                extent.xmin = -halfSpan;
                extent.ymin = halfSpan * -0.5;
                extent.xmax = halfSpan;
                extent.ymax = halfSpan * 0.5;
                extent.Normalize();
            }

            return extent;
        }

        public override Envelope2D GetPannableExtent()
        {
            return _GetPannableExtent();
        }

        /// <summary>
        /// Builds the transform from this system to its GCS on first use. Reads and writes of the
        /// field happen under the instance lock, but creation happens outside it, so concurrent
        /// first calls may each build one and the last one stored is kept.
        /// </summary>
        public ProjectionTransformation GetSRToGCSTransform()
        {
            ProjectionTransformation transform;

            lock (m_criSec)
            {
                transform = m_SRtoGCS;
            }

            // GetGCS throws for invalid and local systems, so this path is only usable for
            // geographic and projected references.
            if (transform == null)
            {
                SpatialReference gcs = GetGCS();
                transform = ProjectionTransformationImpl.CreateImpl(this, (SpatialReferenceImpl)gcs, (CompositeGeographicTransformation)null);

                lock (m_criSec)
                {
                    m_SRtoGCS = transform;
                }
            }

            return transform;
        }

        /// <summary>
        /// GCS-to-system counterpart of GetSRToGCSTransform, with the same unlocked creation and
        /// last-write-wins store.
        /// </summary>
        public ProjectionTransformation GetGCSToSRTransform()
        {
            ProjectionTransformation transform;

            lock (m_criSec)
            {
                transform = m_GCStoSR;
            }

            if (transform == null)
            {
                transform = ProjectionTransformationImpl.CreateImpl((SpatialReferenceImpl)GetGCS(), this, (CompositeGeographicTransformation)null);

                lock (m_criSec)
                {
                    m_GCStoSR = transform;
                }
            }

            return transform;
        }

        #region Overriden object methods

        /// <summary>
        /// Returns the hash fixed at creation by _CalculateHashCode.
        /// </summary>
        public override int GetHashCode()
        {
            return m_hashCode;
        }
        
        /// <summary>
        /// Equal means the same shared horizontal value (by reference), equal vertical systems, and
        /// for two local references equal units.
        /// </summary>
        public override bool Equals(object other)
        {
            if (other == this)
            {
                return true;
            }

            if (!(other is SpatialReferenceImpl other_impl))
            {
	            return false;
            }

	        bool bRetVal;
            // References to the same cached value match even when built from different inputs,
            // such as an ID and its WKT.
            bRetVal = (m_peCoordSysVal == other_impl.m_peCoordSysVal);
            if (bRetVal != false)
            {
                bRetVal = VerticalEqual(other_impl);
            }

            if (bRetVal != false)
            {
                // Only reached when both horizontal values are null, that is when both are local,
                // so the unit is what tells them apart.
                if (other_impl.m_peCoordSysVal == null)
                {
                    bRetVal = (GetUnit().Equals(other_impl.GetUnit()));
                }
            }
            return bRetVal;
        }
        #endregion

        /// <summary>
        /// When disposing, deletes the vertical PE object this instance owns. The horizontal value
        /// is shared through the cache and is not released.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                ReleaseVerticalCoordSys();
            }
        }

        /// <summary>
        /// Releases the vertical system and then tells the runtime that no finalizer run is needed
        /// for this instance.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
