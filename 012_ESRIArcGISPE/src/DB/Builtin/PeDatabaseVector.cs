/*
 * Bundles the static PeDBbuiltin routines into one PeDatabaseRoutineVector. Each routine is
 * wrapped in its matching delegate type, so one object carries open, close, mask, create, delete,
 * flush, record add, update and delete, count, index and search.
 */
using ESRI.ArcGIS.PE;
using System;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	public class PeDatabaseVector
	{
		public static PeDatabaseRoutineVector getVector()
		{
			return new PeDatabaseRoutineVector(new PeDatabaseOpenRtn(PeDBbuiltin.Open), new PeDatabaseCloseRtn(PeDBbuiltin.Close), new PeDatabaseMaskRtn(PeDBbuiltin.Mask), new PeDatabaseCreateRtn(PeDBbuiltin.Create), new PeDatabaseDeleteRtn(PeDBbuiltin.Delete), new PeDatabaseFlushRtn(PeDBbuiltin.Flush), new PeDatabaseAddrecRtn(PeDBbuiltin.Addrec), new PeDatabaseUpdrecRtn(PeDBbuiltin.Updrec), new PeDatabaseDelrecRtn(PeDBbuiltin.Delrec), new PeDatabaseCountRtn(PeDBbuiltin.Count), new PeDatabaseIndexRtn(PeDBbuiltin.Index), new PeDatabaseSearchRtn(PeDBbuiltin.Search));
		}
	}
}
