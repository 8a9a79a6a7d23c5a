/*
 * Looks up entries of the static method table PeMethListTable.mList by integer code or by name,
 * and turns them into PeMethod objects, codes, or the forward, inverse, constants and defaults
 * functions an entry carries. Code and name lookups scan the table in order and return the first
 * match. The function getters key on the method's code, so they find an entry only once that code
 * matches the table; setCode or fillMethod arrange that from the method's name. Misses give null
 * or -1 rather than an exception.
 */
using PeMath = ESRI.ArcGIS.PE.PeMath;

namespace ESRI.ArcGIS.PE
{
    public class PeMethList
    {
        /// <summary>
        /// Returns the first entry with this code in table order, so a duplicated code resolves to
        /// its earliest entry; null when nothing matches.
        /// </summary>
        public static PeMethListEntry getEntry(int code)
        {
            for (int i = 0; i < getSize(); i++)
            {
                if (code == PeMethListTable.mList[i].mCode)
                    return PeMethListTable.mList[i];
            }
            return null;
        }

        public static PeMethListEntry getEntry(string name)
        {
            // Reassigning name swaps an alias for the name stored in the table, so the comparison
            // below sees the canonical spelling.
            name = PeSynonym.lookup(name, PeMethodSyns.getList());

            for (int i = 0; i < getSize(); i++)
            {
                if (PeString.equals(name, PeMethListTable.mList[i].mName))
                    return PeMethListTable.mList[i];
            }
            return null;
        }

        public static PeMethod getMethod(int code)
        {
            PeMethListEntry iPtr = getEntry(code);
            if (iPtr != null)
            {
                // A PeProjectionException from the constructor is swallowed and reported as null,
                // the same result as an unknown code.
                try
                {
                    return new PeMethod(iPtr.mName);
                }
                catch (PeProjectionException)
                {
                }
            }
            return null;
        }

        public static PeMethod getMethod(string name)
        {
            PeMethListEntry iPtr = getEntry(name);
            if (iPtr != null)
            {
                try
                {
                    return new PeMethod(iPtr.mName);
                }
                catch (PeProjectionException)
                {
                }
            }
            return null;
        }

        public static void setCode(PeMethod method)
        {
            // Finds the entry by the method's name and copies its code, authority name and version
            // onto it. An unknown name leaves the method unchanged. fillMethod does exactly the
            // same work.
            PeMethListEntry iPtr = getEntry(method.getName());
            if (iPtr != null)
                method.setCode(iPtr.mCode, iPtr.mAuthName, iPtr.mAuthVersion);
        }

        public static void fillMethod(PeMethod method)
        {
            PeMethListEntry iPtr = getEntry(method.getName());
            if (iPtr != null)
                method.setCode(iPtr.mCode, iPtr.mAuthName, iPtr.mAuthVersion);
        }

        public static int getCode(int n)
        {
            if (n >= 0 && n < getSize())
                return PeMethListTable.mList[n].mCode;
            return -1;
        }
  
        public static string getName(int n)
        {
            if (n >= 0 && n < getSize())
                return PeMethListTable.mList[n].mName;
            return null;
        }

        public static int getSize()
        {
            return PeMethListTable.mList.Length;
        }

        internal static PeMethodFunction getForward(PeMethod method)
        {
            // Looks up by the method's current code, not its name. A method whose code was never
            // set from the table gets null here and from the three getters below.
            PeMethListEntry iPtr = getEntry(method.getCode());
            if (iPtr != null)
                return iPtr.mFwd;
            return null;
        }

        internal static PeMethodFunction getInverse(PeMethod method)
        {
            PeMethListEntry iPtr = getEntry(method.getCode());
            if (iPtr != null)
                return iPtr.mInv;
            return null;
        }

        internal static PeGTConstFunction getGTconstfunc(PeMethod method)
        {
            PeMethListEntry iPtr = getEntry(method.getCode());
            if (iPtr != null)
                return iPtr.mGTconstfunc;
            return null;
        }

        internal static PeGTDefaultsFunction getDefaultsFunc(PeMethod method)
        {
            PeMethListEntry iPtr = getEntry(method.getCode());
            if (iPtr != null)
                return iPtr.mGTdefaultsfunc;
            return null;
        }
    }
}
