/*
 * Keeps one shared, lazily created table that maps a pair of integer geographic coordinate system
 * ids to up to two geographic transformation ids, each with an inversion flag. Every key is stored
 * with the smaller id first. _Add, Register and Lookup each swap an unordered pair, then reverse
 * the transformation order and flip the directions, so the stored chain always runs from the
 * smaller id to the larger one. The constructor seeds fixed pairs, and Register adds pairs taken
 * from a composite without replacing existing ones. Lookup rebuilds a composite from an entry and
 * inverts it when the caller asked for the larger-to-smaller direction; one static lock guards
 * instance creation and every table access.
 */
using System;
using System.Diagnostics;

namespace aldeVio
{
    /// <summary>
    /// Class to cache the GCS to GCS Transformation that are used frequently.
    /// </summary>
    internal class GeogTranQuickIdCache
    {
        /// <summary>
        /// Keys are GeogTransformKey instances and values are GeogTransformDescriptor instances; 64
        /// is passed as the table's size argument.
        /// </summary>
        private ObjectCacheTable<Object, GeogTransformDescriptor> m_cache
                                        = new ObjectCacheTable<Object, GeogTransformDescriptor>(
                                                            64);

        /// <summary>
        /// Key for an ordered id pair. Equality and hashing use both ids in order, so (a, b) and
        /// (b, a) are different keys, which is why every caller puts the smaller id first.
        /// </summary>
        private class GeogTransformKey
        {
            private int m_gcs1;
            private int m_gcs2;
            private int m_hashCode;
            public GeogTransformKey(
                    int gcs1,
                    int gcs2)
            {
                // Callers must pass gcs1 strictly smaller than gcs2; this is checked only in debug
                // builds.
                byte bGCS1BeforeGCS2 = (byte)(gcs1 < gcs2 ? 1 : 0);
                Debug.Assert(bGCS1BeforeGCS2 != 0);
                m_gcs1 = gcs1;
                m_gcs2 = gcs2;
                // Mixes the bytes of both ids with multipliers of 33 and two large constants, then
                // masks with 2147483647 to clear the sign bit so the hash is never negative. It is
                // computed once, since the ids are set only here.
                m_hashCode = ((gcs2 >> 24 & 255)
                    + (((((gcs1 >> 16 & 255) * 33
                    + (gcs1 >> 24 & 255)) * 33
                    + (gcs2 & 255)) * 33
                    + (gcs2 >> 8 & 255)) * 33
                    + (gcs2 >> 16 & 255)) * 33
                    - (gcs1 >> 8 & 255) * 856015679
                    - (gcs1 & 255) * 331229983
                    - 72136187) & 2147483647;
            }
            public override int GetHashCode()
            {
                return m_hashCode;
            }
            [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
            public override bool Equals(Object other)
            {
                int bEq;
                // Two keys are equal exactly when both ids match in the same order.
                GeogTransformKey o = (GeogTransformKey)other;
                if (o.m_gcs1 == m_gcs1
                        && o.m_gcs2 == m_gcs2)
                    bEq = 1;
                else
                    bEq = 0;

                return (byte)bEq != 0;
            }
        };

        /// <summary>
        /// Value stored for a pair: the first and second transformation ids, applied in order from
        /// the smaller to the larger gcs id, and whether each one is applied inverted. An id of 0
        /// means that slot holds no transformation.
        /// </summary>
        private class GeogTransformDescriptor
        {
            public int m_geogTranId1;
            public int m_geogTranId2;
            public bool m_inv1;
            public bool m_inv2;
            public GeogTransformDescriptor(
                    int geogTranId1,
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool inv1,
                    int geogTranId2,
                    [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool inv2)
            {
                m_geogTranId1 = geogTranId1;
                m_inv1 = inv1;
                m_geogTranId2 = geogTranId2;
                m_inv2 = inv2;
            }
        }

        /// <summary>
        /// Normalizes a pair given in either order before storing it. Example: _Add(4314, 4284,
        /// 1778, false, 1310, true) is stored under key (4284, 4314) with descriptor (1310, false,
        /// 1778, true).
        /// </summary>
        private void _Add(
                int gcs1,
                int gcs2,
                int geogTranID1,
                [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bInv1,
                int geogTranID2,
                [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool bInv2)
        {
            // force natural order between gcs1 and gcs2 to have unique cache entries
            if (gcs1 > gcs2)
            {
                // in addition to swapping gcs1 and gcs2 we need to reverse the transformations order and directions
                if (geogTranID2 != 0)
                {
                    // With two steps, going the other way undoes the second step first, so the
                    // positions swap and each inversion flag flips.
                    int iTemp = geogTranID2;
                    geogTranID2 = geogTranID1;
                    geogTranID1 = iTemp;
                    bool bInvTemp = bInv1;
                    bInv1 = (byte)(!bInv2 ? 1 : 0) != 0;
                    bInv2 = (byte)(!bInvTemp ? 1 : 0) != 0;
                }
                else
                {
                    // A single step only needs its direction flipped. For example, _Add(4326,
                    // 4230, 1133, true, 0, false) stores key (4230, 4326) with (1133, false).
                    bInv1 = (byte)(!bInv1 ? 1 : 0) != 0;
                }

                int i = gcs2;
                gcs2 = gcs1;
                gcs1 = i;
            }

            GeogTransformKey k = new GeogTransformKey(gcs1, gcs2);
            GeogTransformDescriptor e = new GeogTransformDescriptor(geogTranID1, bInv1, geogTranID2, bInv2);
            m_cache.Add(k, e);
        }

        private GeogTranQuickIdCache()
        {
            GeogTransformDescriptor tranD;
            GeogTransformKey k;
            GeogTransformDescriptor tranD2;
            GeogTransformKey k2;
            GeogTransformDescriptor tranD3;
            GeogTransformKey k3;

            // These three pairs are already in ascending order, so they skip _Add's normalization
            // and go straight into the table.
            k = new GeogTransformKey(4269, 4326);
            tranD = new GeogTransformDescriptor(108190, true, 0, false);
            m_cache.Add(k, tranD);

            k2 = new GeogTransformKey(4267, 4326);
            tranD2 = new GeogTransformDescriptor(1172, false, 0, false);
            m_cache.Add(k2, tranD2);

            k3 = new GeogTransformKey(4203, 4326);
            tranD3 = new GeogTransformDescriptor(1669, false, 0, false);
            m_cache.Add(k3, tranD3);

            // add other lookups and reverse lookups
            // gcs1 gcs2 geogTranIndex1 bInv1 geogTranIndex2 bInv2
            _Add(4326, 4230, 1133, true, 0, false);
            _Add(4326, 4258, 1149, true, 0, false);
            _Add(4326, 4284, 15865, true, 0, false);
            // A pair with both ids 0 is still stored, so Lookup finds it and returns an empty
            // composite instead of null.
            _Add(4326, 4490, 0, false, 0, false);
            _Add(4269, 4267, 108190, true, 1172, true);
            _Add(4269, 4203, 0, false, 0, false);
            _Add(4269, 4230, 0, false, 0, false);
            _Add(4269, 4258, 0, false, 0, false);
            _Add(4269, 4314, 0, false, 0, false);
            _Add(4269, 4284, 108190, true, 15865, true);
            _Add(4269, 4490, 0, false, 0, false);
            _Add(4267, 4203, 0, false, 0, false);
            _Add(4267, 4230, 0, false, 0, false);
            _Add(4267, 4258, 0, false, 0, false);
            _Add(4267, 4314, 0, false, 0, false);
            _Add(4267, 4284, 1249, false, 5044, true);
            _Add(4267, 4490, 0, false, 0, false);
            _Add(4203, 4230, 0, false, 0, false);
            _Add(4203, 4258, 0, false, 0, false);
            _Add(4203, 4314, 0, false, 0, false);
            _Add(4203, 4284, 0, false, 0, false);
            _Add(4203, 4490, 0, false, 0, false);
            _Add(4230, 4258, 1133, false, 1149, true);
            _Add(4230, 4284, 1133, false, 15865, true);
            _Add(4230, 4490, 0, false, 0, false);
            _Add(4258, 4284, 1149, false, 15865, true);
            _Add(4258, 4490, 0, false, 0, false);
            _Add(4314, 4284, 1778, false, 1310, true);
            _Add(4314, 4490, 0, false, 0, false);
            _Add(4284, 4490, 0, false, 0, false);
        }

        /// <summary>
        /// Lock object that guards lazy creation of st_instance and every read or write of its
        /// table.
        /// </summary>
        static private Object st_crisec = new Object();
        static private GeogTranQuickIdCache st_instance = null;

        // lookup an entry in the cache and return Geographic transformation
        static public CompositeGeographicTransformation Lookup(
                    int gcsID1,
                    int gcsID2)
        {
            CompositeGeographicTransformation pCompTran = null;
            lock (st_crisec)
            {
                // The instance is created on first use under the lock, so the constructor's
                // seeding runs once.
                if (st_instance == null)
                    st_instance = new GeogTranQuickIdCache();

                // swap IDs to assure ascending order for lookup
                bool isInverted = false;
                // The search always uses ascending order; isInverted records that the caller wants
                // the reverse of the stored chain.
                if (gcsID1 > gcsID2)
                {
                    int t = gcsID2;
                    gcsID2 = gcsID1;
                    gcsID1 = t;
                    isInverted = true;
                }

                GeogTransformKey key = new GeogTransformKey(gcsID1, gcsID2);
                GeogTransformDescriptor descriptor = st_instance.m_cache.Get(key);
                // A missing pair returns null; returning from inside the lock statement still
                // releases the lock.
                if (descriptor == null)
                    return null;

                //	create a CompositeGeographicTransformation
                //	from the cached transformation ids
                CompositeGeographicTransformation compTran = new CompositeGeographicTransformationImpl();
                // When the first id is 0, nothing is added and an empty composite is returned
                // rather than null. This tells a stored pair with no transformations apart from a
                // missing pair.
                if (descriptor.m_geogTranId1 > 0)
                {
                    try
                    {
                        GeographicTransformation trans = GeographicTransformation.Create(
                                descriptor.m_geogTranId1,
                                descriptor.m_inv1);
                        // Create returning an id of 0 makes the whole lookup return null rather
                        // than a partial chain.
                        if (trans.GetID() == 0)
                            return null; // no transformation found

                        compTran.Add(trans);

                        int iTranId = descriptor.m_geogTranId2;
                        if (iTranId > 0)
                        {
                            GeographicTransformation tran = GeographicTransformation.Create(
                                iTranId, descriptor.m_inv2);
                            if (tran.GetID() == 0)
                                return null; // no transformation found

                            compTran.Add(tran);
                        }

                        // The stored chain runs from the smaller id to the larger id, and its
                        // inverse gives the direction the caller asked for.
                        if (isInverted)
                            compTran = compTran.GetInverse();
                    }
                    catch (GeometryException)
                    {
                        // A failure to create a transformation stops in debug builds and yields
                        // null in release builds.
                        Debug.Assert(false); /* could not create transformation */
                        compTran = null;
                    }
                }
                pCompTran = compTran;
            }
            return pCompTran;
        }

        // register a new entry in the cache; an entry that already exists is kept
        static public void Register(
                    int gcsID1,
                    int gcsID2,
                    CompositeGeographicTransformation cgt)
        {
            //		 only cache up to 2 transformations
            if (cgt != null && cgt.Count() > 2)
                return;

            // we get the values from the cgt here since the user could actually
            // specify the geographic transformations directly himself and
            // override the system provided default.
            int iGeogTran1Id = 0, iGeogTran2Id = 0;
            bool bInv1 = false, bInv2 = false;
            // A null or empty composite leaves both ids at 0, so the pair is still registered and
            // later looks up as an empty composite.
            if (cgt != null && cgt.Count() > 0)
            {
                // save the transform ids
                GeographicTransformation pGeogTran = cgt.GetGeogTran(0);
                iGeogTran1Id = pGeogTran.GetID();
                bInv1 = pGeogTran.IsInverted();

                // Count is 1 or 2 here, because composites with more than two steps returned
                // earlier.
                if (cgt.Count() == 2)
                {
                    GeographicTransformation pGeogTran2 = cgt.GetGeogTran(1);
                    iGeogTran2Id = pGeogTran2.GetID();
                    bInv2 = pGeogTran2.IsInverted();
                }
            }

            //		 switch id to force ascending order id1 < id2
            if (gcsID1 > gcsID2)
            {
                // in addition to swapping ids, we need to
                // switch the transformation idents and reverse the direction
                // Ex:  for a transform from A to B the cgt would be (A->C , C->B),
                // for the reversed transform from B to A it would be (B->C , C->A);
                // Swapping the transformation directions give (C->A, A->C) but we
                // need (A->C, C->A) here.
                if (iGeogTran2Id != 0)
                {
                    // Example: Register(20, 10, cgt) with steps (7, not inverted) and (9,
                    // inverted) is stored under key (10, 20) as (9, false, 7, true).
                    int iTemp = iGeogTran2Id;
                    iGeogTran2Id = iGeogTran1Id;
                    iGeogTran1Id = iTemp;
                    bool btemp = bInv1;
                    bInv1 = (byte)(!bInv2 ? 1 : 0) != 0;
                    bInv2 = (byte)(!btemp ? 1 : 0) != 0;
                }
                else
                {
                    // A single step keeps its id, and only its direction flips.
                    bInv1 = (byte)(!bInv1 ? 1 : 0) != 0;
                }

                int iTempGCS = gcsID2;
                gcsID2 = gcsID1;
                gcsID1 = iTempGCS;
            }

            // The ids are read from the composite outside the lock. Only the existence check and
            // the insertion on the shared table run under it, so those two steps happen together.
            lock (st_crisec)
            {
                if (st_instance == null)
                    st_instance = new GeogTranQuickIdCache();

                GeogTransformKey key = new GeogTransformKey(gcsID1, gcsID2);
                GeogTransformDescriptor pEntry = st_instance.m_cache.Get(key);
                // The first registration wins. A later call for the same pair, in either order,
                // leaves the stored entry unchanged, and so do calls for the constructor's seeded
                // pairs.
                if (pEntry != null) // already entered
                    return;

                // add the new transformation to the cache
                pEntry = new GeogTransformDescriptor(
                            iGeogTran1Id, bInv1, iGeogTran2Id, bInv2);

                st_instance.m_cache.Add(key, pEntry);
            }
        }
    }
}
