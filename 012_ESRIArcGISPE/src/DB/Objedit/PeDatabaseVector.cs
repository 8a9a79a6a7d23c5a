/*
 * Builds a new routine table for the object-edit database on every call. It binds twelve delegates
 * to the matching PeDBobjedit routines: open, close, mask, create, delete, flush, add record,
 * update record, delete record, count, index and search.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    public class PeDatabaseVector
    {
        public static PeDatabaseRoutineVector getVector()
        {
            return new PeDatabaseRoutineVector(new PeDatabaseOpenRtn(PeDBobjedit.Open), new PeDatabaseCloseRtn(PeDBobjedit.Close), new PeDatabaseMaskRtn(PeDBobjedit.Mask), new PeDatabaseCreateRtn(PeDBobjedit.Create), new PeDatabaseDeleteRtn(PeDBobjedit.Delete), new PeDatabaseFlushRtn(PeDBobjedit.Flush), new PeDatabaseAddrecRtn(PeDBobjedit.Addrec), new PeDatabaseUpdrecRtn(PeDBobjedit.Updrec), new PeDatabaseDelrecRtn(PeDBobjedit.Delrec), new PeDatabaseCountRtn(PeDBobjedit.Count), new PeDatabaseIndexRtn(PeDBobjedit.Index), new PeDatabaseSearchRtn(PeDBobjedit.Search));
        }
    }
}
