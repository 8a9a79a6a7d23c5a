/*
 * Declares the same shell-reference and vector records as the clean namespace. Here INTERSECTPOINT
 * keeps bPF as a bool, and each namespace's INTERSECTPOINT is a separate type.
 */
namespace SolriRo.overlay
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
        public bool bPF;
        public int ifrompt;
        public SgSimpleIntPoint frompt;
        public SgSimpleIntPoint ip;
    }
}
