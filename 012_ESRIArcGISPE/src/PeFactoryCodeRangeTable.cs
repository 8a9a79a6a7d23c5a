/*
 * Groups range entries under one integer type and answers lookups over them: getEntry reads by
 * position, while getRange and checkCode scan the ranges in array order and leave the test to each
 * entry's own checkCode.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeFactoryCodeRangeTable
    {
        private int mType;
        private PeFactoryCodeRangeEntry[] mRanges;
        internal PeFactoryCodeRangeTable(int type, PeFactoryCodeRangeEntry[] ranges) { mType = type; mRanges = ranges; }
        public int getType() { return mType; }
        public int getSize() { return mRanges.Length; }
        public PeFactoryCodeRangeEntry getEntry(int n)
        {
            // Positions out of range, negatives included, give null rather than an exception.
            if (n >= 0 && n < getSize()) { return mRanges[n]; }
            return null;
        }
        public PeFactoryCodeRangeEntry getRange(int code)
        {
            for (int n = 0; n < mRanges.Length; n++)
            {
                // If ranges overlap, the first match in array order wins; null means no range
                // holds the code.
                if (mRanges[n].checkCode(code)) { return mRanges[n]; }
            }
            return null;
        }
        public bool checkCode(int code)
        {
            for (int n = 0; n < mRanges.Length; n++)
            {
                if (mRanges[n].checkCode(code)) { return true; }
            }
            return false;
        }
    }
}
