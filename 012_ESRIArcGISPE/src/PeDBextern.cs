/*
 * Wraps an inner database handle with an optional in-memory cache of its records, kept per object
 * type and per record kind: objects, code changes, deprecations and synonyms. Open builds the
 * inner handle in db.dbData. When a load mode bit is set, it also fills db.dbReservedObj with
 * cache entries, loaded at once or left empty for lazy filling. Count, Index and Search answer
 * from a cache entry when one exists and otherwise ask the inner handle. Write calls need
 * DB_MODE_WRITE and go straight to the inner handle. Open must run before any other call.
 */
using System;
using System.Collections.Generic;
namespace ESRI.ArcGIS.PE
{
	internal class PeDBextern
	{
		/// <summary>
		/// Cache entry for one object type. The num_ fields hold the inner record counts taken at
		/// Open and are not updated afterwards. Each vec_ list is created only when its count is
		/// nonzero, so a null list means that kind had no records.
		/// </summary>
		private class PeDBexternData
		{
			internal int objtype;
			internal int num_data;
			internal int num_chgs;
			internal int num_deps;
			internal int num_syns;
			/// <summary>
			/// Sorted by code, or by type then code for metadata. In lazy mode it stays empty until
			/// Index or Search fills it.
			/// </summary>
			internal List<PeFactoryObj> vec_data;
			internal List<PeFactoryObjCodechange> vec_chgs;
			internal List<PeFactoryObjDeprecated> vec_deps;
			internal List<PeFactoryObjSynonym> vec_syns;
			internal PeDBexternData(int type)
			{
				this.objtype = type;
				this.num_data = 0;
				this.num_chgs = 0;
				this.num_deps = 0;
				this.num_syns = 0;
				this.vec_data = null;
				this.vec_chgs = null;
				this.vec_deps = null;
				this.vec_syns = null;
			}
		}
		/// <summary>
		/// Orders objects by ascending code. It sorts vec_data, and Search uses it to binary search
		/// that list by a code key.
		/// </summary>
		private class PeDBexternCompareCode : IComparer<PeFactoryObj>
		{
			public int Compare(PeFactoryObj p1, PeFactoryObj p2)
			{
				return p1.mHdr.getCode() - p2.mHdr.getCode();
			}
		}
		/// <summary>
		/// Compares names, ignoring case. The data list is sorted by code, so Search matches a name
		/// key with this comparer by a linear scan.
		/// </summary>
		private class PeDBexternCompareName : IComparer<PeFactoryObj>
		{
			public int Compare(PeFactoryObj p1, PeFactoryObj p2)
			{
				return string.Compare(p1.mHdr.getName(), p2.mHdr.getName(), StringComparison.OrdinalIgnoreCase);
			}
		}
		/// <summary>
		/// Orders metadata objects by mType, then by code. Both arguments are cast to
		/// PeFactoryObjMetadata, so any other object type throws InvalidCastException. Example:
		/// (type 2, code 9) sorts before (type 3, code 1).
		/// </summary>
		private class PeDBexternCompareTypeCode : IComparer<PeFactoryObj>
		{
			public int Compare(PeFactoryObj v1, PeFactoryObj v2)
			{
				PeFactoryObjMetadata peFactoryObjMetadata = (PeFactoryObjMetadata)v1;
				PeFactoryObjMetadata peFactoryObjMetadata2 = (PeFactoryObjMetadata)v2;
				int typeDiff = peFactoryObjMetadata.mType - peFactoryObjMetadata2.mType;
				if (typeDiff != 0)
				{
					return typeDiff;
				}
				return peFactoryObjMetadata.mHdr.getCode() - peFactoryObjMetadata2.mHdr.getCode();
			}
		}
		/// <summary>
		/// Orders code changes by old_code only. Because of this, Search cannot binary search on
		/// new_code and scans the list instead.
		/// </summary>
		private class PeDBexternCompareCodechange : IComparer<PeFactoryObjCodechange>
		{
			public int Compare(PeFactoryObjCodechange p1, PeFactoryObjCodechange p2)
			{
				return p1.old_code - p2.old_code;
			}
		}
		/// <summary>
		/// Orders deprecated entries by code. Search uses it to binary search with a probe built
		/// from the key code.
		/// </summary>
		private class PeDBexternCompareDeprecated : IComparer<PeFactoryObjDeprecated>
		{
			public int Compare(PeFactoryObjDeprecated p1, PeFactoryObjDeprecated p2)
			{
				return p1.code - p2.code;
			}
		}
		/// <summary>
		/// Orders synonyms by syn_name using string.Compare's default culture-sensitive,
		/// case-sensitive rules. Search probes with the same comparer, so the sort order and the
		/// lookup agree.
		/// </summary>
		private class PeDBexternCompareSynonym : IComparer<PeFactoryObjSynonym>
		{
			public int Compare(PeFactoryObjSynonym p1, PeFactoryObjSynonym p2)
			{
				return string.Compare(p1.syn_name, p2.syn_name);
			}
		}
		/// <summary>
		/// Reads record type 1 for one object type, skips null entries and sorts the list. The list
		/// may then hold fewer than count items, and Index reloads whenever the two differ.
		/// </summary>
		private static void loadData(PeDatabaseInfo ext, List<PeFactoryObj> list, int count, int objtype)
		{
			for (int i = 0; i < count; i++)
			{
				PeFactoryObj peFactoryObj = ext.Index(objtype, PeDatabase.DB_REC_OBJ, i);
				if (peFactoryObj != null)
				{
					list.Add(peFactoryObj);
				}
			}
			// Metadata is ordered by type then code so that DB_KEY_TYPECODE binary searches work;
			// every other type is ordered by code.
			if (objtype == PeDefs.PE_TYPE_METADATA)
			{
				list.Sort(new PeDBextern.PeDBexternCompareTypeCode());
				return;
			}
			list.Sort(new PeDBextern.PeDBexternCompareCode());
		}
		/// <summary>
		/// Follows the same pattern as loadData for code-change records: nulls are skipped, then
		/// the list is sorted by old_code. The cast assumes Index returns that subclass for
		/// DB_REC_CHG.
		/// </summary>
		private static void loadChgs(PeDatabaseInfo ext, List<PeFactoryObjCodechange> list, int count, int objtype)
		{
			for (int i = 0; i < count; i++)
			{
				PeFactoryObjCodechange peFactoryObjCodechange = (PeFactoryObjCodechange)ext.Index(objtype, PeDatabase.DB_REC_CHG, i);
				if (peFactoryObjCodechange != null)
				{
					list.Add(peFactoryObjCodechange);
				}
			}
			list.Sort(new PeDBextern.PeDBexternCompareCodechange());
		}
		/// <summary>
		/// Loads deprecated records, skipping nulls, then sorts them by code for Search's binary
		/// search.
		/// </summary>
		private static void loadDeps(PeDatabaseInfo ext, List<PeFactoryObjDeprecated> list, int count, int objtype)
		{
			for (int i = 0; i < count; i++)
			{
				PeFactoryObjDeprecated peFactoryObjDeprecated = (PeFactoryObjDeprecated)ext.Index(objtype, PeDatabase.DB_REC_DEP, i);
				if (peFactoryObjDeprecated != null)
				{
					list.Add(peFactoryObjDeprecated);
				}
			}
			list.Sort(new PeDBextern.PeDBexternCompareDeprecated());
		}
		/// <summary>
		/// Loads synonym records, skipping nulls, then sorts them by syn_name for Search's binary
		/// search.
		/// </summary>
		private static void loadSyns(PeDatabaseInfo ext, List<PeFactoryObjSynonym> list, int count, int objtype)
		{
			for (int i = 0; i < count; i++)
			{
				PeFactoryObjSynonym peFactoryObjSynonym = (PeFactoryObjSynonym)ext.Index(objtype, PeDatabase.DB_REC_SYN, i);
				if (peFactoryObjSynonym != null)
				{
					list.Add(peFactoryObjSynonym);
				}
			}
			list.Sort(new PeDBextern.PeDBexternCompareSynonym());
		}
		/// <summary>
		/// Adds a cache entry for objtype only when the inner handle reports records of at least
		/// one kind. If all four counts are zero, no entry is added, so findData returns null and
		/// later calls for that type go to the inner handle. Each list gets its count as capacity.
		/// With doLoad false the lists stay empty until Index reloads them or Search adds inner
		/// hits.
		/// </summary>
		private static void Load(PeDatabaseInfo db, int objtype, bool doLoad)
		{
			// Open sets both the inner handle in dbData and the cache list in dbReservedObj before
			// it calls this method.
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			List<PeDBextern.PeDBexternData> list = (List<PeDBextern.PeDBexternData>)db.dbReservedObj;
			int dataCount = peDatabaseInfo.Count(objtype, PeDatabase.DB_REC_OBJ);
			int chgCount = peDatabaseInfo.Count(objtype, PeDatabase.DB_REC_CHG);
			int depCount = peDatabaseInfo.Count(objtype, PeDatabase.DB_REC_DEP);
			int synCount = peDatabaseInfo.Count(objtype, PeDatabase.DB_REC_SYN);
			if (dataCount != 0 || chgCount != 0 || depCount != 0 || synCount != 0)
			{
				PeDBextern.PeDBexternData peDBexternData = new PeDBextern.PeDBexternData(objtype);
				list.Add(peDBexternData);
				peDBexternData.num_data = dataCount;
				peDBexternData.num_chgs = chgCount;
				peDBexternData.num_deps = depCount;
				peDBexternData.num_syns = synCount;
				if (dataCount != 0)
				{
					peDBexternData.vec_data = new List<PeFactoryObj>(dataCount);
					if (doLoad)
					{
						PeDBextern.loadData(peDatabaseInfo, peDBexternData.vec_data, dataCount, objtype);
					}
				}
				if (chgCount != 0)
				{
					peDBexternData.vec_chgs = new List<PeFactoryObjCodechange>(chgCount);
					if (doLoad)
					{
						PeDBextern.loadChgs(peDatabaseInfo, peDBexternData.vec_chgs, chgCount, objtype);
					}
				}
				if (depCount != 0)
				{
					peDBexternData.vec_deps = new List<PeFactoryObjDeprecated>(depCount);
					if (doLoad)
					{
						PeDBextern.loadDeps(peDatabaseInfo, peDBexternData.vec_deps, depCount, objtype);
					}
				}
				if (synCount != 0)
				{
					peDBexternData.vec_syns = new List<PeFactoryObjSynonym>(synCount);
					if (doLoad)
					{
						PeDBextern.loadSyns(peDatabaseInfo, peDBexternData.vec_syns, synCount, objtype);
					}
				}
			}
		}
		/// <summary>
		/// Scans linearly and returns the first entry for objtype. It returns null when nothing is
		/// cached for that type, or when neither load mode was set and dbReservedObj is null.
		/// </summary>
		private static PeDBextern.PeDBexternData findData(PeDatabaseInfo db, int objtype)
		{
			List<PeDBextern.PeDBexternData> list = (List<PeDBextern.PeDBexternData>)db.dbReservedObj;
			if (list != null)
			{
				for (int i = 0; i < list.Count; i++)
				{
					if (list[i].objtype == objtype)
					{
						return list[i];
					}
				}
			}
			return null;
		}
		private static void Lock(PeDatabaseInfo db)
		{
		}
		/// <summary>
		/// Calls Lock only when DB_MODE_MUTEX is set in the mode, which Open sets in write mode.
		/// The cache paths in Index and Search call Lock directly instead.
		/// </summary>
		private static void checkLock(PeDatabaseInfo db)
		{
			if ((db.dbMode & PeDatabase.DB_MODE_MUTEX) != 0)
			{
				PeDBextern.Lock(db);
			}
		}
		private static void Unlock(PeDatabaseInfo db)
		{
		}
		private static void checkUnlock(PeDatabaseInfo db)
		{
			if ((db.dbMode & PeDatabase.DB_MODE_MUTEX) != 0)
			{
				PeDBextern.Unlock(db);
			}
		}
		/// <summary>
		/// Returns 0 on success. Returns -1 when no routine vector exists for db.dbModule or when
		/// the inner Open fails. The inner handle is stored in dbData before its Open runs.
		/// </summary>
		internal static int Open(PeDatabaseInfo db)
		{
			PeDatabaseRoutineVector peDatabaseRoutineVector = PeDatabaseRoutineVector.getVector(db.dbModule);
			if (peDatabaseRoutineVector == null)
			{
				return -1;
			}
			PeDatabaseInfo peDatabaseInfo = new PeDatabaseInfo(db);
			peDatabaseInfo.dbVector = peDatabaseRoutineVector;
			db.dbData = peDatabaseInfo;
			int rc = peDatabaseInfo.Open();
			if (rc != 0)
			{
				db.dbReservedObj = null;
				return -1;
			}
			// Copies the mode, mask and version numbers from the inner handle, so callers can read
			// them on db.
			db.dbMode = peDatabaseInfo.dbMode;
			db.dbMask = peDatabaseInfo.dbMask;
			db.dbVerMajor = peDatabaseInfo.dbVerMajor;
			db.dbVerMinor = peDatabaseInfo.dbVerMinor;
			db.dbVerRelease = peDatabaseInfo.dbVerRelease;
			// In write mode, clears the mode bits with values 32 and 16 (-33 is ~32, -17 is ~16)
			// and sets DB_MODE_MUTEX, so write calls go through checkLock. This happens before the
			// load check below reads the mode.
			if ((db.dbMode & PeDatabase.DB_MODE_WRITE) != 0)
			{
				db.dbMode &= -33;
				db.dbMode &= -17;
				db.dbMode |= PeDatabase.DB_MODE_MUTEX;
			}
			if ((db.dbMode & PeDatabase.DB_MODE_LOADLAZY) != 0 || (db.dbMode & PeDatabase.DB_MODE_LOADDATA) != 0)
			{
				// LOADDATA fills every list now; LOADLAZY alone creates entries whose lists stay
				// empty.
				bool doLoad = (db.dbMode & PeDatabase.DB_MODE_LOADDATA) != 0;
				List<PeDBextern.PeDBexternData> value = new List<PeDBextern.PeDBexternData>();
				db.dbReservedObj = value;
				// Object types are single bits tested against the mode word. For example, i = 4
				// gives type 16, which loads only if bit 16 is set in dbMode. Bits 0 through 30
				// are tried; bit 31 never is.
				for (int i = 0; i < 31; i++)
				{
					int objtype = 1 << i;
					if ((objtype & db.dbMode) != 0)
					{
						PeDBextern.Load(db, objtype, doLoad);
					}
				}
			}
			return 0;
		}
		/// <summary>
		/// A second call does nothing, since dbData is null by then.
		/// </summary>
		internal static void Close(PeDatabaseInfo db)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			if (peDatabaseInfo != null)
			{
				peDatabaseInfo.Close();
				db.dbData = null;
				db.dbReservedObj = null;
			}
		}
		/// <summary>
		/// Returns the inner handle's mask, or 0 before Open or after Close.
		/// </summary>
		internal static int Mask(PeDatabaseInfo db)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			if (peDatabaseInfo == null)
			{
				return 0;
			}
			return peDatabaseInfo.dbMask;
		}
		/// <summary>
		/// Returns -1 without touching the inner handle when not in write mode or not open.
		/// Otherwise it returns the inner result and refreshes dbMask only when that result is 0.
		/// Cached counts and lists stay as they were at Open.
		/// </summary>
		internal static int Create(PeDatabaseInfo db, int objtype, int rectype)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			if ((db.dbMode & PeDatabase.DB_MODE_WRITE) == 0 || peDatabaseInfo == null)
			{
				return -1;
			}
			PeDBextern.checkLock(db);
			int rc = peDatabaseInfo.Create(objtype, rectype);
			if (rc == 0)
			{
				db.dbMask = peDatabaseInfo.dbMask;
			}
			PeDBextern.checkUnlock(db);
			return rc;
		}
		/// <summary>
		/// Uses the same write-mode guard, locking and mask refresh as Create.
		/// </summary>
		internal static int Delete(PeDatabaseInfo db, int objtype, int rectype)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			if ((db.dbMode & PeDatabase.DB_MODE_WRITE) == 0 || peDatabaseInfo == null)
			{
				return -1;
			}
			PeDBextern.checkLock(db);
			int rc = peDatabaseInfo.Delete(objtype, rectype);
			if (rc == 0)
			{
				db.dbMask = peDatabaseInfo.dbMask;
			}
			PeDBextern.checkUnlock(db);
			return rc;
		}
		/// <summary>
		/// Uses the same write-mode guard, locking and mask refresh as Create.
		/// </summary>
		internal static int Flush(PeDatabaseInfo db, int objtype, int rectype)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			if ((db.dbMode & PeDatabase.DB_MODE_WRITE) == 0 || peDatabaseInfo == null)
			{
				return -1;
			}
			PeDBextern.checkLock(db);
			int rc = peDatabaseInfo.Flush(objtype, rectype);
			if (rc == 0)
			{
				db.dbMask = peDatabaseInfo.dbMask;
			}
			PeDBextern.checkUnlock(db);
			return rc;
		}
		/// <summary>
		/// Uses the same guard and mask refresh as Create and passes obj unchanged to the inner
		/// handle.
		/// </summary>
		internal static int Addrec(PeDatabaseInfo db, int objtype, int rectype, PeFactoryObj obj)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			if ((db.dbMode & PeDatabase.DB_MODE_WRITE) == 0 || peDatabaseInfo == null)
			{
				return -1;
			}
			PeDBextern.checkLock(db);
			int rc = peDatabaseInfo.Addrec(objtype, rectype, obj);
			if (rc == 0)
			{
				db.dbMask = peDatabaseInfo.dbMask;
			}
			PeDBextern.checkUnlock(db);
			return rc;
		}
		/// <summary>
		/// Uses the same guard and mask refresh as Create and passes obj unchanged to the inner
		/// handle.
		/// </summary>
		internal static int Updrec(PeDatabaseInfo db, int objtype, int rectype, PeFactoryObj obj)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			if ((db.dbMode & PeDatabase.DB_MODE_WRITE) == 0 || peDatabaseInfo == null)
			{
				return -1;
			}
			PeDBextern.checkLock(db);
			int rc = peDatabaseInfo.Updrec(objtype, rectype, obj);
			if (rc == 0)
			{
				db.dbMask = peDatabaseInfo.dbMask;
			}
			PeDBextern.checkUnlock(db);
			return rc;
		}
		/// <summary>
		/// Uses the same guard and mask refresh as Create, deleting by key through the inner
		/// handle.
		/// </summary>
		internal static int Delrec(PeDatabaseInfo db, int objtype, int rectype, PeDatabaseKey key)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			if ((db.dbMode & PeDatabase.DB_MODE_WRITE) == 0 || peDatabaseInfo == null)
			{
				return -1;
			}
			PeDBextern.checkLock(db);
			int rc = peDatabaseInfo.Delrec(objtype, rectype, key);
			if (rc == 0)
			{
				db.dbMask = peDatabaseInfo.dbMask;
			}
			PeDBextern.checkUnlock(db);
			return rc;
		}
		/// <summary>
		/// For a cached type, returns the count recorded at Open for the four known record kinds.
		/// Other rectype values and uncached types fall through to the inner Count. Returns 0 when
		/// the handle is not open.
		/// </summary>
		internal static int Count(PeDatabaseInfo db, int objtype, int rectype)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			PeDBextern.PeDBexternData peDBexternData = PeDBextern.findData(db, objtype);
			if (peDatabaseInfo == null)
			{
				return 0;
			}
			if (peDBexternData != null)
			{
				switch (rectype)
				{
				case PeDatabase.DB_REC_OBJ:
					return peDBexternData.num_data;
				case PeDatabase.DB_REC_CHG:
					return peDBexternData.num_chgs;
				case PeDatabase.DB_REC_DEP:
					return peDBexternData.num_deps;
				case PeDatabase.DB_REC_SYN:
					return peDBexternData.num_syns;
				}
			}
			PeDBextern.checkLock(db);
			int result = peDatabaseInfo.Count(objtype, rectype);
			PeDBextern.checkUnlock(db);
			return result;
		}
		/// <summary>
		/// For a cached type, returns the item at index in sorted order, not inner record order. If
		/// the list size differs from the stored count, the whole list is cleared and reloaded
		/// first, and this includes lists partly filled by lazy Search. Example: lazy mode with
		/// num_data 5 and an empty list loads all five; a later index of 7 returns null. Uncached
		/// types use the inner Index.
		/// </summary>
		internal static PeFactoryObj Index(PeDatabaseInfo db, int objtype, int rectype, int index)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			PeDBextern.PeDBexternData peDBexternData = PeDBextern.findData(db, objtype);
			PeFactoryObj peFactoryObj = null;
			if (peDatabaseInfo == null)
			{
				return null;
			}
			if (peDBexternData != null)
			{
				PeDBextern.Lock(db);
				switch (rectype)
				{
				case PeDatabase.DB_REC_OBJ:
					if (peDBexternData.num_data != peDBexternData.vec_data.Count)
					{
						peDBexternData.vec_data.Clear();
						PeDBextern.loadData(peDatabaseInfo, peDBexternData.vec_data, peDBexternData.num_data, objtype);
					}
					// The bound check also uses the list size, since the list can be shorter when
					// Index returned null entries.
					if (index >= 0 && index < peDBexternData.num_data && index < peDBexternData.vec_data.Count)
					{
						peFactoryObj = peDBexternData.vec_data[index];
					}
					break;
				case PeDatabase.DB_REC_CHG:
					if (peDBexternData.num_chgs != peDBexternData.vec_chgs.Count)
					{
						peDBexternData.vec_chgs.Clear();
						PeDBextern.loadChgs(peDatabaseInfo, peDBexternData.vec_chgs, peDBexternData.num_chgs, objtype);
					}
					if (index >= 0 && index < peDBexternData.num_chgs && index < peDBexternData.vec_chgs.Count)
					{
						peFactoryObj = peDBexternData.vec_chgs[index];
					}
					break;
				case PeDatabase.DB_REC_DEP:
					if (peDBexternData.num_deps != peDBexternData.vec_deps.Count)
					{
						peDBexternData.vec_deps.Clear();
						PeDBextern.loadDeps(peDatabaseInfo, peDBexternData.vec_deps, peDBexternData.num_deps, objtype);
					}
					if (index >= 0 && index < peDBexternData.num_deps && index < peDBexternData.vec_deps.Count)
					{
						peFactoryObj = peDBexternData.vec_deps[index];
					}
					break;
				case PeDatabase.DB_REC_SYN:
					if (peDBexternData.num_syns != peDBexternData.vec_syns.Count)
					{
						peDBexternData.vec_syns.Clear();
						PeDBextern.loadSyns(peDatabaseInfo, peDBexternData.vec_syns, peDBexternData.num_syns, objtype);
					}
					if (index >= 0 && index < peDBexternData.num_syns && index < peDBexternData.vec_syns.Count)
					{
						peFactoryObj = peDBexternData.vec_syns[index];
					}
					break;
				}
				PeDBextern.Unlock(db);
			}
			else
			{
				PeDBextern.checkLock(db);
				peFactoryObj = peDatabaseInfo.Index(objtype, rectype, index);
				PeDBextern.checkUnlock(db);
			}
			return peFactoryObj;
		}
		/// <summary>
		/// Checks the cache first and returns a hit at once. On a miss it returns null when the
		/// list holds as many items as the stored count. Otherwise, and for uncached types, the
		/// inner Search runs, and in lazy mode a hit is then added and the list resorted. Example:
		/// num_syns 3, one synonym cached, miss leads to the inner search.
		/// </summary>
		internal static PeFactoryObj Search(PeDatabaseInfo db, int objtype, int rectype, PeDatabaseKey key, int keytype)
		{
			PeDatabaseInfo peDatabaseInfo = (PeDatabaseInfo)db.dbData;
			PeDBextern.PeDBexternData peDBexternData = PeDBextern.findData(db, objtype);
			PeFactoryObj peFactoryObj = null;
			if (peDatabaseInfo == null)
			{
				return null;
			}
			if (peDBexternData != null)
			{
				int recordCount = 0;
				int cachedCount = 0;
				int position = -1;
				PeDBextern.Lock(db);
				switch (rectype)
				{
				case PeDatabase.DB_REC_OBJ:
					recordCount = peDBexternData.num_data;
					// A null list means the count was zero, so both counts are 0 and a miss
					// returns null below.
					cachedCount = (peDBexternData.vec_data == null) ? 0 : peDBexternData.vec_data.Count;
					if (cachedCount > 0)
					{
						switch (keytype)
						{
						case PeDatabase.DB_KEY_CODE:
						{
							PeDatabaseKeyCode peDatabaseKeyCode = (PeDatabaseKeyCode)key;
							// The probe carries only the key code. BinarySearch returns a negative
							// value on a miss, which leaves position below zero.
							PeFactoryObj probe = new PeFactoryObj(objtype);
							probe.mHdr.setCode(peDatabaseKeyCode.code, null, null);
							position = peDBexternData.vec_data.BinarySearch(probe, new PeDBextern.PeDBexternCompareCode());
							break;
						}
						case PeDatabase.DB_KEY_NAME:
						{
							PeDatabaseKeyName peDatabaseKeyName = (PeDatabaseKeyName)key;
							PeFactoryObj probe = new PeFactoryObj(objtype);
							probe.mHdr.setName(peDatabaseKeyName.name);
							PeDBextern.PeDBexternCompareName compareName = new PeDBextern.PeDBexternCompareName();
							position = peDBexternData.vec_data.FindIndex(o => compareName.Compare(o, probe) == 0);
							break;
						}
						case PeDatabase.DB_KEY_TYPECODE:
						{
							// This search only works when the list was sorted by type then code,
							// as loadData does for PE_TYPE_METADATA.
							PeDatabaseKeyTypeCode peDatabaseKeyTypeCode = (PeDatabaseKeyTypeCode)key;
							PeFactoryObjMetadata peFactoryObjMetadata = new PeFactoryObjMetadata();
							peFactoryObjMetadata.mHdr.setCode(peDatabaseKeyTypeCode.code, null, null);
							peFactoryObjMetadata.mType = peDatabaseKeyTypeCode.type;
							position = peDBexternData.vec_data.BinarySearch(peFactoryObjMetadata, new PeDBextern.PeDBexternCompareTypeCode());
							break;
						}
						}
						if (position >= 0)
						{
							peFactoryObj = peDBexternData.vec_data[position];
						}
					}
					break;
				case PeDatabase.DB_REC_CHG:
				{
					recordCount = peDBexternData.num_chgs;
					cachedCount = (peDBexternData.vec_chgs == null) ? 0 : peDBexternData.vec_chgs.Count;
					if (cachedCount > 0)
					{
						PeDatabaseKeyCode peDatabaseKeyCode = (PeDatabaseKeyCode)key;
						// The scan is linear because the list is sorted by old_code only. A key
						// equal to either the old or the new code matches, and the first match in
						// old_code order wins.
						for (int i = 0; i < cachedCount; i++)
						{
							if (peDBexternData.vec_chgs[i].old_code == peDatabaseKeyCode.code || peDBexternData.vec_chgs[i].new_code == peDatabaseKeyCode.code)
							{
								position = i;
								break;
							}
						}
						if (position >= 0)
						{
							peFactoryObj = peDBexternData.vec_chgs[position];
						}
					}
					break;
				}
				case PeDatabase.DB_REC_DEP:
				{
					recordCount = peDBexternData.num_deps;
					cachedCount = (peDBexternData.vec_deps == null) ? 0 : peDBexternData.vec_deps.Count;
					if (cachedCount > 0)
					{
						PeDatabaseKeyCode peDatabaseKeyCode = (PeDatabaseKeyCode)key;
						// The comparer reads only code, so the probe's other arguments do not
						// affect the result.
						PeFactoryObjDeprecated peFactoryObjDeprecated = new PeFactoryObjDeprecated(objtype, peDatabaseKeyCode.code, 0);
						position = peDBexternData.vec_deps.BinarySearch(peFactoryObjDeprecated, new PeDBextern.PeDBexternCompareDeprecated());
						if (position >= 0)
						{
							peFactoryObj = peDBexternData.vec_deps[position];
						}
					}
					break;
				}
				case PeDatabase.DB_REC_SYN:
				{
					recordCount = peDBexternData.num_syns;
					cachedCount = (peDBexternData.vec_syns == null) ? 0 : peDBexternData.vec_syns.Count;
					if (cachedCount > 0)
					{
						PeDatabaseKeyName peDatabaseKeyName = (PeDatabaseKeyName)key;
						// The comparer reads only syn_name, so the probe's other arguments do not
						// affect the result.
						PeFactoryObjSynonym peFactoryObjSynonym = new PeFactoryObjSynonym(objtype, peDatabaseKeyName.name, null, null, false);
						position = peDBexternData.vec_syns.BinarySearch(peFactoryObjSynonym, new PeDBextern.PeDBexternCompareSynonym());
						if (position >= 0)
						{
							peFactoryObj = peDBexternData.vec_syns[position];
						}
					}
					break;
				}
				}
				PeDBextern.Unlock(db);
				if (peFactoryObj != null)
				{
					return peFactoryObj;
				}
				// Every record of this kind is already in the list, so a miss is final. Example:
				// with recordCount 4 and cachedCount 4, this returns null without calling the
				// inner handle.
				if (cachedCount == recordCount)
				{
					return null;
				}
			}
			PeDBextern.checkLock(db);
			peFactoryObj = peDatabaseInfo.Search(objtype, rectype, key, keytype);
			PeDBextern.checkUnlock(db);
			// Only lazy mode adds inner hits, and only for types that have a cache entry to hold
			// them.
			if (peFactoryObj != null && peDBexternData != null && (db.dbMode & PeDatabase.DB_MODE_LOADLAZY) != 0)
			{
				PeDBextern.Lock(db);
				switch (rectype)
				{
				case PeDatabase.DB_REC_OBJ:
					peDBexternData.vec_data.Add(peFactoryObj);
					// The resort comparer follows the key type of this search, not the object
					// type.
					if (keytype == PeDatabase.DB_KEY_TYPECODE)
					{
						peDBexternData.vec_data.Sort(new PeDBextern.PeDBexternCompareTypeCode());
					}
					else
					{
						peDBexternData.vec_data.Sort(new PeDBextern.PeDBexternCompareCode());
					}
					break;
				case PeDatabase.DB_REC_CHG:
					peDBexternData.vec_chgs.Add((PeFactoryObjCodechange)peFactoryObj);
					peDBexternData.vec_chgs.Sort(new PeDBextern.PeDBexternCompareCodechange());
					break;
				case PeDatabase.DB_REC_DEP:
					peDBexternData.vec_deps.Add((PeFactoryObjDeprecated)peFactoryObj);
					peDBexternData.vec_deps.Sort(new PeDBextern.PeDBexternCompareDeprecated());
					break;
				case PeDatabase.DB_REC_SYN:
					peDBexternData.vec_syns.Add((PeFactoryObjSynonym)peFactoryObj);
					peDBexternData.vec_syns.Sort(new PeDBextern.PeDBexternCompareSynonym());
					break;
				}
				PeDBextern.Unlock(db);
			}
			return peFactoryObj;
		}
	}
}
