/*
 * Looks up entries of PeVTMethListTable.mList by code, by name or by index. Searches are linear
 * and return the first match; a miss gives null or -1, or leaves the method unchanged. Name
 * lookups first pass the name through the PeVTMethodSyns synonym list. The function getters search
 * by the method's code, so a PeVTMethod needs a code set, which setCode or fillVTMethod copy from
 * the table, before they can match by it.
 */
namespace ESRI.ArcGIS.PE {
    public class PeVTMethList {
        /// <summary>
        /// Returns the first entry whose code matches, or null when none does.
        /// </summary>
        public static PeVTMethListEntry getEntry(int code) {
            for (int i = 0; i < getSize(); i++) {
                if (code == PeVTMethListTable.mList[i].mCode) {
                    return PeVTMethListTable.mList[i];
                }
            }
            return null;
        }

        public static PeVTMethListEntry getEntry(string name) {
            // The incoming name is replaced by the result of the synonym lookup before it is
            // compared with the table names.
            name = PeSynonym.lookup(name, PeVTMethodSyns.getList());
            for (int i = 0; i < getSize(); i++) {
                if (PeString.equals(name, PeVTMethListTable.mList[i].mName)) {
                    return PeVTMethListTable.mList[i];
                }
            }
            return null;
        }

        /// <summary>
        /// Builds a new method from the entry's table name; a missing entry or a constructor
        /// exception gives null.
        /// </summary>
        public static PeVTMethod getVTMethod(int code) {
            PeVTMethListEntry entry = getEntry(code);
            if (entry != null) {
                try {
                    return new PeVTMethod(entry.mName);
                }
                catch (PeProjectionException) {
                }
            }
            return null;
        }

        public static PeVTMethod getVTMethod(string name) {
            PeVTMethListEntry entry = getEntry(name);
            if (entry != null) {
                try {
                    return new PeVTMethod(entry.mName);
                }
                catch (PeProjectionException) {
                }
            }
            return null;
        }

        /// <summary>
        /// Looks the method up by its name and copies the entry's code, authority name and
        /// authority version onto it; an unknown name leaves the method as it was.
        /// </summary>
        public static void setCode(PeVTMethod method) {
            PeVTMethListEntry entry = getEntry(method.getName());
            if (entry != null) {
                method.setCode(entry.mCode, entry.mAuthName, entry.mAuthVersion);
            }
        }

        /// <summary>
        /// Does the same as setCode.
        /// </summary>
        public static void fillVTMethod(PeVTMethod method) {
            PeVTMethListEntry entry = getEntry(method.getName());
            if (entry != null) {
                method.setCode(entry.mCode, entry.mAuthName, entry.mAuthVersion);
            }
        }

        /// <summary>
        /// Index-based access for enumerating the table; returns -1 for an index outside 0 to
        /// getSize()-1.
        /// </summary>
        public static int getCode(int n) {
            if ((n >= 0) && (n < getSize())) {
                return PeVTMethListTable.mList[n].mCode;
            }
            return -1;
        }

        /// <summary>
        /// Returns null for an out-of-range index.
        /// </summary>
        public static string getName(int n) {
            if ((n >= 0) && (n < getSize())) {
                return PeVTMethListTable.mList[n].mName;
            }
            return null;
        }

        public static int getSize() {
            return PeVTMethListTable.mList.Length;
        }

        /// <summary>
        /// Looks up by the method's code, not its name, and returns null when no entry has that
        /// code; the three getters below work the same way.
        /// </summary>
        internal static PeVTDefaultsFunction getDefaultsFunc(PeVTMethod vtmethod) {
            PeVTMethListEntry entry = getEntry(vtmethod.getCode());
            if (entry != null) {
                return entry.mVTdefaultsfunc;
            }
            return null;
        }

        internal static PeVTMethodFunction getForward(PeVTMethod vtmethod) {
            PeVTMethListEntry entry = getEntry(vtmethod.getCode());
            if (entry != null) {
                return entry.mFwd;
            }
            return null;
        }

        internal static PeVTMethodFunction getInverse(PeVTMethod vtmethod) {
            PeVTMethListEntry entry = getEntry(vtmethod.getCode());
            if (entry != null) {
                return entry.mInv;
            }
            return null;
        }

        internal static PeVTConstFunction getVTconstfunc(PeVTMethod vtmethod) {
            PeVTMethListEntry entry = getEntry(vtmethod.getCode());
            if (entry != null) {
                return entry.mVTconstfunc;
            }
            return null;
        }
    }
}
