/*
 * Pairs an intersection point with its source vertex index, that vertex's coordinates, and a byte
 * flag.
 */
namespace SolriRo.areaclip
{
    internal struct INTERSECTPOINT
    {
        public int ifrompt;
        public SgSimpleIntPoint frompt;
        public SgIntPoint ip;
        public byte flag;
    }
}
