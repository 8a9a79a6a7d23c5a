/*
 * Supplies an empty synonym array, returning the same instance on every call.
 */
namespace ESRI.ArcGIS.PE
{
    public class PePrimemSyns
    {
        private static PeSynonymEntry[] list = new PeSynonymEntry[0];

        public static PeSynonymEntry[] getList()
        {
            return PePrimemSyns.list;
        }
    }
}
