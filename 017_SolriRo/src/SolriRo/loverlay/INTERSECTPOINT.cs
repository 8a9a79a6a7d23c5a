/*
 * Unlike the other INTERSECTPOINT types, this one also carries a source z, a short common field
 * and a type byte.
 */
namespace SolriRo.loverlay
{
    internal struct INTERSECTPOINT
    {
        public byte bPF;
        public int ifrompt;
        public SgSimpleIntPoint frompt;
        public long fromz;
        public SgIntPoint ip;
        public short common;
        public byte type;
    }
}
