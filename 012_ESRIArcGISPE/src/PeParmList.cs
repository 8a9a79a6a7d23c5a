/*
 * Looks up entries of the static parameter table PeParmListTable.mList by code or by name, and
 * derives parameters, codes, default values, indexes and types from them. Name lookups first
 * resolve aliases through the parameter synonym list, then scan the table in order and return the
 * first match. Misses come back as null, -1, or 0.0 for the default value. Exceptions from
 * building a PeParameter are turned into null.
 */
using PeMath = ESRI.ArcGIS.PE.PeMath;

namespace ESRI.ArcGIS.PE
{
    public class PeParmList
    {
        public static PeParmListEntry getEntry(int code)
        {
            for (int i = 0; i < getSize(); i++)
            {
                if (code == PeParmListTable.mList[i].mCode)
                    return PeParmListTable.mList[i];
            }
            return null;
        }

        public static PeParmListEntry getEntry(string name)
        {
            name = PeSynonym.lookup(name, PeParameterSyns.getList());

            for (int i = 0; i < getSize(); i++)
            {
                // Besides an exact match, a requested name and a table name that both pass
                // PeString.equalsLen2 against "Dataset_" count as a match even when they differ,
                // so every such name resolves to the first such entry in the table.
                if (PeString.equals(name, PeParmListTable.mList[i].mName) ||
                     (PeString.equalsLen2(name, "Dataset_") &&
                      PeString.equalsLen2(PeParmListTable.mList[i].mName, "Dataset_")))
                    return PeParmListTable.mList[i];
            }
            return null;
        }

        public static PeParameter getParameter(int code)
        {
            PeParmListEntry iPtr = getEntry(code);
            if (iPtr != null)
            {
                try
                {
                    return new PeParameter(iPtr.mName, iPtr.mValue);
                }
                catch (PeProjectionException)
                {
                }
            }
            return null;
        }

        /// <summary>
        /// Same as the code-only overload, except that the caller's value replaces the table
        /// default.
        /// </summary>
        public static PeParameter getParameter(int code, double value)
        {
            PeParmListEntry iPtr = getEntry(code);
            if (iPtr != null)
            {
                try
                {
                    return new PeParameter(iPtr.mName, value);
                }
                catch (PeProjectionException)
                {
                }
            }
            return null;
        }

        public static PeParameter getParameter(string name)
        {
            PeParmListEntry iPtr = getEntry(name);
            if (iPtr != null)
            {
                try
                {
                    return new PeParameter(iPtr.mName, iPtr.mValue);
                }
                catch (PeProjectionException)
                {
                }
            }
            return null;
        }

        public static void setCode(PeParameter parameter)
        {
            PeParmListEntry iPtr = getEntry(parameter.getName());
            if (iPtr != null)
                parameter.setCode(iPtr.mCode, iPtr.mAuthName, iPtr.mAuthVersion);
        }

        /// <summary>
        /// An unknown code yields 0.0, which a caller cannot tell apart from a real zero default;
        /// getIndex and getType return -1 instead.
        /// </summary>
        public static double getDefaultValue(int code)
        {
            PeParmListEntry iPtr = getEntry(code);
            if (iPtr == null)
                return 0.0;
            else
                return iPtr.mValue;
        }

        public static int getIndex(int code)
        {
            PeParmListEntry iPtr = getEntry(code);
            if (iPtr == null)
                return -1;
            else
                return iPtr.mIndex;
        }

        public static int getType(int code)
        {
            PeParmListEntry iPtr = getEntry(code);
            if (iPtr == null)
                return -1;
            else
                return iPtr.mType;
        }

        public static int getCode(int n)
        {
            // Indexes the table by position, not by code. Out-of-range positions give -1 here and
            // null from getName.
            if (n >= 0 && n < getSize())
                return PeParmListTable.mList[n].mCode;
            return -1;
        }

        public static string getName(int n)
        {
            if (n >= 0 && n < getSize())
                return PeParmListTable.mList[n].mName;
            return null;
        }

        public static int getSize()
        {
            return PeParmListTable.mList.Length;
        }
    }
}
