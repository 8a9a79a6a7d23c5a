/*
 * Represents an adjusted horizontal coordinate system that bundles a geographic or projected
 * coordinate system, an HT method, an array and a unit under a PeHeader of type 131072. Instances
 * come from three places: the validating public constructor (status 1), fromArgs (which turns its
 * exceptions into null), and fromString, which tokenizes text and fills an empty instance through
 * the private parse (status 2). toString writes the bracketed form that parse reads back. The
 * object carries no code or authority: getCode returns 0, getAuth returns null and both setters
 * ignore their input.
 */
using System;

namespace ESRI.ArcGIS.PE {
	public class PeAdjhcs : PeObject {
	
		private PeCoordsys mCoordsys;
		private PeHTMethod mHTMethod;
		private PeArray    mArray;
		private PeUnit     mUnit;
	
		private void init() {
			mHdr = new PeHeader(131072); 
			mHTMethod = null;
			mCoordsys = null;
			mArray = null;
			mUnit = null;
		}
	
		private PeAdjhcs() {
			init();
		}
	
		/// <summary>
		/// The checks run in the order name, coordsys, array, htmethod, unit, so when several
		/// arguments are bad, the first failing check picks the error code. A null name is allowed;
		/// a name of 80 or more characters is not.
		/// </summary>
		public PeAdjhcs(string name,PeCoordsys coordsys,PeHTMethod htmethod,PeArray array,PeUnit unit) {
			if (name != null && name.Length >= 80) {
				throw new PeProjectionException("PeAdjhcs()",354,name);
			}
			if (coordsys == null) {
				throw new PeProjectionException("PeAdjhcs()",338);
			}
			if (array == null) {
				throw new PeProjectionException("PeAdjhcs()",325);
			}
			if (htmethod == null) {
				throw new PeProjectionException("PeAdjhcs()",336);
			}
			if (unit == null) {
				throw new PeProjectionException("PeAdjhcs()",324);
			}
		
			init();
			mHdr.setName(name);
			mHdr.setStatus(1);
			mHTMethod = htmethod;
			mCoordsys = coordsys;
			mArray = array;
			mUnit = unit;
		}
	
		public static PeAdjhcs fromArgs(string name,PeCoordsys coordsys,PeHTMethod htmethod,PeArray array,PeUnit unit) {
			PeAdjhcs adjhcs = null;
			try {
				adjhcs = new PeAdjhcs(name,coordsys,htmethod,array,unit);
			}
			catch(PeProjectionException) {
				adjhcs = null;
			}
			return adjhcs;
		}
	
		public static PeAdjhcs fromString(string str) {
			PeAdjhcs adjhcs = null;
			try {
				// Null or empty input throws inside the try, so it returns null like every other
				// parse failure.
				if (str == null || str.Equals("")) {
					throw new PeProjectionException("PeAdjhcs.fromString()",
												   456);
				}
				PeTokenList tokens = new PeTokenList();
				int ntok = tokens.parse(str,"adjhcs");
				// Only a zero return from tokens.parse builds an object; any other count leaves
				// adjhcs null.
				if (ntok == 0) {
					adjhcs = new PeAdjhcs();
					adjhcs.parse(tokens,0);
					tokens.Delete();
				}
			} catch(PeProjectionException) {
				adjhcs = null;
			}
			return adjhcs;
		}
	
		public override PeObject clone() {
			PeAdjhcs cloneObj = new PeAdjhcs();
			cloneObj.mHdr = mHdr.clone();
			cloneObj.mCoordsys = (PeCoordsys)mCoordsys.clone();
			cloneObj.mHTMethod = (PeHTMethod)mHTMethod.clone();
			cloneObj.mArray = (PeArray)mArray.clone();
			cloneObj.mUnit = (PeUnit)mUnit.clone();
			return cloneObj;
		}
	
		public override void Delete() {
			mHdr = null;
		
			if (mCoordsys != null) mCoordsys.Delete();
			mCoordsys = null;
			if (mHTMethod != null) mHTMethod.Delete();
			mHTMethod = null;
			if (mArray != null) mArray.Delete();
			mArray = null;
			if (mUnit != null) mUnit.Delete();
			mUnit = null;
		}
	
		public override int getCode() { return 0; }
		public override void  setCode(int code, string authName, string authVersion) {}
		public override bool isEqual(PeObject peobj) {
			return (peobj != null && peobj is PeAdjhcs && isEqual((PeAdjhcs)peobj));
		}
		/// <summary>
		/// Compares the name first and then each component through its own isEqual, stopping at the
		/// first difference.
		/// </summary>
		public bool isEqual(PeAdjhcs adjhcs) {
			return(adjhcs != null &&
				PeString.equals(getName(),adjhcs.getName()) &&
				mCoordsys.isEqual(adjhcs.mCoordsys) &&
				mHTMethod.isEqual(adjhcs.mHTMethod) &&
				mArray.isEqual(adjhcs.mArray) &&
				mUnit.isEqual(adjhcs.mUnit));
		}
	
		public override string toString() {
			return toString(0);
		}
		public override string toString(int mode) {
			// Produces text of the form ADJHCS["name",<coordsys>,<htmethod>,<array>,<unit>],
			// passing mode on to each component's toString.
			string str = "adjhcs".ToUpper();
		
			str +=  "[" + "\"" +
				getName() + "\"," +
				mCoordsys.toString(mode) + "," +
				mHTMethod.toString(mode) + "," +
				mArray.toString(mode) + "," +
				mUnit.toString(mode) +
				"]";
			return str;
		}
	
		public override PeAuthority getAuth() {
			return null;
		}
	
		public override void setAuth(PeAuthority authority) {}
	
		public PeCoordsys getCoordsys() {
			return mCoordsys;
		}
	
		public PeHTMethod getHTMethod() {
			return mHTMethod;
		}
	
		public PeArray    getArray() {
			return mArray;
		}
	
		public PeUnit     getUnit() {
			return mUnit;
		}
	
		/// <summary>
		/// Reads one ADJHCS subtree starting at token index start and returns endlevel, the index
		/// just past that subtree, so a caller can continue after it. Fields are assigned only at
		/// the end, after every check passes, so a failed parse throws without changing this
		/// object.
		/// </summary>
		private int parse(PeTokenList tl,int start) {
			PeCoordsys coordsys = null;
			PeHTMethod htmethod = null;
			PeArray    array = null;
			PeUnit     unit = null;
			string name = null;
			int curlevel, endlevel, level;
			int nlevels;
			int next = 0;
			if (start >= tl.getSize()) {
				throw new PeProjectionException("PeAdjhcs.parse()",462,PeConvert.itoa(start));
			}
		
			curlevel = tl.getLevel(start);
			// The subtree ends at the first later token whose level is not deeper than the
			// keyword's. For example, levels [0,1,1,2,1] from start 0 give endlevel 5. An nlevels
			// value under 2 means the name token is missing.
			for (level = start+1 ; level < tl.getSize(); level++) {
				if (tl.getLevel(level) <= curlevel) break;
			}
			endlevel = level;
			nlevels = endlevel-start;
			if (nlevels < 2) {
				throw new PeProjectionException("PeAdjhcs.parse()",459);
			}
		
			if (!PeString.equals(tl.getString(start),"adjhcs")) {
				throw new PeProjectionException("PeAdjhcs.parse()",
											   466,"adjhcs");
			}
			start++;
			// The name must be a direct child of the keyword, one level deeper.
			if (tl.getLevel(start) > curlevel+1) {
				throw new PeProjectionException("PeAdjhcs.parse()",465);
			}
			name = tl.getString(start);
			start++;
		
			// Each recognised keyword's parser returns the index after its own subtree. projcs and
			// geogcs share the coordsys slot, and angunit, linunit and unit share the unit slot,
			// so a second entry for any slot throws.
			for (level = start; level < endlevel; ) {
				if (tl.getLevel(level) < curlevel+1) {
					throw new PeProjectionException("PeAdjhcs.parse()",460);
				}
				else if (PeString.equals(tl.getString(level),"projcs")) {
					if (coordsys != null) {
						throw new PeProjectionException("PeAdjhcs.parse()",404);
					}
					coordsys = new PeProjcs();
					next = ((PeProjcs)coordsys).parse(tl,level);
				} else if (PeString.equals(tl.getString(level),"geogcs")) {
					if (coordsys != null) {
						throw new PeProjectionException("PeAdjhcs.parse()",404);
					}
					coordsys = new PeGeogcs();
					next = ((PeGeogcs)coordsys).parse(tl,level);
				} else if (PeString.equals(tl.getString(level),"htmethod")) {
					if (htmethod != null) {
						throw new PeProjectionException("PeAdjhcs.parse()",407);
					}
					htmethod = new PeHTMethod();
					next = htmethod.parse(tl,level);
				} else if (PeString.equals(tl.getString(level),"array")) {
					if (array != null) {
						throw new PeProjectionException("PeAdjhcs.parse()",402);
					}
					array = new PeArray();
					next = array.parse(tl,level);
				} else if (PeString.equals(tl.getString(level),"angunit")) {
					if (unit != null) {
						throw new PeProjectionException("PeAdjhcs.parse()",416);
					}
					unit = new PeAngunit();
					next = unit.parse(tl,level);
				} else if (PeString.equals(tl.getString(level),"linunit")) {
					if (unit != null) {
						throw new PeProjectionException("PeAdjhcs.parse()",416);
					}
					unit = new PeLinunit();
					next = unit.parse(tl,level);
				} else if (PeString.equals(tl.getString(level),"unit")) {
					if (unit != null) {
						throw new PeProjectionException("PeAdjhcs.parse()",416);
					}
					unit = new PeUnit();
					next = unit.parse(tl,level);
				} else {
					// An unknown keyword is skipped together with every deeper token that follows
					// it.
					next = level+1;
					for (; next < endlevel; next++) {
						if (tl.getLevel(next) <= tl.getLevel(level)) break;
					}
				}
				level = next;
			}
		
			// All four components are required. When several are missing, the first one missing in
			// the order coordsys, htmethod, array, unit decides the error code.
			if (coordsys == null) {
				throw new PeProjectionException("PeAdjhcs.parse()",429);
			} else if (htmethod == null) {
				throw new PeProjectionException("PeAdjhcs.parse()",436);
			} else if (array == null) {
				throw new PeProjectionException("PeAdjhcs.parse()",428);
			} else if (unit == null) {
				throw new PeProjectionException("PeAdjhcs.parse()",446);
			}
		
			mHdr.setName(name);
			mHdr.setStatus(2);
			mCoordsys = coordsys;
			mHTMethod = htmethod;
			mArray = array;
			mUnit = unit;
		
			return endlevel;
		}
	}
}
