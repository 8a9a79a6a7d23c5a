/*
 * Chooses a routine table by exact name: "pe_db_builtin" and "pe_db_objedit" each get their own
 * table, and any other name gets the extern one; a null name throws.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    internal class PeDatabaseVector
    {
        internal static PeDatabaseRoutineVector getVector(string name)
        {
            if (name.Equals("pe_db_builtin"))
                return DB.Builtin.PeDatabaseVector.getVector();
            if (name.Equals("pe_db_objedit"))
                return ESRI.ArcGIS.PE.DB.Objedit.PeDatabaseVector.getVector();
            return PeDBexternVector.getVector();
        }
    }
}
