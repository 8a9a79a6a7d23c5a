/*
 * Holds one integer code as a database key, a PeDatabaseKey subtype.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeDatabaseKeyCode : PeDatabaseKey
    {
        public int code;//the key
        public PeDatabaseKeyCode(int code){ this.code = code;}
    }
}
