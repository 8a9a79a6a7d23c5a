/*
 * Describes one configured database and forwards each database operation to a routine vector found
 * by module name. A caller builds it from a PeDatabaseDef or copies another instance, calls Load
 * to fetch the vector, then Open; after that each operation passes this object and its arguments
 * to the matching routine, which can keep its own state in dbData. With no vector loaded, Mask and
 * Count return 0, Index and Search null, and the rest -1.
 */
namespace ESRI.ArcGIS.PE{

	public class PeDatabaseInfo {
		public PeDatabaseRoutineVector dbVector;
		public object dbData;

		public string dbModule;
		public string dbName;
		public string dbLang;
		public string dbUopt;

		public int dbID;
		public bool dbEnabled;

		public int dbMask;
		public int dbMode;
		public int dbStatus;
		public string dbAuthName;
		public string dbAuthVersion;
		public int dbReservedInt;
		public object dbReservedObj;

		public int dbVerMajor;
		public int dbVerMinor;
		public int dbVerRelease;

////////////////////////////////////////////////////////////////////////////
		public PeDatabaseInfo(
			PeDatabaseInfo db
		) {
			// Copies configuration only: the vector and private data are not shared, the ID
			// restarts at 0 and the copy is enabled, so it must be loaded and opened on its own.
			dbVector=null;
			dbData=null;

			dbModule=db.dbModule;
			dbName=db.dbName;
			dbLang=db.dbLang;
			dbUopt=db.dbUopt;

			dbID=0;
			dbEnabled=true;

			dbMask=db.dbMask;
			dbMode=db.dbMode;
			dbStatus=db.dbStatus;
			dbAuthName=db.dbAuthName;
			dbAuthVersion=db.dbAuthVersion;
			dbReservedInt=db.dbReservedInt;
			dbReservedObj=db.dbReservedObj;

			dbVerMajor=db.dbVerMajor;
			dbVerMinor=db.dbVerMinor;
			dbVerRelease=db.dbVerRelease;
		}

////////////////////////////////////////////////////////////////////////////
		public PeDatabaseInfo(
			PeDatabaseDef def
		) {
			// A definition carries no reserved values, so they start empty; the version fields
			// take the library's own version constants, not values from def.
			dbVector=null;
			dbData=null;

			dbModule=def.dbModule;
			dbName=def.dbName;
			dbLang=def.dbLang;
			dbUopt=def.dbUopt;

			dbID=0;
			dbEnabled=true;

			dbMask=def.dbMask;
			dbMode=def.dbMode;
			dbStatus=def.dbStatus;
			dbAuthName=def.dbAuthName;
			dbAuthVersion=def.dbAuthVersion;
			dbReservedInt=0;
			dbReservedObj=null;

			dbVerMajor=PeDefs.PE_VERSION_MAJOR;
			dbVerMinor=PeDefs.PE_VERSION_MINOR;
			dbVerRelease=PeDefs.PE_VERSION_RELEASE;
		}
		
////////////////////////////////////////////////////////////////////////////
		~PeDatabaseInfo() {
			// Close runs only while dbData is still set, i.e. when it has not already been called.
			if (dbData!=null) {
				Close();
			}
			dbVector=null;
			dbModule=null;
			dbName=null;
			dbLang=null;
			dbUopt=null;
			dbAuthName=null;
			dbAuthVersion=null;
			dbReservedObj=null;
		}

////////////////////////////////////////////////////////////////////////////
		public int Load() {
			// Returns -1 when no vector is registered for dbModule, 0 otherwise; every later
			// operation depends on this.
			dbVector=PeDatabaseVector.getVector(dbModule);
			if (dbVector==null) {
				return -1;
			}
			return 0;
		}

////////////////////////////////////////////////////////////////////////////
		public int Open() {
			int rtn=-1;
			if (dbVector!=null) {
				// getOpenRtn yields a delegate that is invoked at once with this object, and its
				// result is passed back unchanged.
				rtn=dbVector.getOpenRtn()(this);
			}
			return rtn;
		}

////////////////////////////////////////////////////////////////////////////
		public void Close() {
			if (dbVector!=null) {
				dbVector.getCloseRtn()(this);
			}
			// dbData is cleared even when no vector is loaded, which also keeps the finalizer from
			// calling Close again.
			dbData=null;
		}

////////////////////////////////////////////////////////////////////////////
		public int Mask() {
			int mask=0;
			if (dbVector!=null) {
				mask=dbVector.getMaskRtn()(this);
			}
			return mask;
		}

////////////////////////////////////////////////////////////////////////////
		public int Create(int objtype, int rectype) {
			int rtn=-1;
			if (dbVector!=null) {
				rtn=dbVector.getCreateRtn()(this, objtype, rectype);
			}
			return rtn;
		}

////////////////////////////////////////////////////////////////////////////
		public int Delete(int objtype, int rectype) {
			int rtn=-1;
			if (dbVector!=null) {
				rtn=dbVector.getDeleteRtn()(this, objtype, rectype);
			}
			return rtn;
		}

////////////////////////////////////////////////////////////////////////////
		public int Flush(int objtype, int rectype) {
			int rtn=-1;
			if (dbVector!=null) {
				rtn=dbVector.getFlushRtn()(this, objtype, rectype);
			}
			return rtn;
		}

////////////////////////////////////////////////////////////////////////////
		public int Addrec(
			int objtype,
			int rectype,
			PeFactoryObj obj
		) {
			int rtn=-1;
			if (dbVector!=null) {
				rtn=dbVector.getAddrecRtn()(this, objtype, rectype, obj);
			}
			return rtn;
		}

////////////////////////////////////////////////////////////////////////////
		public int Updrec(
			int objtype,
			int rectype,
			PeFactoryObj obj
		) {
			int rtn=-1;
			if (dbVector!=null) {
				rtn=dbVector.getUpdrecRtn()(this, objtype, rectype, obj);
			}
			return rtn;
		}

////////////////////////////////////////////////////////////////////////////
		public int Delrec(
			int objtype,
			int rectype,
			PeDatabaseKey key
		) {
			int rtn=-1;
			if (dbVector!=null) {
				rtn=dbVector.getDelrecRtn()(this, objtype, rectype, key);
			}
			return rtn;
		}

////////////////////////////////////////////////////////////////////////////
		public int Count(int objtype,int rectype) {
			int count=0;
			if (dbVector!=null) {
				count=dbVector.getCountRtn()(this, objtype, rectype);
			}
			return count;
		}

////////////////////////////////////////////////////////////////////////////
		public PeFactoryObj Index(
			int objtype,
			int rectype,
			int index
		) {
			PeFactoryObj obj=null;
			if (dbVector!=null) {
				obj=dbVector.getIndexRtn()(this, objtype, rectype, index);
			}
			return obj;
		}

////////////////////////////////////////////////////////////////////////////
		public PeFactoryObj Search(
			int objtype,
			int rectype,
			PeDatabaseKey key,
			int keytype
		) {
			PeFactoryObj obj=null;
			if (dbVector!=null) {
				obj=dbVector.getSearchRtn()(
					this,
					objtype,
					rectype,
					key,
					keytype
				);
			}
			return obj;
		}
	}
}
