/*
 * Pairs an integer code with its macro string; the constructor stores both without checks.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    internal class PeDBbuiltinDefEntry
    {
        internal int code;
        internal string macro;

        internal PeDBbuiltinDefEntry(int code, string macro)
        {
            this.code = code;
            this.macro = macro;
        }
    }
}
