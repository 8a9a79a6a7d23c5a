/*
 * Maps WKT text, a well-known ID or a PE coordinate system object to one shared PeCoordSysValue
 * per distinct WKT, so that spatial references built from the same definition hold the same
 * instance and can be compared by reference. Two static dictionaries, keyed by WKT and by ID, hold
 * weak references, so an entry lives only while something still uses its value. Dead entries are
 * removed and rebuilt on the next lookup. The string and integer overloads validate their input
 * and then hand a PE object to the PeCoordsys overload, and the dictionaries are read and written
 * here only under the static lock.
 */
#pragma warning disable 0282

using System;
using System.Diagnostics;
using System.Collections.Generic;
using ESRI.ArcGIS.PE;

namespace aldeVio
{
    internal partial class SpatialReferenceImpl : SpatialReference
    {
        /// <summary>
        /// Empty or null text, and text that PE cannot parse, both raise invalid_argument; this
        /// overload never returns null.
        /// </summary>
        internal static PeCoordSysValue _Cache(string wkt)
        {
            if (string.IsNullOrEmpty(wkt))
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            // The parsed object lives only in this wrapper; the cached value is built from a clone
            // taken in the PeCoordsys overload.
            AutoPECoordSys tmp = new AutoPECoordSys(PeCoordsys.fromString(wkt));
            if (!tmp)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            return _Cache(tmp);
        }

        /// <summary>
        /// IDs of zero or below are rejected before the lock is taken.
        /// </summary>
        internal static PeCoordSysValue _Cache(int wkid)
        {
            if (wkid <= 0)
            {
                if (GeometryException.m_assertOnException)
                {
                    Debug.Assert(false);
                }
                
                throw new GeometryException(GeometryException.Reason.invalid_argument);
            }

            // Everything below runs under the static cache lock. The call to the PeCoordsys
            // overload re-enters the same lock, which works because C# locks are reentrant for the
            // owning thread.
            lock(st_crisecCache)
            {
                InitializeCaches();

                PeCoordSysValue pecsv;
                WeakReference wkpecsv;

                if (st_wkidToPE.TryGetValue(wkid, out wkpecsv))
                {
                    pecsv = (PeCoordSysValue)wkpecsv.Target;

                    // A collected target means every holder has dropped the value, so the stale
                    // key is removed before a new value is built.
                    if (pecsv != null) // weak reference still alive?
                    {
                        return pecsv;
                    }

                    st_wkidToPE.Remove(wkid);
                }

                // An ID that the factory does not know gives an empty wrapper and raises
                // invalid_argument.
                AutoPECoordSys peCoordSys = new AutoPECoordSys(PeFactory.coordsys(wkid));
                if (!peCoordSys)
                {
                    if (GeometryException.m_assertOnException)
                    {
                        Debug.Assert(false);
                    }
                    
                    throw new GeometryException(GeometryException.Reason.invalid_argument);
                }
            
	            pecsv = _Cache(peCoordSys);
                // When the requested ID is the value's latest ID, no extra mapping is added here.
                // When it differs, for example an older ID that the factory still accepts, the
                // requested ID is mapped to the same value so that the next lookup by it is a hit.
                if (pecsv.GetLatestID() == wkid)
                {
                    return pecsv;
                }

  	            wkpecsv = new WeakReference(pecsv);

	            st_wkidToPE.Add(wkid, wkpecsv);

	            return pecsv;
            }
        }

        /// <summary>
        /// The object passed in is not stored. A clone is cached, so callers keep ownership of
        /// their own object.
        /// </summary>
        internal static PeCoordSysValue _Cache(PeCoordsys peCoordSys)
        {
            int code = peCoordSys.getCode();

	        // An object without an embedded code is matched against the factory. If a code is
	        // found, the definition is rebuilt from the factory by that code, so that equal
	        // definitions that were written differently end up under the factory's WKT.
	        if (code <= 0)
	        {
	            code = PeFactory.getCode(peCoordSys);

		        if (code > 0)
		        {
                    AutoPECoordSys freshPeCoordSys = new AutoPECoordSys(PeFactory.coordsys(code));
                    if (!freshPeCoordSys)
                    {
                        if (GeometryException.m_assertOnException)
                        {
                            Debug.Assert(false);
                        }
                        
                        throw new GeometryException(GeometryException.Reason.invalid_argument);
                    }

                    return _Cache(freshPeCoordSys);
		        }
	        }

            // The WKT is computed before the lock and serves as the primary cache key.
            string wkt = InternalUtils.GetWKT(peCoordSys);

            lock(st_crisecCache)
            {
                InitializeCaches();

                PeCoordSysValue pecsv;
                WeakReference wkpecsv;

                if (st_wktToPE.TryGetValue(wkt, out wkpecsv))
                {
                    pecsv = (PeCoordSysValue)wkpecsv.Target;

                    if (pecsv != null) // weak reference still alive?
                    {
                        return pecsv;
                    }

                    st_wktToPE.Remove(wkt);
                }

                // The clone becomes the value's own copy and is independent of the caller's
                // object.
                PeCoordsys pe = (PeCoordsys)peCoordSys.clone();
                if (pe == null)
                {
                    throw new OutOfMemoryException();
                }

                pecsv = new PeCoordSysValue(pe);
                wkpecsv = new WeakReference(pecsv);

                st_wktToPE.Add(wkt, wkpecsv);

                // A positive code also (re)points the ID map at this value, replacing any older
                // entry for that code.
                if (code > 0)
                {
                    if (st_wkidToPE.ContainsKey(code))
                    {
                        st_wkidToPE.Remove(code);
                    }

                    wkpecsv = new WeakReference(pecsv);

                    st_wkidToPE.Add(code, wkpecsv);
                }

                return pecsv;
            }
        }

        /// <summary>
        /// Creates the dictionaries and initialises the PE factory once. It returns early as soon
        /// as the flag is set, and the static constructor sets that flag.
        /// </summary>
        internal static void InitializeCaches()
        {
            lock (st_crisecCache)
            {
                if (st_cachesInitialized)
                {
                    return;
                }

                PeFactory.initialize(null);

                st_wkidToPE = new Dictionary<int, WeakReference>();
                st_wktToPE = new Dictionary<string, WeakReference>();

                st_cachesInitialized = true;
            }
        }

	    /// <summary>
	    /// The hash follows Equals: the shared horizontal value, plus the vertical WKT text when a
	    /// vertical system is present. A local system, which has no horizontal value, hashes by its
	    /// unit.
	    /// </summary>
	    private void _CalculateHashCode()
        {
            PeCoordSysValue pecsv = m_peCoordSysVal;

            if (pecsv != null) 
            {
                m_hashCode = pecsv.GetHashCode();

                PeVertcs vert = m_peVertSys;
                if (vert != null)
                {
                    m_hashCode = vert.toString().GetHashCode() + m_hashCode;
                }
            }
            else
            {
                m_hashCode = m_unit.GetHashCode();
            }
        }

        /// <summary>
        /// Deletes the PE vertical object owned by this instance. The shared horizontal value is
        /// left alone because other references may hold it.
        /// </summary>
        private void ReleaseVerticalCoordSys()
        {
            PeVertcs vert = m_peVertSys;
            if (vert != null)
            {
                vert.Delete();
            }
        }
    }
}
