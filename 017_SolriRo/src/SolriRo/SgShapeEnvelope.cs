/*
 * Holds an axis-aligned rectangle as minimum and maximum x and y doubles.
 */
namespace SolriRo
{
    /// <summary>Struct SgShapeEnvelope.</summary>
    public struct SgShapeEnvelope
    {
        public double minx;
        public double miny;
        public double maxx;
        public double maxy;
    }
}
