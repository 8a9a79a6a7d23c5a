/*
 * Holds entries that pair a factory code with an area code and an accuracy, and finds an entry by
 * factory code in an array the caller supplies. The array must be sorted ascending by
 * mFactorycode, because find runs a binary search ordered only by that field.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    using System;
    
    internal class PeDBbuiltinMDAentry
    {
        internal int mFactorycode;
        internal int mAreacode;
        internal double mAccuracy;
        
        internal PeDBbuiltinMDAentry(int factorycode, int areacode, double accuracy)
        {
            this.mFactorycode = factorycode;
            this.mAreacode = areacode;
            this.mAccuracy = accuracy;
        }
        
        /// <summary>
        /// Accuracy is 0 when the caller has none.
        /// </summary>
        internal PeDBbuiltinMDAentry(int factorycode, int areacode)
        {
            this.mFactorycode = factorycode;
            this.mAreacode = areacode;
            this.mAccuracy = 0;
        }
        
        /// <summary>
        /// Key for find: only mFactorycode matters to CodeCompareMDA.
        /// </summary>
        private PeDBbuiltinMDAentry(int code)
        {
            this.mFactorycode = code;
            this.mAreacode = 0;
            this.mAccuracy = 0;
        }
        
        /// <summary>
        /// A null or empty list, or a code outside the first and last factory codes, returns null
        /// without searching. With codes 10, 20 and 30, code 25 passes the range check, misses in
        /// the search and also returns null.
        /// </summary>
        internal static PeDBbuiltinMDAentry find(int code, PeDBbuiltinMDAentry[] list)
        {
            if ((list == null) || (list.Length == 0))
            {
                return null;
            }
            if ((code < list[0].mFactorycode) || (code > list[list.Length - 1].mFactorycode))
            {
                return null;
            }
            PeDBbuiltinMDAentry item = new PeDBbuiltinMDAentry(code);
            int index = Array.BinarySearch<PeDBbuiltinMDAentry>(list, 0, list.Length, item, new CodeCompareMDA());
            if (index >= 0)
            {
                return list[index];
            }
            return null;
        }
        
        /// <summary>
        /// Orders entries by factory code alone, so entries that share a factory code compare equal
        /// and any of them may be found.
        /// </summary>
        private class CodeCompareMDA : System.Collections.Generic.IComparer<PeDBbuiltinMDAentry>
        {
            public int Compare(PeDBbuiltinMDAentry p1, PeDBbuiltinMDAentry p2)
            {
                return (p1.mFactorycode - p2.mFactorycode);
            }
        }
    }
}
