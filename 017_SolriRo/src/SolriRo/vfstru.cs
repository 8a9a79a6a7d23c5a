/*
 * VF_VECT pairs a four-index line descriptor with a double value.
 */
namespace SolriRo
{
    internal struct VF_LDEX
    {
        public int ip1, ip2, imid, index;
    }

    internal struct VF_VECT
    {
        public VF_LDEX line;
        public double vector;
    }

}
