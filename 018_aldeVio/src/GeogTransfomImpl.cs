/*
 * Builds projection transformations between two spatial references, together with the chain of
 * geographic transformations that is needed when their geographic coordinate systems differ. The
 * envelope overload of CreateImpl first looks in a shared cache keyed by both references and the
 * envelope. On a miss it converts a projected extent to geographic coordinates and gets a
 * transformation list from the PE library, or for an empty envelope reuses a result stored per
 * pair of GCS ids. It wraps the steps of the first list entry in a composite, which becomes
 * read-only once attached, and then caches the new transformation. Each geographic step pairs a PE
 * geogtran with a direction flag, and the composite's Transform runs the steps in order, rescaling
 * between their units.
 */
using ESRI.ArcGIS.PE;

using System;
using System.Diagnostics.CodeAnalysis;

namespace aldeVio
{
    /// <summary>
    /// Holds the input and output references, the identity flag and the geographic chain m_geogTran
    /// inherited from the base class. The constructor is private, so instances come only from
    /// CreateImpl or GetInverse.
    /// </summary>
    internal class ProjectionTransformationImpl : ProjectionTransformation
    {
        private SpatialReferenceImpl m_inputSR;

        private SpatialReferenceImpl m_outputSR;

        /// <summary>
        /// True when both references carry the same PE coordinate system value, or, when either
        /// CSType is 0, the same unit. It stays true until _Init or GetInverse sets it.
        /// </summary>
        private bool m_bIdentity;

        /// <summary>
        /// Shared by all threads and keyed by ProjTransformKey; every lookup and add happens while
        /// st_crisecCache is locked.
        /// </summary>
        private static ObjectCacheTable<object, ProjectionTransformation> st_projectionCache;

        private static object st_crisecCache;

        /// <summary>
        /// Volatile so that a thread calling InitializeCaches sees the value the static constructor
        /// wrote.
        /// </summary>
        private static volatile bool st_cachesInitialized;

        private ProjectionTransformationImpl()
        {
            m_bIdentity = true;
        }

        /// <summary>
        /// The lock object is created before the cache because InitializeCaches locks on it.
        /// </summary>
        static ProjectionTransformationImpl()
        {
            st_crisecCache = new object();
            st_projectionCache = new ObjectCacheTable<object, ProjectionTransformation>(10);
            st_cachesInitialized = true;
        }

        /// <summary>
        /// Does no caching and no lookup. _Init validates the references and makes the given
        /// composite read-only, so a composite passed here can no longer be edited through Add,
        /// Clear or Remove.
        /// </summary>
        public static ProjectionTransformationImpl CreateImpl(SpatialReferenceImpl inputSR, SpatialReferenceImpl outputSR, CompositeGeographicTransformation compositeGeogTransforms)
        {
            var projectionTransformationImpl = new ProjectionTransformationImpl();
            projectionTransformationImpl._Init(inputSR, outputSR, compositeGeogTransforms);
            return projectionTransformationImpl;
        }

        /// <summary>
        /// Null input or output throws invalid_argument. Otherwise it returns a chainless
        /// transformation when both sides share a positive GCS id or either CSType is 0, the cached
        /// instance on a key hit, or a newly built and cached one.
        /// </summary>
        public static ProjectionTransformationImpl CreateImpl(SpatialReferenceImpl inputSR, SpatialReferenceImpl outputSR, Envelope2D envelope2D)
        {
            if (inputSR != null && outputSR != null)
            {
                InitializeCaches();
                // env receives the coordinates of envelope2D. Only env is changed afterwards,
                // while the cache key and both emptiness checks read envelope2D as the caller
                // passed it.
                var env = new Envelope2D();
                env.SetCoords(envelope2D);
                SpatialReference.CSType inputCSType = inputSR.GetCoordinateSystemType();
                SpatialReference.CSType outputCSType = outputSR.GetCoordinateSystemType();
                // When either CSType is 0 this whole block is skipped and the transformation is
                // built with no chain, and _Init then decides identity by comparing units.
                if (inputCSType != 0 && outputCSType != 0)
                {
                    int inputGcsId = inputSR.GetGCS().GetID();
                    int outputGcsId = outputSR.GetGCS().GetID();
                    // A shared positive GCS id needs no datum change, so no chain is built and
                    // nothing is cached. Ids of 0 or below never take this shortcut, even when
                    // they are equal.
                    if (inputGcsId > 0 && inputGcsId == outputGcsId)
                    {
                        var proj = new ProjectionTransformationImpl();
                        proj._Init(inputSR, outputSR, null);
                        return proj;
                    }
                    // The original envelope is part of the key, so the same pair of references
                    // queried over two different extents gets two separate cache entries.
                    var key = new ProjTransformKey(inputSR, outputSR, envelope2D);
                    // The lock is held only for the lookup and is released before the slower
                    // build, so two threads can build the same key at the same time.
                    var scopedAutoLock = new ScopedAutoLock(st_crisecCache);
                    try
                    {
                        if (st_projectionCache.Contains(key))
                        {
                            // A cached instance is returned as is and shared between callers.
                            var projectionTransformationImpl = (ProjectionTransformationImpl)st_projectionCache.Get(key);
                            return projectionTransformationImpl;
                        }
                    }
                    finally
                    {
                        scopedAutoLock.Dispose();
                    }
                    // A NaN xmin marks a missing extent. For projected input the extent is
                    // projected into the input's own GCS so that PE receives geographic bounds;
                    // any other input type keeps env unchanged.
                    if (!NumberUtils.IsNaN(env.xmin) && inputCSType == SpatialReference.CSType.Projected)
                    {
                        var inputGcs = inputSR.GetGCS();
                        var geometry = new Envelope(env);
                        var operatorFactoryLocal = OperatorFactoryLocal.GetInstance();
                        var projectionTransformation = ProjectionTransformation.CreateEx(inputSR, inputGcs, null);
                        var op = (OperatorProject)operatorFactoryLocal.GetOperator(Operator.OperatorType.Project);
                        geometry = (Envelope)op.Execute(geometry, projectionTransformation, null);
                        geometry.QueryEnvelope(ref env);
                    }
                    CompositeGeographicTransformationImpl compositeGeographicTransformationImpl = null;
                    // Only an extent-free request with both ids positive consults the per-pair
                    // quick cache; a request with an extent always queries PE.
                    if (envelope2D.IsEmpty() && inputGcsId > 0 && outputGcsId > 0)
                    {
                        compositeGeographicTransformationImpl = (CompositeGeographicTransformationImpl)(GeogTranQuickIdCache.Lookup(inputGcsId, outputGcsId));
                    }
                    if (compositeGeographicTransformationImpl == null)
                    {
                        // peGCSExtent stays null when env has no extent, so the PE query is not
                        // limited to an area.
                        ESRI.ArcGIS.PE.PeGCSExtent peGCSExtent = null;
                        if (!NumberUtils.IsNaN(env.xmin))
                        {
                            peGCSExtent = new ESRI.ArcGIS.PE.PeGCSExtent(env.xmin, env.xmax, env.ymin, env.ymax);
                        }
                        var pcs = inputSR.GetPECoordSys();
                        var outPcs = outputSR.GetPECoordSys();
                        var coordCount = new PeInteger(1);
                        // The composite is built from the first element of the returned array
                        // only, and the array is released right after through
                        // PeGTlistExtendedEntry.Delete.
                        var gtList = PeGTlistExtended.getGTlist(pcs, outPcs, 2, 15, peGCSExtent, coordCount);
                        if (gtList != null)
                        {
                            compositeGeographicTransformationImpl = CompositeGeographicTransformationImpl.CreateImpl(gtList);
                            PeGTlistExtendedEntry.Delete(gtList);
                            // Only extent-free results are stored by GCS id. When CreateImpl
                            // yields null because there are zero steps, an empty composite is
                            // stored instead, so later lookups find an entry and skip the PE
                            // query; the zero-count check below then turns it into null.
                            if (envelope2D.IsEmpty())
                            {
                                if (compositeGeographicTransformationImpl != null)
                                {
                                    GeogTranQuickIdCache.Register(inputGcsId, outputGcsId, compositeGeographicTransformationImpl);
                                }
                                else
                                {
                                    var emptyComposite = new CompositeGeographicTransformationImpl();
                                    GeogTranQuickIdCache.Register(inputGcsId, outputGcsId, emptyComposite);
                                }
                            }
                        }
                        else
                        {
                            // With no list from PE the empty composite falls through to the
                            // zero-count check and becomes null.
                            compositeGeographicTransformationImpl = new CompositeGeographicTransformationImpl();
                        }
                    }
                    // An empty chain, whether it came from the quick cache or from a missing PE
                    // list, is turned into null so that the transformation carries no chain at
                    // all.
                    if (compositeGeographicTransformationImpl != null && compositeGeographicTransformationImpl.Count() == 0)
                    {
                        compositeGeographicTransformationImpl = null;
                    }
                    // This calls the composite overload, whose _Init makes the composite
                    // read-only. That includes a composite object that was just registered in the
                    // quick cache.
                    var projectionTransformationImpl2 = CreateImpl(inputSR, outputSR, compositeGeographicTransformationImpl);
                    var scopedAutoLock2 = new ScopedAutoLock(st_crisecCache);
                    try
                    {
                        // Checked again because another thread may have added the key while the
                        // lock was released. An existing entry is kept, but this call still
                        // returns its own new instance.
                        if (!st_projectionCache.Contains(key))
                        {
                            st_projectionCache.Add(key, projectionTransformationImpl2);
                        }
                    }
                    finally
                    {
                        scopedAutoLock2.Dispose();
                    }
                    return projectionTransformationImpl2;
                }
                var proj2 = new ProjectionTransformationImpl();
                proj2._Init(inputSR, outputSR, null);
                return proj2;
            }
            if (GeometryException.m_assertOnException)
            {
                System.Diagnostics.Debug.Assert(false);
            }
            throw new GeometryException(GeometryException.Reason.invalid_argument);
        }

        public override SpatialReference GetInputSR()
        {
            return m_inputSR;
        }

        public override SpatialReference GetOutputSR()
        {
            return m_outputSR;
        }

        public override bool IsIdentity()
        {
            return m_bIdentity;
        }

        /// <summary>
        /// Swaps the references and inverts the chain, and carries the identity flag over
        /// unchanged. The result is not put in the projection cache.
        /// </summary>
        public override ProjectionTransformation GetInverse()
        {
            var projectionTransformationImpl = new ProjectionTransformationImpl();
            projectionTransformationImpl.m_inputSR = m_outputSR;
            projectionTransformationImpl.m_outputSR = m_inputSR;
            CompositeGeographicTransformation geogTran = m_geogTran;
            if (geogTran != null)
            {
                projectionTransformationImpl.m_geogTran = geogTran.GetInverse();
            }
            projectionTransformationImpl.m_bIdentity = m_bIdentity;
            return projectionTransformationImpl;
        }

        /// <summary>
        /// The static constructor has already set the flag, so after it runs this call leaves the
        /// existing cache in place.
        /// </summary>
        public static void InitializeCaches()
        {
            var scopedAutoLock = new ScopedAutoLock(st_crisecCache);
            try
            {
                if (!st_cachesInitialized)
                {
                    st_projectionCache = new ObjectCacheTable<object, ProjectionTransformation>(10);
                    st_cachesInitialized = true;
                }
            }
            finally
            {
                scopedAutoLock.Dispose();
            }
        }

        /// <summary>
        /// Throws invalid_argument when either reference is null. When both CSTypes are nonzero it
        /// stores the chain; when either is 0 any chain is rejected.
        /// </summary>
        private void _Init(SpatialReferenceImpl inputSR, SpatialReferenceImpl outputSR, CompositeGeographicTransformation geogTran)
        {
            if (inputSR != null && outputSR != null)
            {
                SpatialReference.CSType csType = inputSR.GetCoordinateSystemType();
                SpatialReference.CSType csType2 = outputSR.GetCoordinateSystemType();
                if (csType != 0 && csType2 != 0)
                {
                    m_inputSR = inputSR;
                    m_outputSR = outputSR;
                    // Identity depends only on comparing the two PE coordinate system values with
                    // ==; the presence of a geographic chain does not change it.
                    if (inputSR.m_peCoordSysVal == outputSR.m_peCoordSysVal)
                    {
                        m_bIdentity = true;
                    }
                    else
                    {
                        m_bIdentity = false;
                    }
                    m_geogTran = geogTran;
                    // From here on Add, Clear, Remove and CopyTo into this composite throw
                    // invalid_call. This protects chains that sit inside cached transformations.
                    if (geogTran != null)
                    {
                        ((CompositeGeographicTransformationImpl)geogTran).SetReadonly();
                    }
                }
                else
                {
                    // At least one side has CSType 0, so only a chainless transformation is
                    // accepted, and identity means equal units.
                    System.Diagnostics.Debug.Assert(geogTran == null);
                    if (geogTran != null)
                    {
                        if (GeometryException.m_assertOnException)
                        {
                            System.Diagnostics.Debug.Assert(false);
                        }
                        throw new GeometryException(GeometryException.Reason.invalid_argument);
                    }
                    m_inputSR = inputSR;
                    m_outputSR = outputSR;
                    m_bIdentity = inputSR.GetUnit().Equals(outputSR.GetUnit());
                }
                return;
            }
            if (GeometryException.m_assertOnException)
            {
                System.Diagnostics.Debug.Assert(false);
            }
            throw new GeometryException(GeometryException.Reason.invalid_argument);
        }

        /// <summary>
        /// Looks up by GCS ids in the same per-pair cache that the envelope overload of CreateImpl
        /// reads and fills.
        /// </summary>
        private static CompositeGeographicTransformation _QuickLookup(int gcsID1, int gcsID2)
        {
            return GeogTranQuickIdCache.Lookup(gcsID1, gcsID2);
        }

        /// <summary>
        /// Key for the projection cache. Equals compares both references and the envelope, and the
        /// hash is computed once in the constructor from the same three parts.
        /// </summary>
        private class ProjTransformKey
        {
            private SpatialReferenceImpl m_inputSR;

            private SpatialReferenceImpl m_outputSR;

            private Envelope2D m_env;

            private int m_hashCode;

            public ProjTransformKey(SpatialReferenceImpl inputSR, SpatialReferenceImpl outputSR, Envelope2D env)
            {
                m_inputSR = inputSR;
                m_outputSR = outputSR;
                m_env = env;
                m_hashCode = m_outputSR.GetHashCode() + m_inputSR.GetHashCode();
                // The hash works out to input hash plus 53 times output hash; for example an input
                // hash of 7 and an output hash of 2 give 7 + 106 = 113.
                int hashCode = m_outputSR.GetHashCode();
                int scaledOutputHash = hashCode * 53;
                m_hashCode = m_inputSR.GetHashCode() + scaledOutputHash;
                // With a NaN xmin the hash comes from the references alone, so every key without
                // an extent for the same pair hashes alike.
                if (!NumberUtils.IsNaN(m_env.xmin))
                {
                    double coordinate = m_env.xmin;
                    long xminBits = NumberUtils.DoubleToInt64Bits(coordinate);
                    // Each coordinate's 64-bit pattern is folded by XORing its high and low 32
                    // bits with 5381, and the sign bit is then masked off. For 0.0 the bits are
                    // all zero, giving 5381, and a running hash of 113 becomes 113*53 + 5381 =
                    // 11370.
                    int xminHash = (int)(xminBits >> 32) ^ (int)xminBits ^ 5381;
                    m_hashCode = m_hashCode * 53 + ((xminHash & 0x7FFFFFFF));
                    coordinate = m_env.xmax;
                    long xmaxBits = NumberUtils.DoubleToInt64Bits(coordinate);
                    int xmaxHash = (int)(xmaxBits >> 32) ^ (int)xmaxBits ^ 5381;
                    m_hashCode = m_hashCode * 53 + ((xmaxHash & 0x7FFFFFFF));
                    coordinate = m_env.ymin;
                    long yminBits = NumberUtils.DoubleToInt64Bits(coordinate);
                    int yminHash = (int)(yminBits >> 32) ^ (int)yminBits ^ 5381;
                    m_hashCode = m_hashCode * 53 + ((yminHash & 0x7FFFFFFF));
                    coordinate = m_env.ymax;
                    long ymaxBits = NumberUtils.DoubleToInt64Bits(coordinate);
                    int ymaxHash = (int)(ymaxBits >> 32) ^ (int)ymaxBits ^ 5381;
                    m_hashCode = m_hashCode * 53 + ((ymaxHash & 0x7FFFFFFF));
                }
            }

            public override int GetHashCode()
            {
                return m_hashCode;
            }

            /// <summary>
            /// Returns true on the same instance, and otherwise only when the references and
            /// envelopes both match through Equals.
            /// </summary>
            public override bool Equals(object other)
            {
                var pTKey = (ProjTransformKey)other;
                if (this == pTKey || (m_inputSR.Equals(pTKey.m_inputSR) && m_outputSR.Equals(pTKey.m_outputSR) && m_env.Equals(pTKey.m_env)))
                {
                    return true;
                }
                return false;
            }
        }
    }


    /// <summary>
    /// Wraps one PE geogtran together with the direction flag m_bInverted from the base class. The
    /// hash is taken from the text form and recomputed only when the ID or the text changes.
    /// </summary>
    internal class GeographicTransformationImpl : GeographicTransformation
    {
        private GeogtranWrapper m_geogTranWrapper;

        private int m_hashCode;

        /// <summary>
        /// The hash comes from the PE object's string form, so two wrappers with the same text hash
        /// alike.
        /// </summary>
        public GeographicTransformationImpl(PeGeogtran geogTran)
        {
            System.Diagnostics.Debug.Assert(geogTran != null);
            m_geogTranWrapper = new GeogtranWrapper(geogTran);
            m_bInverted = false;
            m_hashCode = GetText().GetHashCode();
        }

        /// <summary>
        /// Built without a PE object: GetID returns 0, GetText and GetPeGeogtran return null, and
        /// Transform skips such a step.
        /// </summary>
        public GeographicTransformationImpl()
        {
            m_bInverted = false;
            m_hashCode = 0;
        }

        /// <summary>
        /// Returns the wkid cached in the wrapper, which is 0 when there is no wrapper or the PE
        /// code was negative.
        /// </summary>
        public override int GetID()
        {
            GeogtranWrapper geogtranWrapper = m_geogTranWrapper;
            if (geogtranWrapper == null)
            {
                return 0;
            }
            return geogtranWrapper.m_wkid;
        }

        /// <summary>
        /// An id of 0 or below throws. An id equal to the current one keeps the existing PE object.
        /// An id that the PE factory does not know throws and leaves the old wrapper and hash in
        /// place. The direction flag is never touched.
        /// </summary>
        public void SetID(int id)
        {
            if (id <= 0)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            if (id != GetID())
            {
                PeGeogtran peGeogtran = PeFactory.geogtran(id);
                if (null == peGeogtran)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        System.Diagnostics.Debug.Assert(false);
                    }
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
                m_geogTranWrapper = new GeogtranWrapper(peGeogtran);
                m_hashCode = GetText().GetHashCode();
            }
        }

        public override string GetText()
        {
            GeogtranWrapper geogtranWrapper = m_geogTranWrapper;
            if (geogtranWrapper == null)
            {
                return null;
            }
            return geogtranWrapper.m_geogTran.toString();
        }

        /// <summary>
        /// Null text or text that PeGeogtran.fromString cannot parse throws, with the state
        /// unchanged. The new hash comes from the PE object's own string form, not from the text
        /// that was passed in.
        /// </summary>
        public void SetText(string text)
        {
            if (text == null)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            PeGeogtran peGeogtran = PeGeogtran.fromString(text);
            if (null == peGeogtran)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }
            m_geogTranWrapper = new GeogtranWrapper(peGeogtran);
            m_hashCode = GetText().GetHashCode();
        }

        public override object Clone()
        {
            GeographicTransformationImpl geographicTransformationImpl = new GeographicTransformationImpl();
            CopyTo(geographicTransformationImpl);
            return geographicTransformationImpl;
        }

        /// <summary>
        /// Copies the wrapper reference, so the source and the copy share one PE object, along with
        /// the direction flag and the hash.
        /// </summary>
        public override void CopyTo(GeographicTransformation dst)
        {
            GeographicTransformationImpl geographicTransformationImpl = (GeographicTransformationImpl)dst;
            geographicTransformationImpl.m_geogTranWrapper = m_geogTranWrapper;
            geographicTransformationImpl.m_bInverted = m_bInverted;
            geographicTransformationImpl.m_hashCode = m_hashCode;
        }

        /// <summary>
        /// Flips the direction in place; the hash stays the same, so a step and its inverse hash
        /// alike even though Equals tells them apart.
        /// </summary>
        public void Invert()
        {
            m_bInverted = !m_bInverted;
        }

        /// <summary>
        /// Works on a clone, so the original keeps its direction; the clone still shares the PE
        /// object.
        /// </summary>
        public override GeographicTransformation GetInverse()
        {
            GeographicTransformationImpl geographicTransformationImpl = (GeographicTransformationImpl)Clone();
            geographicTransformationImpl.m_bInverted = !geographicTransformationImpl.m_bInverted;
            return geographicTransformationImpl;
        }

        public PeGeogtran GetPeGeogtran()
        {
            GeogtranWrapper geogtranWrapper = m_geogTranWrapper;
            if (geogtranWrapper == null)
            {
                return null;
            }
            return geogtranWrapper.m_geogTran;
        }

        [SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")]
        public override int GetHashCode()
        {
            return m_hashCode;
        }

        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods")]
        public override bool Equals(object other)
        {
            if (other == this)
            {
                return true;
            }
            if (!(other is aldeVio.GeographicTransformation))
            {
                return false;
            }
            GeographicTransformationImpl geographicTransformationImpl = (GeographicTransformationImpl)other;
            if (0 >= GetID() || GetID() != geographicTransformationImpl.GetID())
            {
                GeogtranWrapper otherWrapper = geographicTransformationImpl.m_geogTranWrapper;
                PeGeogtran otherGeogtran;
                if (otherWrapper != null)
                {
                    otherGeogtran = otherWrapper.m_geogTran;
                }
                else
                {
                    otherGeogtran = null;
                }
                GeogtranWrapper thisWrapper = m_geogTranWrapper;
                if (!(((thisWrapper != null) ? thisWrapper.m_geogTran : null).isEqual(otherGeogtran)))
                {
                    return false;
                }
            }
            return m_bInverted == geographicTransformationImpl.m_bInverted;
        }

        /// <summary>
        /// Pairs a PE geogtran with its code. A negative code is stored as 0, so GetID returns 0
        /// and Equals falls back to comparing the PE objects.
        /// </summary>
        private class GeogtranWrapper : System.IDisposable
        {
            public int m_wkid;

            public PeGeogtran m_geogTran;

            public GeogtranWrapper(PeGeogtran geogTran)
            {
                m_geogTran = geogTran;
                int code = geogTran.getCode();
                m_wkid = code;
                if (code < 0)
                {
                    m_wkid = 0;
                }
            }

            private void Destruct()
            {
                m_geogTran.Delete();
            }

            /// <summary>
            /// With disposing true it deletes the wrapped PE object, which every
            /// GeographicTransformationImpl cloned from the same source also references.
            /// </summary>
            protected virtual void Dispose(bool disposing)
            {
                if (disposing)
                {
                    m_geogTran.Delete();
                }
            }

            public void Dispose()
            {
                Dispose(true);
                System.GC.SuppressFinalize(this);
            }
        }
    }


    /// <summary>
    /// An ordered chain of geographic steps. Add and SetGeogTran store clones, so later changes to
    /// the caller's object are not seen here. GetGeogTran returns the stored object itself, which
    /// is why GetInverse clones before inverting.
    /// </summary>
    internal class CompositeGeographicTransformationImpl : CompositeGeographicTransformation
    {
        private DynamicArray<GeographicTransformation> m_transforms;

        private bool m_bReadonly;

        public CompositeGeographicTransformationImpl()
        {
            m_transforms = new DynamicArray<GeographicTransformation>(3);
            m_bReadonly = false;
        }

        public override int Count()
        {
            return m_transforms.Size();
        }

        public override GeographicTransformation GetGeogTran(int index)
        {
            return m_transforms.Get(index);
        }

        public override void SetGeogTran(int index, GeographicTransformation tran)
        {
            m_transforms.Set(index, (GeographicTransformation)tran.Clone());
        }

        public override void Add(GeographicTransformation tran)
        {
            if (m_bReadonly)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }
            m_transforms.Add((GeographicTransformation)tran.Clone());
        }

        public override void Clear()
        {
            if (m_bReadonly)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }
            m_transforms.Clear();
        }

        public override void Remove(int index)
        {
            if (m_bReadonly)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }
            m_transforms.Remove(index);
        }

        /// <summary>
        /// Throws when the destination is read-only. Otherwise it resizes the destination to this
        /// size and fills every slot with a clone. The read-only flag is not copied, so Clone
        /// always returns a writable composite.
        /// </summary>
        public override void CopyTo(CompositeGeographicTransformation dst)
        {
            CompositeGeographicTransformationImpl compositeGeographicTransformationImpl = (CompositeGeographicTransformationImpl)dst;
            if (compositeGeographicTransformationImpl.m_bReadonly)
            {
                if (GeometryException.m_assertOnException)
                {
                    System.Diagnostics.Debug.Assert(false);
                }
                throw new GeometryException(GeometryException.Reason.invalid_call);
            }
            compositeGeographicTransformationImpl.m_transforms.Resize(m_transforms.Size());
            int i = 0;
            if (0 < m_transforms.Size())
            {
                do
                {
                    compositeGeographicTransformationImpl.m_transforms.Set(i, (GeographicTransformation)m_transforms.Get(i).Clone());
                    i++;
                }
                while (i < m_transforms.Size());
            }
        }

        /// <summary>
        /// Cloning first keeps this chain unchanged while the copy's steps are inverted and then
        /// reversed. For example, A followed by inverted B becomes B followed by inverted A.
        /// </summary>
        public override CompositeGeographicTransformation GetInverse()
        {
            var compositeGeographicTransformationImpl = (CompositeGeographicTransformationImpl)Clone();
            int i = 0;
            if (0 < compositeGeographicTransformationImpl.Count())
            {
                do
                {
                    ((GeographicTransformationImpl)compositeGeographicTransformationImpl.GetGeogTran(i)).Invert();
                    i++;
                }
                while (i < compositeGeographicTransformationImpl.Count());
            }
            compositeGeographicTransformationImpl.m_transforms.Reverse(0, compositeGeographicTransformationImpl.Count(), 1);
            return compositeGeographicTransformationImpl;
        }

        public override object Clone()
        {
            var compositeGeographicTransformationImpl = new CompositeGeographicTransformationImpl();
            CopyTo(compositeGeographicTransformationImpl);
            return compositeGeographicTransformationImpl;
        }

        /// <summary>
        /// Applies the steps in list order to the first count rows of coords in place, column 0 as
        /// x and column 1 as y. The variable unitFactor holds the unit factor the coordinates are
        /// currently in: it starts as inUnitFactor and changes to each step's target unit. Steps
        /// without a PE object are skipped and leave the unit unchanged. With no steps, only the
        /// final inUnitFactor/outUnitFactor rescale happens. The returned value is always count.
        /// </summary>
        public int Transform(double[,] coords, int count, double inUnitFactor, double outUnitFactor)
        {
            double unitFactor = inUnitFactor;
            int stepIndex = 0;
            if (0 < m_transforms.Size())
            {
                do
                {
                    var geographicTransformationImpl = (GeographicTransformationImpl)m_transforms.Get(stepIndex);
                    if (geographicTransformationImpl.GetPeGeogtran() != null)
                    {
                        // An inverted step runs from geogcs2 to geogcs1, so its source unit is
                        // read from geogcs2 and geogToGeog receives inverse = 1.
                        bool inverted = geographicTransformationImpl.IsInverted();
                        int inverse;
                        PeGeogcs geogcs;
                        if (inverted)
                        {
                            inverse = 1;
                            geogcs = geographicTransformationImpl.GetPeGeogtran().getGeogcs2();
                        }
                        else
                        {
                            inverse = 0;
                            geogcs = geographicTransformationImpl.GetPeGeogtran().getGeogcs1();
                        }
                        // Converts the coordinates into the step's source unit. For example, a
                        // current factor of 1.0 and a source unit factor of 0.5 give a scale of 2,
                        // so every coordinate is doubled.
                        var scale = unitFactor / geogcs.getUnit().getUnitFactor();
                        // The rescale is skipped when the ratio is within the fixed tolerance of
                        // 1, so matching units cost no multiplications.
                        if (Math.Abs(scale - 1.0) > 3.552713678800501E-15)
                        {
                            int pointIndex = 0;
                            if (0 < count)
                            {
                                do
                                {
                                    coords[pointIndex, 0] *= scale;
                                    coords[pointIndex, 1] *= scale;
                                    pointIndex++;
                                }
                                while (pointIndex < count);
                            }
                        }
                        // Transforms the first count points of coords in place, in the direction
                        // selected above.
                        PeGTTransformations.geogToGeog(geographicTransformationImpl.GetPeGeogtran(), count, coords, null, inverse);
                        // The coordinates are now in the step's target unit: geogcs2 when running
                        // forward, geogcs1 when inverted.
                        unitFactor = (!inverted) ? geographicTransformationImpl.GetPeGeogtran().getGeogcs2().getUnit().getUnitFactor() : geographicTransformationImpl.GetPeGeogtran().getGeogcs1().getUnit().getUnitFactor();
                    }
                    stepIndex++;
                }
                while (stepIndex < m_transforms.Size());
            }
            // Continuing the example, a final factor of 0.5 against an outUnitFactor of 1.0 gives
            // 0.5, so each coordinate is halved.
            var outputScale = unitFactor / outUnitFactor;
            if (Math.Abs(outputScale - 1.0) > 3.552713678800501E-15)
            {
                int pointIndex = 0;
                if (0 < count)
                {
                    do
                    {
                        coords[pointIndex, 0] *= outputScale;
                        coords[pointIndex, 1] *= outputScale;
                        pointIndex++;
                    }
                    while (pointIndex < count);
                }
            }
            return count;
        }

        /// <summary>
        /// Reads only the first entry of the array, and zero steps return null. Each step is built
        /// from a clone of the entry's geogtran because the caller deletes the list right after,
        /// and a nonzero direction makes the step inverted.
        /// </summary>
        public static CompositeGeographicTransformationImpl CreateImpl(PeGTlistExtendedEntry[] gtTransformEx)
        {
            System.Diagnostics.Debug.Assert(gtTransformEx != null);
            var stepCount = gtTransformEx[0].getSteps();
            if (0 == stepCount)
            {
                return null;
            }
            var compositeGeographicTransformationImpl = new CompositeGeographicTransformationImpl();
            var entries = gtTransformEx[0].getEntries();
            int i = 0;
            if (0 < stepCount)
            {
                do
                {
                    var geographicTransformationImpl = new GeographicTransformationImpl((PeGeogtran)entries[i].getGeogtran().clone());
                    if (entries[i].getDirection() != 0)
                    {
                        geographicTransformationImpl.Invert();
                    }
                    compositeGeographicTransformationImpl.Add(geographicTransformationImpl);
                    i++;
                }
                while (i < stepCount);
            }
            return compositeGeographicTransformationImpl;
        }

        /// <summary>
        /// Folds the step hashes in order as step hash plus hash times 37, so step hashes 3 and 5
        /// give 0 → 3 → 5 + 111 = 116. An empty chain hashes to 0, and direction does not affect
        /// the result.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")]
        public override int GetHashCode()
        {
            int hash = 0;
            int i = 0;
            if (0 < m_transforms.Size())
            {
                do
                {
                    hash = m_transforms.Get(i).GetHashCode() + hash * 37;
                    i++;
                }
                while (i < m_transforms.Size());
            }
            return hash;
        }

        /// <summary>
        /// Equal only when both chains have the same length and each pair of steps matches in
        /// order, direction included; two empty chains are equal.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods")]
        public override bool Equals(object other)
        {
            if (other == this)
            {
                return true;
            }
            if (!(other is aldeVio.CompositeGeographicTransformation))
            {
                return false;
            }
            var compositeGeographicTransformationImpl = (CompositeGeographicTransformationImpl)other;
            if (m_transforms.Size() != compositeGeographicTransformationImpl.m_transforms.Size())
            {
                return false;
            }
            int i = 0;
            if (0 < m_transforms.Size())
            {
                while (m_transforms.Get(i).Equals(compositeGeographicTransformationImpl.m_transforms.Get(i)))
                {
                    i++;
                    if (i < m_transforms.Size())
                    {
                        continue;
                    }
                    return true;
                }
                return false;
            }
            return true;
        }

        /// <summary>
        /// No method here clears the flag, so read-only is permanent for the instance.
        /// </summary>
        public void SetReadonly()
        {
            m_bReadonly = true;
        }
    }
}
