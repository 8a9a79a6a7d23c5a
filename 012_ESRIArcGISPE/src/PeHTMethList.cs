/*
 * Looks up entries in the static table PeHTMethListTable.mList by code, by name or by position.
 * Each lookup is a linear scan that returns the first match, or null or -1 on a miss, and name
 * lookups first map the name through the synonym list. getHTMethod builds a PeHTMethod from the
 * found entry's name. fillHTMethod and setCode both copy the entry's code and authority onto a
 * method found by name. The lookups for the default array and for the forward and inverse
 * functions go by the method's current code, so they find nothing until that code matches a table
 * entry.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeHTMethList
    {
        public static ESRI.ArcGIS.PE.PeHTMethListEntry getEntry(int code)
        {
            for (int index = 0; index < getSize(); ++index)
            {
                if (code == PeHTMethListTable.mList[index].mCode)
                    return PeHTMethListTable.mList[index];
            }
            return null;
        }

        public static ESRI.ArcGIS.PE.PeHTMethListEntry getEntry(string name)
        {
            // The argument is replaced by its synonym before comparing, so the match is made
            // against the canonical table name.
            name = PeSynonym.lookup(name, PeHTMethodSyns.getList());
            for (int index = 0; index < getSize(); ++index)
            {
                if (PeString.equals(name, PeHTMethListTable.mList[index].mName))
                    return PeHTMethListTable.mList[index];
            }
            return null;
        }

        public static PeHTMethod getHTMethod(string name)
        {
            PeHTMethListEntry peHtMethListEntry = PeHTMethList.getEntry(name);
            if (peHtMethListEntry != null)
            {
                // A PeProjectionException from the constructor is swallowed and yields null, the
                // same result as an unknown name or code.
                try
                {
                    return new PeHTMethod(peHtMethListEntry.mName);
                }
                catch (PeProjectionException)
                {
                }
            }
            return null;
        }

        public static PeHTMethod getHTMethod(int code)
        {
            PeHTMethListEntry peHtMethListEntry = PeHTMethList.getEntry(code);
            if (peHtMethListEntry != null)
            {
                try
                {
                    return new PeHTMethod(peHtMethListEntry.mName);
                }
                catch (PeProjectionException)
                {
                }
            }
            return null;
        }

        public static void fillHTMethod(PeHTMethod htmethod)
        {
            PeHTMethListEntry entry = PeHTMethList.getEntry(htmethod.getName());
            if (entry == null)
                return;
            htmethod.setCode(entry.mCode, entry.mAuthName, entry.mAuthVersion);
        }

        public static void setCode(PeHTMethod htmethod)
        {
            PeHTMethListEntry entry = PeHTMethList.getEntry(htmethod.getName());
            if (entry == null)
                return;
            htmethod.setCode(entry.mCode, entry.mAuthName, entry.mAuthVersion);
        }

        /// <summary>
        /// n is a table position, not a code: with 12 entries, n from 0 to 11 returns a code and n
        /// of 12 returns -1.
        /// </summary>
        public static int getCode(int n)
        {
            if (n >= 0 && n < PeHTMethList.getSize())
                return PeHTMethListTable.mList[n].mCode;
            return -1;
        }

        public static string getName(int n)
        {
            if (n >= 0 && n < PeHTMethList.getSize())
                return PeHTMethListTable.mList[n].mName;
            return null;
        }

        public static int getSize()
        {
            return PeHTMethListTable.mList.Length;
        }

        internal static PeArray getDefaultArray(PeHTMethod htmethod)
        {
            if (htmethod != null)
            {
                // Looks up by code, not by name, so a method whose code matches no entry gets
                // null.
                PeHTMethListEntry entry = PeHTMethList.getEntry(htmethod.getCode());
                if (entry != null)
                    return entry.mArray();
            }
            return null;
        }

        internal static PeHTMethodFunction getForward(PeHTMethod htmethod)
        {
            if (htmethod != null)
            {
                PeHTMethListEntry entry = PeHTMethList.getEntry(htmethod.getCode());
                if (entry != null)
                    return entry.mFwd;
            }
            return null;
        }

        internal static PeHTMethodFunction getInverse(PeHTMethod htmethod)
        {
            if (htmethod != null)
            {
                PeHTMethListEntry entry = PeHTMethList.getEntry(htmethod.getCode());
                if (entry != null)
                    return entry.mInv;
            }
            return null;
        }
    }
}
