/*
 * Holds small records for the clean namespace: shell references, line-index vector values,
 * intersection points with their source vertex, and shell areas keyed by feature spec and shell
 * number.
 */
namespace SolriRo.clean
{
    internal struct SHELLREF
    {
        public ushort type;
        public uint shellno;
    }

    internal struct OV_VECT
    {
        public int iline;
        public double vector;
    }

    internal struct INTERSECTPOINT
    {
        public int ifrompt;
        public SgSimpleIntPoint frompt;
        public SgSimpleIntPoint ip;
    }

    internal struct SHELLAREA
    {
        public SE_FEATURESPEC fsp;
        public double area;
        public uint shellno;
    }
}
