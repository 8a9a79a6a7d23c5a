/*
 * Bundles the twelve PeDBextern routines (open, close, mask, create, delete, flush, add, update
 * and delete record, count, index, search) into a PeDatabaseRoutineVector. Each call builds a new
 * one.
 */
namespace ESRI.ArcGIS.PE
{
    
    internal class PeDBexternVector
    {
        
        internal static PeDatabaseRoutineVector getVector()
        {
            return new PeDatabaseRoutineVector(new PeDatabaseOpenRtn(PeDBextern.Open), new PeDatabaseCloseRtn(PeDBextern.Close), new PeDatabaseMaskRtn(PeDBextern.Mask), new PeDatabaseCreateRtn(PeDBextern.Create), new PeDatabaseDeleteRtn(PeDBextern.Delete), new PeDatabaseFlushRtn(PeDBextern.Flush), new PeDatabaseAddrecRtn(PeDBextern.Addrec), new PeDatabaseUpdrecRtn(PeDBextern.Updrec), new PeDatabaseDelrecRtn(PeDBextern.Delrec), new PeDatabaseCountRtn(PeDBextern.Count), new PeDatabaseIndexRtn(PeDBextern.Index), new PeDatabaseSearchRtn(PeDBextern.Search));
        }
    }
}
