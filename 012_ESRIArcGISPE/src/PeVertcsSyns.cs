/*
 * getList returns the static field, which nothing here assigns, so it returns null.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeVertcsSyns
    {
        private static PeSynonymEntry[] list;

        public static PeSynonymEntry[] getList()
        {
            return list;
        }

        static PeVertcsSyns()
        {
        }
    }
}
