/*
 * Looks up built-in area records by integer code. Each record holds a name, the code and the four
 * bounds slat, nlat, llon and rlon. find binary-searches the list from
 * PeDBbuiltinAreacodeDat.getList, so that list must be sorted ascending by mAreacode.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    using System;
    
    internal class PeDBbuiltinAreacode
    {
        internal string mName;
        internal int mAreacode;
        internal double mSlat;
        internal double mNlat;
        internal double mLlon;
        internal double mRlon;
        
        internal PeDBbuiltinAreacode(string name, int areacode, double slat, double nlat, double llon, double rlon)
        {
            this.mName = name;
            this.mAreacode = areacode;
            this.mSlat = slat;
            this.mNlat = nlat;
            this.mLlon = llon;
            this.mRlon = rlon;
        }
        
        /// <summary>
        /// Builds a search key that carries only the code, the one field the comparer reads.
        /// </summary>
        private PeDBbuiltinAreacode(int code)
        {
            this.mAreacode = code;
        }

        /// <summary>
        /// Returns null for a null or empty list, or for a code below the first or above the last
        /// entry, without searching. A code inside that range but absent also gives null, and with
        /// duplicate codes any one of them may be returned.
        /// </summary>
        internal static PeDBbuiltinAreacode find(int code)
        {
            PeDBbuiltinAreacode[] list = PeDBbuiltinAreacodeDat.getList();
            if ((list == null) || (list.Length == 0))
            {
                return null;
            }
            if ((code < list[0].mAreacode) || (code > list[list.Length - 1].mAreacode))
            {
                return null;
            }
            PeDBbuiltinAreacode item = new PeDBbuiltinAreacode(code);
            int index = Array.BinarySearch<PeDBbuiltinAreacode>(list, 0, list.Length, item, new CodeCompare());
            if (index >= 0)
            {
                return list[index];
            }
            return null;
        }
        
        private class CodeCompare : System.Collections.Generic.IComparer<PeDBbuiltinAreacode>
        {
            public int Compare(PeDBbuiltinAreacode p1, PeDBbuiltinAreacode p2)
            {
                return (p1.mAreacode - p2.mAreacode);
            }
        }
    }
}
