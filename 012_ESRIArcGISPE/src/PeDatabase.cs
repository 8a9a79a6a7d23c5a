/*
 * Keeps a static registry of loaded databases, each held as a PeDatabaseInfo record and given an
 * increasing integer id when it loads. init builds the registry once from a ';'-separated
 * definition string, taken from the argument or else the PEDATABASE environment variable, and
 * opens the builtin database first. Most public methods call init lazily, find a record by id
 * through findDB and forward to that record's own method. Search walks the records in load order
 * and applies the enabled, mask, language and restrict rules along the way. The language list is
 * read from PELANG once, unless setLanguages ran first.
 */
using ESRI.ArcGIS.PE.DB.Builtin;
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.PE
{
	public class PeDatabase
	{
		public const int DB_MODE_READ = 0;

		public const int DB_MODE_WRITE = 1;

		/// <summary>
		/// Equal to the write bit, so (mode &amp; DB_MODE_RWMASK) tells read-only mode (0) from
		/// write mode (1).
		/// </summary>
		public const int DB_MODE_RWMASK = 1;

		public const int DB_MODE_MUTEX = 2;

		public const int DB_MODE_NONAME = 4;

		public const int DB_MODE_READONLY = 8;

		public const int DB_MODE_LOADDATA = 16;

		public const int DB_MODE_LOADLAZY = 32;

		public const int DB_MODE_RESTRICT = 64;

		public const int DB_MODE_USERONLY = 128;

		public const int DB_MODE_NOUNLOAD = 256;

		/// <summary>
		/// 496 is 16+32+64+128+256, the bits from LOADDATA through NOUNLOAD; getInfo reports only
		/// these bits of a database's mode.
		/// </summary>
		public const int DB_MODE_USERMASK = 496;

		public const int DB_REC_OBJ = 1;

		public const int DB_REC_CHG = 2;

		public const int DB_REC_DEP = 3;

		public const int DB_REC_SYN = 4;

		public const int DB_KEY_CODE = 1;

		public const int DB_KEY_NAME = 2;

		public const int DB_KEY_TYPECODE = 3;

		public const int DB_KEY_SYNONYM_S = 4;

		public const int DB_KEY_SYNONYM_A = 5;

		public const int DB_KEY_CODE_OLD = 6;

		public const int DB_KEY_CODE_NEW = 7;

		public const int DB_KEY_CATEGORY = 8;

		public const string DB_OPTION_LOADDATA = "loaddata";

		public const string DB_OPTION_LOADLAZY = "loadlazy";

		public const string DB_OPTION_RESTRICT = "restrict";

		public const string DB_OPTION_USERONLY = "useronly";

		public const string DB_OPTION_NOUNLOAD = "nounload";

		public const string DB_OPTION_LANGUAGE = "language=";

		public const string DB_OPTION_TABLES = "tables=";

		public const string DB_OPTION_USEROPTS = "useropts=";

		public const string DB_OPTION_STATUS = "status=";

		public const string DB_OPTION_AUTHNAME = "authname=";

		public const string DB_OPTION_AUTHVER = "authver=";

		public const string DB_OPTION_AUTHCR = "*";

		public const string DB_TYPE_BUILTIN = "pe_db_builtin";

		public const string DB_TYPE_OBJEDIT = "pe_db_objedit";

		public const string DB_TYPE_WKT = "pe_db_wkt";

		/// <summary>
		/// In a definition string, an entry equal to this closes every database opened so far; as
		/// the first entry it also keeps the builtin database from opening.
		/// </summary>
		public const string DB_TYPE_CLEAR = "-";

		public const string DB_DEF_ENV_VAR = "PEDATABASE";

		public const string DB_LANG_ENV_VAR = "PELANG";

		/// <summary>
		/// Null rather than empty when no database is loaded, because Unload sets it to null after
		/// removing the last record; readers test for null before using Count.
		/// </summary>
		private static List<PeDatabaseInfo> dbList;

		private static bool dbInit;

		/// <summary>
		/// Last id handed out, so ids start at 1 and are not reused until uninit resets this to 0;
		/// id 0 can then mean "all databases" in Close, Mask and Count.
		/// </summary>
		public static int dbCurID;

		private static string[] dbLangs;

		private static string dbLangDef;

		/// <summary>
		/// Once true, setupLangs no longer reads PELANG, so an earlier setLanguages call takes
		/// precedence.
		/// </summary>
		public static bool dbLangInit;

		/// <summary>
		/// Linear scan by id; an id of 0, a negative id or an unknown id gives null.
		/// </summary>
		private static PeDatabaseInfo findDB(int id)
		{
			if (PeDatabase.dbList == null)
			{
				return null;
			}
			for (int i = 0; i < PeDatabase.dbList.Count; i++)
			{
				if (PeDatabase.dbList[i].dbID == id)
				{
					return PeDatabase.dbList[i];
				}
			}
			return null;
		}

		private static void setupLangs()
		{
			if (!PeDatabase.dbLangInit)
			{
				string a = PeEnvironment.getenv("PELANG");
				PeDatabase.setLanguages(a);
			}
		}

		/// <summary>
		/// Returns 0 if the record fails to load or open, and in that case nothing is added to the
		/// list. Otherwise the record is appended and gets the next id.
		/// </summary>
		private static int Load(PeDatabaseInfo db)
		{
			if (db.Load() != 0)
			{
				return 0;
			}
			if (db.Open() != 0)
			{
				return 0;
			}
			PeDatabaseInfo peDatabaseInfo = db;
			if (PeDatabase.dbList == null)
			{
				PeDatabase.dbList = new List<PeDatabaseInfo>();
			}
			PeDatabase.dbList.Add(peDatabaseInfo);
			PeDatabase.dbCurID++;
			peDatabaseInfo.dbID = PeDatabase.dbCurID;
			// A writable database gets MUTEX set and both lazy and eager loading cleared (-33 is
			// ~32, -17 is ~16); e.g. mode 49 (1|16|32) becomes 51, then 19, then 3.
			if ((peDatabaseInfo.dbMode & PeDatabase.DB_MODE_WRITE) != 0)
			{
				peDatabaseInfo.dbMode |= PeDatabase.DB_MODE_MUTEX;
				peDatabaseInfo.dbMode &= -33;
				peDatabaseInfo.dbMode &= -17;
			}
			return peDatabaseInfo.dbID;
		}

		/// <summary>
		/// Closes the record, then rebuilds the list without any entry that has the same id. An
		/// empty result becomes null, which is what ends the loop in Close(0).
		/// </summary>
		private static void Unload(PeDatabaseInfo db)
		{
			db.Close();
			List<PeDatabaseInfo> list = new List<PeDatabaseInfo>();
			PeDatabase.dbList.ForEach(delegate(PeDatabaseInfo d)
			{
				if (d.dbID != db.dbID)
				{
					list.Add(d);
				}
			}
			);
			if (list.Count == 0)
			{
				list = null;
			}
			PeDatabase.dbList = list;
		}

		private static readonly object dbInitLock = new object();

		public static void init(string defs, int mask)
		{
			// Another thread waits here until the first init has opened the databases.
			lock (PeDatabase.dbInitLock)
			{
				PeDatabase.initLocked(defs, mask);
			}
		}

		/// <summary>
		/// dbInit is set before anything opens, so later calls return at once even if every open
		/// below fails. For example, "a;-;b" opens builtin and a, then closes both and opens b;
		/// "-;x" skips builtin and opens only x.
		/// </summary>
		private static void initLocked(string defs, int mask)
		{
			if (PeDatabase.dbInit)
			{
				return;
			}
			PeDatabase.dbInit = true;
			PeDatabase.setupLangs();
			if (defs == null)
			{
				defs = PeEnvironment.getenv("PEDATABASE");
			}
			string[] array = null;
			if (defs != null)
			{
				array = PeString.parseLine(defs, ";");
			}
			if (array == null || !array[0].Equals("-"))
			{
				PeDatabaseDef peDatabaseDef = PeDatabaseDef.parseDefstring("pe_db_builtin", mask, 0);
				if (peDatabaseDef != null)
				{
					PeDatabase.Open(peDatabaseDef);
				}
			}
			if (array != null)
			{
				for (int i = 0; i < array.Length; i++)
				{
					if (array[i].Equals("-"))
					{
						PeDatabase.Close(0);
					}
					else
					{
						PeDatabaseDef peDatabaseDef = PeDatabaseDef.parseDefstring(array[i], mask, 0);
						if (peDatabaseDef != null)
						{
							PeDatabase.Open(peDatabaseDef);
						}
					}
				}
			}
		}

		/// <summary>
		/// Resetting the counter makes ids start at 1 again. Clearing the language state makes the
		/// next init read PELANG again.
		/// </summary>
		public static void uninit()
		{
			PeDatabase.Close(0);
			PeDatabase.dbInit = false;
			PeDatabase.dbCurID = 0;
			PeDatabase.dbLangs = null;
			PeDatabase.dbLangDef = null;
			PeDatabase.dbLangInit = false;
		}

		public static bool isInit()
		{
			return PeDatabase.dbInit;
		}

		/// <summary>
		/// Passing null empties the list but still marks languages as set, so PELANG is not
		/// consulted afterwards.
		/// </summary>
		public static void setLanguages(string langs)
		{
			PeDatabase.dbLangInit = true;
			PeDatabase.dbLangDef = langs;
			PeDatabase.dbLangs = null;
			if (langs != null)
			{
				PeDatabase.dbLangs = PeString.parseLine(langs, ",");
			}
		}

		public static string getLanguages()
		{
			return PeDatabase.dbLangDef;
		}

		public static int numLoaded()
		{
			PeDatabase.init(null, 0);
			if (PeDatabase.dbList == null)
			{
				return 0;
			}
			return PeDatabase.dbList.Count;
		}

		/// <summary>
		/// Counts from the end of the list, so n = 0 gives the most recently loaded database; with
		/// ids 1,2,3 loaded, n = 0 reads index 2 and returns 3. If n is past the end, the result is
		/// 0.
		/// </summary>
		public static int nthID(int n)
		{
			PeDatabase.init(null, 0);
			if (PeDatabase.dbList == null || n >= PeDatabase.dbList.Count)
			{
				return 0;
			}
			return PeDatabase.dbList[PeDatabase.dbList.Count - n - 1].dbID;
		}

		public static PeDatabaseDef getInfo(int id)
		{
			PeDatabase.init(null, 0);
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return null;
			}
			// Masking with USERMASK drops the READ/WRITE, MUTEX, NONAME and READONLY bits, leaving
			// only the user-settable options.
			return new PeDatabaseDef(peDatabaseInfo.dbModule, peDatabaseInfo.dbName, peDatabaseInfo.dbUopt, peDatabaseInfo.dbLang, peDatabaseInfo.dbMask, peDatabaseInfo.dbMode & PeDatabase.DB_MODE_USERMASK, peDatabaseInfo.dbStatus, peDatabaseInfo.dbAuthName, peDatabaseInfo.dbAuthVersion);
		}

		public static int getMode(int id)
		{
			PeDatabase.init(null, 0);
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return 0;
			}
			return peDatabaseInfo.dbMode;
		}

		public static void setEnabled(int id, bool enabled)
		{
			PeDatabase.init(null, 0);
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo != null)
			{
				peDatabaseInfo.dbEnabled = enabled;
			}
		}

		public static bool getEnabled(int id)
		{
			PeDatabase.init(null, 0);
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			return peDatabaseInfo != null && peDatabaseInfo.dbEnabled;
		}

		/// <summary>
		/// Returns the id of an already loaded database with the same module and language whose
		/// name matches, or any name if that database has NONAME mode. Opening does not go through
		/// init but sets dbInit itself. If Open runs first, a later lazy init returns immediately
		/// and opens neither builtin nor the PEDATABASE entries. A failed load returns 0.
		/// </summary>
		public static int Open(PeDatabaseDef def)
		{
			if (PeDatabase.dbList != null)
			{
				for (int i = 0; i < PeDatabase.dbList.Count; i++)
				{
					PeDatabaseInfo peDatabaseInfo = PeDatabase.dbList[i];
					if (peDatabaseInfo.dbModule.Equals(def.dbModule) && (peDatabaseInfo.dbName.Equals(def.dbName) || (peDatabaseInfo.dbMode & PeDatabase.DB_MODE_NONAME) != 0) && peDatabaseInfo.dbLang.Equals(def.dbLang))
					{
						return peDatabaseInfo.dbID;
					}
				}
			}
			PeDatabaseInfo opened = new PeDatabaseInfo(def);
			if (opened == null)
			{
				return -1;
			}
			PeDatabase.dbInit = true;
			PeDatabase.setupLangs();
			return PeDatabase.Load(opened);
		}

		/// <summary>
		/// A positive id closes that one database, and an unknown id is ignored. Zero or a negative
		/// id unloads the first record repeatedly until the list becomes null.
		/// </summary>
		public static void Close(int id)
		{
			if (id > 0)
			{
				PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
				if (peDatabaseInfo != null)
				{
					PeDatabase.Unload(peDatabaseInfo);
				}
			}
			else
			{
				while (PeDatabase.dbList != null)
				{
					PeDatabase.Unload(PeDatabase.dbList[0]);
				}
			}
		}

		/// <summary>
		/// For id &lt;= 0, ORs the masks of every loaded database, including disabled ones.
		/// </summary>
		public static int Mask(int id)
		{
			int mask = 0;
			PeDatabase.init(null, 0);
			if (id > 0)
			{
				PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
				if (peDatabaseInfo != null)
				{
					mask = peDatabaseInfo.Mask();
				}
			}
			else if (PeDatabase.dbList != null)
			{
				for (int i = 0; i < PeDatabase.dbList.Count; i++)
				{
					PeDatabaseInfo peDatabaseInfo = PeDatabase.dbList[i];
					mask |= peDatabaseInfo.Mask();
				}
			}
			return mask;
		}

		/// <summary>
		/// Create, Delete and Flush return -1 for an unknown id and otherwise return whatever the
		/// record returns.
		/// </summary>
		public static int Create(int id, int objtype, int rectype)
		{
			PeDatabase.init(null, 0);
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return -1;
			}
			return peDatabaseInfo.Create(objtype, rectype);
		}

		public static int Delete(int id, int objtype, int rectype)
		{
			PeDatabase.init(null, 0);
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return -1;
			}
			return peDatabaseInfo.Delete(objtype, rectype);
		}

		public static int Flush(int id, int objtype, int rectype)
		{
			PeDatabase.init(null, 0);
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return -1;
			}
			return peDatabaseInfo.Flush(objtype, rectype);
		}

		/// <summary>
		/// Addrec, Updrec and Delrec also return -1 for a null object or key, checked before the id
		/// lookup.
		/// </summary>
		public static int Addrec(int id, int objtype, int rectype, PeFactoryObj obj)
		{
			PeDatabase.init(null, 0);
			if (obj == null)
			{
				return -1;
			}
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return -1;
			}
			return peDatabaseInfo.Addrec(objtype, rectype, obj);
		}

		public static int Updrec(int id, int objtype, int rectype, PeFactoryObj obj)
		{
			PeDatabase.init(null, 0);
			if (obj == null)
			{
				return -1;
			}
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return -1;
			}
			return peDatabaseInfo.Updrec(objtype, rectype, obj);
		}

		public static int Delrec(int id, int objtype, int rectype, PeDatabaseKey key)
		{
			PeDatabase.init(null, 0);
			if (key == null)
			{
				return -1;
			}
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return -1;
			}
			return peDatabaseInfo.Delrec(objtype, rectype, key);
		}

		/// <summary>
		/// A positive id counts in that database with no filters. Otherwise only enabled databases
		/// whose mask shares a bit with objtype are summed, and a null lang matches every language.
		/// </summary>
		public static int Count(int id, string lang, int objtype, int rectype)
		{
			PeDatabase.init(null, 0);
			int count = 0;
			if (id > 0)
			{
				PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
				if (peDatabaseInfo != null)
				{
					count = peDatabaseInfo.Count(objtype, rectype);
				}
			}
			else if (PeDatabase.dbList != null)
			{
				for (int i = 0; i < PeDatabase.dbList.Count; i++)
				{
					PeDatabaseInfo peDatabaseInfo = PeDatabase.dbList[i];
					if (peDatabaseInfo.dbEnabled && (peDatabaseInfo.dbMask & objtype) != 0 && (lang == null || PeString.equals(lang, peDatabaseInfo.dbLang)))
					{
						count += peDatabaseInfo.Count(objtype, rectype);
					}
				}
			}
			return count;
		}

		public static PeFactoryObj Index(int id, int objtype, int rectype, int index)
		{
			PeDatabase.init(null, 0);
			PeDatabaseInfo peDatabaseInfo = PeDatabase.findDB(id);
			if (peDatabaseInfo == null)
			{
				return null;
			}
			// If objtype shares no bit with the database mask, the result is null without asking
			// the record.
			if ((objtype & peDatabaseInfo.dbMask) == 0)
			{
				return null;
			}
			PeFactoryObj peFactoryObj = peDatabaseInfo.Index(objtype, rectype, index);
			// A status of 0 on the returned object is replaced by the database's default status.
			if (peFactoryObj != null && peFactoryObj.mHdr.getStatus() == 0)
			{
				peFactoryObj.mHdr.setStatus(peDatabaseInfo.dbStatus);
			}
			return peFactoryObj;
		}

		/// <summary>
		/// Returns the first match in load order, or null.
		/// </summary>
		public static PeFactoryObj Search(int id, string lang, int objtype, int rectype, PeDatabaseKey key, int keytype)
		{
			PeDatabase.init(null, 0);
			if (key == null)
			{
				return null;
			}
			if (PeDatabase.dbList == null)
			{
				return null;
			}
			for (int i = 0; i < PeDatabase.dbList.Count; i++)
			{
				PeDatabaseInfo peDatabaseInfo = PeDatabase.dbList[i];
				bool eligible = true;
				if (!peDatabaseInfo.dbEnabled || (peDatabaseInfo.dbMask & objtype) == 0 || (id > 0 && id != peDatabaseInfo.dbID))
				{
					eligible = false;
				}
				// The language filter applies only when id is 0; a positive id selects by id
				// alone.
				if (eligible && id == 0 && lang != null && !PeString.equals(lang, peDatabaseInfo.dbLang))
				{
					eligible = false;
				}
				if (eligible)
				{
					PeFactoryObj peFactoryObj = peDatabaseInfo.Search(objtype, rectype, key, keytype);
					if (peFactoryObj != null)
					{
						// Stamps the result with the id of the database that answered, which may
						// be any one of several when searching all databases.
						peFactoryObj.mHdr.setID(peDatabaseInfo.dbID);
						// For object records, the database is asked for a deprecation record under
						// the object's code. A type-code key supplies the type for that lookup
						// instead of objtype. A deprecation status overrides the object's status;
						// otherwise a zero status gets the database default.
						if (rectype == PeDatabase.DB_REC_OBJ)
						{
							int type = objtype;
							if (keytype == PeDatabase.DB_KEY_TYPECODE)
							{
								type = (key as PeDatabaseKeyTypeCode).type;
							}
							PeDatabaseKeyCode codeKey = new PeDatabaseKeyCode(peFactoryObj.mHdr.getCode());
							PeFactoryObj deprecation = peDatabaseInfo.Search(type, PeDatabase.DB_REC_DEP, codeKey, PeDatabase.DB_KEY_CODE);
							if (deprecation != null)
							{
								peFactoryObj.mHdr.setStatus((deprecation as PeFactoryObjDeprecated).status);
							}
							else if (peFactoryObj.mHdr.getStatus() == 0)
							{
								peFactoryObj.mHdr.setStatus(peDatabaseInfo.dbStatus);
							}
						}
						return peFactoryObj;
					}
					// A miss in a restricted database ends the search, so databases later in the
					// list are not consulted.
					if ((peDatabaseInfo.dbMode & PeDatabase.DB_MODE_RESTRICT) != 0)
					{
						return null;
					}
				}
				// With a specific id, the loop stops once that database has been reached.
				if (id == peDatabaseInfo.dbID)
				{
					break;
				}
			}
			return null;
		}

		/// <summary>
		/// Does not call init. Both ids must name loaded databases, otherwise the result is -1; the
		/// copying itself is done by PeDatabaseObj.copy.
		/// </summary>
		public static int copyObj(int dbinp, int dbout, int objtype, int code, bool recurse)
		{
			PeDatabaseInfo inputDb = PeDatabase.findDB(dbinp);
			PeDatabaseInfo outputDb = PeDatabase.findDB(dbout);
			if (inputDb == null || outputDb == null)
			{
				return -1;
			}
			return PeDatabaseObj.copy(inputDb, outputDb, objtype, code, recurse);
		}
	}
}
