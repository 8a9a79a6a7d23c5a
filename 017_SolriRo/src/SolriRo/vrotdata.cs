/*
 * Defines VDATA, a workspace of parallel arrays with their counts and int flags, and the line-test
 * callback it stores. The callback receives that workspace by reference.
 */
namespace SolriRo
{
    internal delegate int vf_ltest_delegate(int index1, int index2, ref SgSimpleIntLine line1, ref SgSimpleIntLine line2, uint mask1, uint mask2, ref VDATA data);

    /// <summary>
    /// VDATA is a struct holding array references, so a copy shares the same arrays but keeps its
    /// own counts and flags. Passing it by ref, as the callback does, keeps changes to counts and
    /// flags visible to the caller.
    /// </summary>
    internal struct VDATA
    {
        public sbyte[] flag;
        public SgSimpleIntPoint[] pbase;
        public long[] zbase, mbase;
        public SHELL[] shellbase;
        public DPATH[] pathbase;
        public GROUP[] groupbase;
        public int parts;
        public int points;
        public int shells;
        public int paths;
        public int groups;
        public SgShapeRecord feat;
        public int rebuild;
        public int vertical;
        public int isarea;
        public int turns;
        public REBUILDMEM rm;
        public vf_ltest_delegate vf_ltest;
    }
}
