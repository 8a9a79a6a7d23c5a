/*
 * Holds built-in tables and the routines that turn their rows into factory objects. Deprecated
 * lists are plain {code, value} rows; PeDBbuiltinDeprecated picks one list by object type and
 * answers count, index and search over it. PeDBbuiltinMetadata groups metadata entries by type in
 * PeDBbuiltinMDAtbl tables and builds each PeFactoryObjMetadata by joining an entry with its
 * area-code record. PeDBbuiltinVerttran turns one vertical-transformation row into a
 * PeFactoryObjVerttran, drawing its parameters from shared code and value arrays. The getList
 * methods return the static arrays themselves, so any change a caller makes is seen by every later
 * lookup.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
////////////////////////////////////////////////////////////////////////
	internal class PeDBbuiltinDatumDep {
		/// <summary>
		/// Each row is {code, value}; PeDBbuiltinDeprecated passes row[0] and row[1] to
		/// PeFactoryObjDeprecated, and its search matches on row[0] only, stopping at the first
		/// equal row.
		/// </summary>
		static private int[][] list= new int[][] {
				new int[] {6233,32},
				new int[] {6264,32},
				new int[] {6287,32},
				new int[] {6635,64},
				new int[] {6640,64},
				new int[] {106800,32},
				new int[] {106801,32},
				new int[] {106802,32},
				new int[] {106803,32},
				new int[] {106804,32},
				new int[] {106805,32},
				new int[] {106806,32},
				new int[] {106807,32},
				new int[] {106808,32},
				new int[] {106809,32},
				new int[] {106810,32},
				new int[] {106811,32},
				new int[] {106812,32},
				new int[] {106813,32},
				new int[] {106814,32},
				new int[] {106815,32},
				new int[] {106816,32},
				new int[] {106817,32},
				new int[] {106818,32},
				new int[] {106819,32},
				new int[] {106820,32},
				new int[] {106821,32},
				new int[] {106822,32},
				new int[] {106823,32},
				new int[] {106824,32},
				new int[] {106825,32},
				new int[] {106826,32},
				new int[] {106827,32},
				new int[] {106828,32},
				new int[] {106829,32},
				new int[] {106830,32},
				new int[] {106831,32},
				new int[] {106832,32},
				new int[] {106833,32},
				new int[] {106834,32},
				new int[] {106835,32},
				new int[] {106836,32},
				new int[] {106837,32},
				new int[] {106838,32},
				new int[] {106839,32},
				new int[] {106840,32},
				new int[] {106841,32},
				new int[] {106842,32},
				new int[] {106843,32},
				new int[] {106844,32},
				new int[] {106845,32},
				new int[] {106846,32},
				new int[] {106847,32},
				new int[] {106848,32},
				new int[] {106849,32},
				new int[] {106850,32},
				new int[] {106851,32},
				new int[] {106852,32},
				new int[] {106853,32},
				new int[] {106854,32},
				new int[] {106855,32},
				new int[] {106856,32},
				new int[] {106857,32},
				new int[] {106858,32}
			};

		static internal int[][] getList() {
			return list;
		}
	}
////////////////////////////////////////////////////////////////////////
	internal class PeDBbuiltinAngunitDef {
		/// <summary>
		/// Each entry pairs a numeric code with a macro-style name; rows are ordered by name, not
		/// by code.
		/// </summary>
		static private PeDBbuiltinDefEntry[] list= new PeDBbuiltinDefEntry[] {
				new PeDBbuiltinDefEntry(9102,"PE_U_DEGREE"),
				new PeDBbuiltinDefEntry(9106,"PE_U_GON"),
				new PeDBbuiltinDefEntry(9105,"PE_U_GRAD"),
				new PeDBbuiltinDefEntry(9109,"PE_U_MICRORADIAN"),
				new PeDBbuiltinDefEntry(9114,"PE_U_MIL_6400"),
				new PeDBbuiltinDefEntry(9103,"PE_U_MINUTE"),
				new PeDBbuiltinDefEntry(9112,"PE_U_MINUTE_CENTESIMAL"),
				new PeDBbuiltinDefEntry(9101,"PE_U_RADIAN"),
				new PeDBbuiltinDefEntry(9104,"PE_U_SECOND"),
				new PeDBbuiltinDefEntry(9113,"PE_U_SECOND_CENTESIMAL")
			};

		static internal PeDBbuiltinDefEntry[] getList() {
			return list;
		}
	}
////////////////////////////////////////////////////////////////////////
	internal class PeDBbuiltinVerttran : PeDBbuiltinObject {
		internal int mCoordsys;
		internal int mVertcs1;
		internal int mVertcs2;
		internal int mVTMethod;
		internal string mDataset;
		/// <summary>
		/// Offset of this row's first parameter in the PeDBbuiltinVerttranDat arrays; mNumParms
		/// counts the consecutive entries that belong to it.
		/// </summary>
		internal int mParmStart;
		internal int mNumParms;

		internal PeDBbuiltinVerttran(
			int code,
			string name,
			int coordsys,
			int vertcs1,
			int vertcs2,
			int vtmethod,
			string dataset,
			int parm_start,
			int num_parms
		) {
			mCode=code;
			mName=name;
			mCoordsys=coordsys;
			mVertcs1=vertcs1;
			mVertcs2=vertcs2;
			mVTMethod=vtmethod;
			mDataset=dataset;
			mParmStart=parm_start;
			mNumParms=num_parms;
		}

		/// <summary>
		/// Builds a new object on each call; authority name and version come from the
		/// PE_TYPE_VERTTRAN code range holding mCode, and the coordsys, vertical CS and method
		/// values are copied unchanged into the Macro fields.
		/// </summary>
		internal override PeFactoryObj toObj() {
			int[] pcodes=PeDBbuiltinVerttranDat.getPcodes();
			double[] pvalues=PeDBbuiltinVerttranDat.getPvalues();
			PeFactoryObjVerttran obj=new PeFactoryObjVerttran();
			PeFactoryCodeRangeEntry range=PeFactoryCodeRanges.getRange(
				PeType.PE_TYPE_VERTTRAN,
				mCode
			);
			obj.mHdr.setName(mName);
			obj.mHdr.setCode(
				mCode,
				range.getAuthName(),
				range.getAuthVersion()
			);
			obj.mMacroCoordsys=mCoordsys;
			obj.mMacroVertcs1=mVertcs1;
			obj.mMacroVertcs2=mVertcs2;
			obj.mMacroVTMethod=mVTMethod;
			obj.mDataset=mDataset;
			// Parameters sit in a fixed 16-slot array indexed by parameter kind, not by table
			// order; slots this row does not name stay null.
			obj.mParams=new PeFactoryObjParameter[16];
			for (int i=0;i<16;i++) {
				obj.mParams[i]= (PeFactoryObjParameter) null;
			}
			// Start 10 with count 2 reads pcodes[10] and pcodes[11] with their values; getIndex
			// picks each slot, which must lie in 0..15 or the store throws, and of two codes
			// mapping to one slot the later wins.
			for (int i=0;i<mNumParms;i++) {
				int code=pcodes[i+mParmStart];
				double val=pvalues[i+mParmStart];
				int index=PeParmList.getIndex(code);
				obj.mParams[index]=new PeFactoryObjParameter(code,val);
			}
			return obj;
		}
	}
////////////////////////////////////////////////////////////////////////
	internal class PeDBbuiltinMetadata {
		/// <summary>
		/// Tables are walked in this order by index, so reordering them changes which flat index
		/// maps to which entry.
		/// </summary>
		static private PeDBbuiltinMDAtbl[] list= new PeDBbuiltinMDAtbl[] {
				new PeDBbuiltinMDAtbl(
					PeType.PE_TYPE_GEOGCS,
					PeDBbuiltinGeogcsMda.getList()
				),
				new PeDBbuiltinMDAtbl(
					PeType.PE_TYPE_PROJCS,
					PeDBbuiltinProjcsMda.getList()
				),
				new PeDBbuiltinMDAtbl(
					PeType.PE_TYPE_VERTCS,
					PeDBbuiltinVertcsMda.getList()
				),
				new PeDBbuiltinMDAtbl(
					PeType.PE_TYPE_GEOXYZCS,
					PeDBbuiltinGeoxyzcsMda.getList()
				),
				new PeDBbuiltinMDAtbl(
					PeType.PE_TYPE_HVCOORDSYS,
					PeDBbuiltinHVCoordsysMda.getList()
				),
				new PeDBbuiltinMDAtbl(
					PeType.PE_TYPE_GEOGTRAN,
					PeDBbuiltinGeogtranMda.getList()
				),
				new PeDBbuiltinMDAtbl(
					PeType.PE_TYPE_VERTTRAN,
					PeDBbuiltinVerttranMda.getList()
				)
			};

		/// <summary>
		/// Linear scan returning the first table of the given type, or null when that type has
		/// none.
		/// </summary>
		static private PeDBbuiltinMDAtbl find(int type) {
			for (int i=0;i<list.Length;i++) {
				if (type==list[i].type) {
					return list[i];
				}
			}
			return null;
		}

		/// <summary>
		/// Returns null for a null entry or an area code with no record, so index and search can
		/// yield null even for a position or key that exists. The name is the area's name, bounds
		/// are copied from the area record, the prime meridian is fixed at 0.0 and the factor at
		/// PE_PI180.
		/// </summary>
		static private PeFactoryObjMetadata toObj(
			int type,
			PeDBbuiltinMDAentry m
		) {
			if (m==null) {
				return null;
			}
			PeDBbuiltinAreacode ac=PeDBbuiltinAreacode.find(m.mAreacode);
			if (ac==null) {
				return null;
			}
			PeFactoryObjMetadata obj=new PeFactoryObjMetadata();
			if (obj!=null) {
				PeFactoryCodeRangeEntry range=
					PeFactoryCodeRanges.getRange(type,m.mFactorycode);
				obj.mHdr.setName(ac.mName);
				obj.mHdr.setCode(
					m.mFactorycode,
					range.getAuthName(),
					range.getAuthVersion()
				);
				obj.mType=type;
				obj.mAreacode=ac.mAreacode;
				obj.mSlat=ac.mSlat;
				obj.mNlat=ac.mNlat;
				obj.mLlon=ac.mLlon;
				obj.mRlon=ac.mRlon;
				obj.mPrimem=0.0;
				obj.mFactor=PeDefs.PE_PI180;
				obj.mAccuracy=m.mAccuracy;
			}
			return obj;
		}

		//////////////////////////////////
		/// Interface Support Functions //
		//////////////////////////////////

		internal static int count() {
			// Sum over all tables; index accepts 0 up to this total minus one.
			int count=0;
			for (int i=0;i<list.Length;i++) {
				count+=list[i].entries.Length;
			}
			return count;
		}

		/// <summary>
		/// Treats all tables as one flat sequence by subtracting each table's length until n falls
		/// inside one: with tables of 3 and 5 entries, n=4 skips the first (n becomes 1) and
		/// returns entry 1 of the second, and n of 8 or more returns null.
		/// </summary>
		internal static PeFactoryObjMetadata index(int n) {
			if (n<0) {
				return null;
			}
			for (int i=0;i<list.Length;i++) {
				if (n<list[i].entries.Length) {
					return toObj(list[i].type, list[i].entries[n]);
				}
				n-=list[i].entries.Length;
			}
			return null;
		}

		internal static PeFactoryObjMetadata search(
			PeDatabaseKey key,
			int keytype
		) {
			// Only key type 3 is answered; the key must then be a PeDatabaseKeyTypeCode, since the
			// cast below throws InvalidCastException for any other key class.
			if (keytype!=3) {
				return null;
			}
			PeDBbuiltinMDAtbl table=null;
			PeDBbuiltinMDAentry m=null;
			PeDatabaseKeyTypeCode tccode=(PeDatabaseKeyTypeCode) key;
			table=find(tccode.type);
			if (table==null) {
				return null;
			}
			m=PeDBbuiltinMDAentry.find(tccode.code,table.entries);
			return toObj(tccode.type,m);
		}
	}
	
	/// <summary>
	/// Pairs an object type with its metadata entries; PeDBbuiltinMetadata reads both fields
	/// directly.
	/// </summary>
	internal class PeDBbuiltinMDAtbl{
		internal int type;
		internal PeDBbuiltinMDAentry[] entries;

		internal PeDBbuiltinMDAtbl(int type,PeDBbuiltinMDAentry[] entries) {
			this.type=type;
			this.entries=entries;
		}
	}
	
////////////////////////////////////////////////////////////////////////
	internal class PeDBbuiltinDeprecated {
		/// <summary>
		/// Types without a case give null, which count reports as 0 and index and search as null.
		/// </summary>
		static private int[][] getList(int type) {
			switch (type) {
				case PeType.PE_TYPE_GEOGCS:
					return PeDBbuiltinGeogcsDep.getList();
				case PeType.PE_TYPE_PROJCS:
					return PeDBbuiltinProjcsDep.getList();
				case PeType.PE_TYPE_VERTCS:
					return PeDBbuiltinVertcsDep.getList();
				case PeType.PE_TYPE_GEOXYZCS:
					return PeDBbuiltinGeoxyzcsDep.getList();
				case PeType.PE_TYPE_HVCOORDSYS:
					return PeDBbuiltinHVCoordsysDep.getList();
				case PeType.PE_TYPE_DATUM:
					return PeDBbuiltinDatumDep.getList();
				case PeType.PE_TYPE_VDATUM:
					return PeDBbuiltinVDatumDep.getList();
				case PeType.PE_TYPE_GEOGTRAN:
					return PeDBbuiltinGeogtranDep.getList();
				case PeType.PE_TYPE_VERTTRAN:
					return PeDBbuiltinVerttranDep.getList();
				case PeType.PE_TYPE_ANGUNIT:
					return PeDBbuiltinAngunitDep.getList();
				case PeType.PE_TYPE_LINUNIT:
					return PeDBbuiltinLinunitDep.getList();
				case PeType.PE_TYPE_AREAUNIT:
					return PeDBbuiltinAreaunitDep.getList();
				case PeType.PE_TYPE_PRIMEM:
					return PeDBbuiltinPrimemDep.getList();
				case PeType.PE_TYPE_SPHEROID:
					return PeDBbuiltinSpheroidDep.getList();
			}
			return null;
		}

		//////////////////////////////////
		/// Interface Support Functions //
		//////////////////////////////////

		internal static int count(int type) {
			int[][] list=getList(type);
			if (list!=null) {
				return list.Length;
			}
			return 0;
		}

		internal static PeFactoryObjDeprecated index(int type, int n) {
			if (n<0) {
				return null;
			}
			int[][] list=getList(type);
			if (list!=null && n<list.Length) {
				return new PeFactoryObjDeprecated(type,list[n][0],list[n][1]);
			}
			return null;
		}

		internal static PeFactoryObjDeprecated search(int type, int code) {
			// Codes at or below zero never match.
			if (code<=0) {
				return null;
			}
			int[][] list=getList(type);
			if (list==null || list.Length==0) {
				return null;
			}
			for (int i=0;i<list.Length;i++) {
				if (list[i][0]==code) {
					return new PeFactoryObjDeprecated(
						type,
						list[i][0],
						list[i][1]
					);
				}
			}
			return null;
		}
	}
}
