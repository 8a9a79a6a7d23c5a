/*
 * Loads a database's editable object tables from per-type text files into the PeDBobjeditData
 * entries held in db.dbData. loadObjs calls loadData for each entry. Except for types 2097152 and
 * 16777216, it also calls loadChgs, loadDeps and loadSyns. Each loader gets a file path from
 * PeDBobjeditUtils.getPath using selector 1 to 4, parses each multi-line record, keeps the
 * non-null results and sorts them. db.dbMask is rebuilt from zero and ends up with the objtype
 * bits of every entry that had at least one file.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    class PeDBobjeditLoad
    {
        const int OBJEDIT_MASK = 86511615;
    
		/// <summary>
		/// Without a load_rtn parser nothing is assigned. If the file is missing, vec_data is left
		/// as it was; an existing file always yields a list, which may be empty.
		/// </summary>
		static void loadData(PeDatabaseInfo db,PeDBobjeditData data) {
			if (data.load_rtn == null) return;
		
			data.path_data = PeDBobjeditUtils.getPath(db,data.objtype,
										1); 
			if (File.Exists(data.path_data)) {
				data.vec_data = new List<PeFactoryObj>();
				// A FileNotFoundException or IOException ends reading quietly. vec_data keeps the
				// records read so far, and the mask bit below is still set.
				try {
					StreamReader file  = new StreamReader(data.path_data);
					string line;
					while ( (line = PeString.readMultiLine(file)) != null) {
						PeFactoryObj obj = data.load_rtn(db,line);
						if (obj != null) data.vec_data.Add(obj);
					}
					file.Close();
				} catch(FileNotFoundException) {
				} catch(IOException) {}
									 
				db.dbMask |= data.objtype;
				// Types 2097152 and 16777216 have their own comparers; every other type is sorted
				// by code.
				if ((data.vec_data).Count > 1) {
					switch (data.objtype)
					{
						case 2097152:
							(data.vec_data).Sort(new PeDBobjeditCompareAreainfo());
							break;
						case 16777216:
							(data.vec_data).Sort(new PeDBobjeditCompareTypeCode());
							break;
						default:
							(data.vec_data).Sort(new PeDBobjeditCompareCode());
							break;
					}
				}
			}
		}
	
		/// <summary>
		/// Parses "[typename,]oldmacro,newmacro". When tok[0] equals typeToName(objtype), it is a
		/// prefix and t is 1, so the line needs exactly 3 tokens; otherwise it needs exactly 2. Any
		/// other count gives null.
		/// </summary>
		static PeFactoryObjCodechange parseChg(string line,int objtype) {
			string[] tok;
			int t = 1;
			tok = PeString.parseLine(line,",");
			if (!PeString.equals(tok[0],PeUtils.typeToName(objtype))) {
				t = 0;
			}
			if (tok.Length != 2+t) return null;
			PeInteger incVal = new PeInteger();
			int code = PeFactoryDefstring.macroToCode(incVal,tok[t]);
			// The type bits of each macro, returned in incVal, must share a bit with objtype, or
			// the record is dropped.
			if ((incVal.val & objtype) == 0) return null;
			int newcode = PeFactoryDefstring.macroToCode(incVal,tok[t+1]);
			if ((incVal.val & objtype) == 0) return null;
			return (new PeFactoryObjCodechange(objtype,code,newcode));
		}
	
		static void loadChgs(PeDatabaseInfo db,PeDBobjeditData data) {
			if (data.load_rtn == null) return;
		
			data.path_chgs = PeDBobjeditUtils.getPath(db,data.objtype,
										2); 
			if (File.Exists(data.path_chgs)) {
				data.vec_chgs = new List<PeFactoryObjCodechange>();
				try {
					StreamReader file = new StreamReader(data.path_chgs);
					string line;
					while ( (line = PeString.readMultiLine(file)) != null) {
						PeFactoryObjCodechange obj = parseChg(line,data.objtype);
						if (obj != null) data.vec_chgs.Add(obj);
					}
					file.Close();
				} catch(FileNotFoundException) {
				} catch(IOException) {}
									 
				db.dbMask |= data.objtype;
				if ((data.vec_chgs).Count > 1) {
					(data.vec_chgs).Sort(new PeDBobjeditCompareCodechange());
				}
			}
		}
	
		static PeFactoryObjDeprecated parseDep(string line,int objtype) {
			string[] tok;
			int t = 1;
			tok = PeString.parseLine(line,",");
			if (!PeString.equals(tok[0],PeUtils.typeToName(objtype))) {
				t = 0;
			}
			if (tok.Length != 2+t) return null;
			PeInteger incVal = new PeInteger();
			int code = PeFactoryDefstring.macroToCode(incVal,tok[t]);
			if ((incVal.val & objtype) == 0) return null;
			// A status name that nameToStatus maps to 0 drops the record.
			int status = PeUtils.nameToStatus(tok[t+1]);
			if (status == 0) return null;
			return (new PeFactoryObjDeprecated(objtype,code,status));
		}
	
		static void loadDeps(PeDatabaseInfo db,PeDBobjeditData data) {
			if (data.load_rtn == null) return;
		
			data.path_deps = PeDBobjeditUtils.getPath(db,data.objtype,
										3); 
			if (File.Exists(data.path_deps)) {
				data.vec_deps = new List<PeFactoryObjDeprecated>();
				try {
					StreamReader file = new StreamReader(data.path_deps);
					string line;
					while ( (line = PeString.readMultiLine(file)) != null) {
						PeFactoryObjDeprecated obj = parseDep(line,data.objtype);
						if (obj != null) data.vec_deps.Add(obj);
					}
					file.Close();
				} catch(FileNotFoundException) {
				} catch(IOException) {}
									 
				db.dbMask |= data.objtype;
				if ((data.vec_deps).Count > 1) {
					(data.vec_deps).Sort(new PeDBobjeditCompareDeprecated());
				}
			}
		}
	
		/// <summary>
		/// Parses "[typename,]synonym,length,initial[,longname]". Fewer than three fields after the
		/// optional prefix gives null, and fields past the fourth are ignored. An empty initial
		/// field counts as false.
		/// </summary>
		static PeFactoryObjSynonym parseSyn(string line,int objtype) {
			string[] tok;
			int t = 1;
			tok = PeString.parseLine(line,",");
			if (!PeString.equals(tok[0],PeUtils.typeToName(objtype))) {
				t = 0;
			}
			if (tok.Length < 3+t) return null;
			string syn_str = tok[t];
			string syn_len = tok[t+1];
			bool initial = (tok[t+2].Length > 0 && char.ToLower(tok[t+2][0]) == 't'); // Case insensitive compare
			string long_name = (tok.Length > 3+t)? tok[t+3] : null;
			return (new PeFactoryObjSynonym(objtype,syn_str,syn_len,long_name,initial));
		}
	
		/// <summary>
		/// Unlike the other loaders, this one does not require load_rtn.
		/// </summary>
		static void loadSyns(PeDatabaseInfo db,PeDBobjeditData data) {
			data.path_syns = PeDBobjeditUtils.getPath(db,data.objtype,
										4); 
			if (File.Exists(data.path_syns)) {
				data.vec_syns = new List<PeFactoryObjSynonym>();
				try {
					StreamReader file  = new StreamReader(data.path_syns);
					string line;
					while ( (line = PeString.readMultiLine(file)) != null) {
						PeFactoryObjSynonym obj = parseSyn(line,data.objtype);
						if (obj != null) data.vec_syns.Add(obj);
					}
					file.Close();
				} catch(FileNotFoundException) {
				} catch(IOException) {}
									 
				db.dbMask |= data.objtype;
				if ((data.vec_syns).Count > 1) {
					(data.vec_syns).Sort(new PeDBobjeditCompareSynonymS());
				}
			}
		}
		
		internal static void loadObjs(PeDatabaseInfo db) {
			List<PeDBobjeditData> objdata = (List<PeDBobjeditData>)db.dbData;
			db.dbMask = 0;
			for (int i=0; i < objdata.Count ; i++) {
				loadData(db,objdata[i]);
				switch (objdata[i].objtype) {
				    case 2097152:
				    case 16777216:
						break;
				    default:
						loadChgs(db,objdata[i]);
						loadDeps(db,objdata[i]);
						loadSyns(db,objdata[i]);
						break;
				}
			}
		}
		
	}
}
