/*
 * Serves the built-in synonym tables by object type and looks entries up in them. getList maps a
 * type code to its table, and count, index and search all go through it, treating a null table as
 * zero entries or no match. search finds a synonym key in one of two ways: a binary search on the
 * synonym name, which needs each table sorted by compareS, or a linear scan on the actual name.
 * Each hit comes back as a new PeFactoryObjSynonym copied field by field from the entry. The
 * vertical-transformation and spheroid factory objects and their deep clones sit alongside.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	class PeDBbuiltinSynonym
	{
		/// <summary>
		/// Calling compareS with the arguments swapped and negating the result gives the same order
		/// as compareS when no "*" authority is involved. It moves compareS's wildcard test onto
		/// the second argument.
		/// </summary>
		private class CompareSynonymS : IComparer< PeSynonymEntry >
		{
			public int Compare( PeSynonymEntry p1, PeSynonymEntry p2 )
			{
				return -PeDBbuiltinSynonym.compareS( p2, p1 );
			}
		}

		/// <summary>
		/// Returns null, not an empty array, for any type outside the nineteen listed; composite
		/// types such as PE_TYPE_COORDSYS fall to the default case.
		/// </summary>
		private static PeSynonymEntry[] getList( int type )
		{
			switch ( type )
			{
				case (int)PeDefs.PE_TYPE_GEOGCS:
					return PeGeogcsSyns.getList();
				case (int)PeDefs.PE_TYPE_PROJCS:
					return PeProjcsSyns.getList();
				case (int)PeDefs.PE_TYPE_VERTCS:
					return PeVertcsSyns.getList();
				case (int)PeDefs.PE_TYPE_GEOXYZCS:
					return PeGeoxyzcsSyns.getList();
				case (int)PeDefs.PE_TYPE_HVCOORDSYS:
					return PeHVCoordsysSyns.getList();
				case (int)PeDefs.PE_TYPE_DATUM:
					return PeDatumSyns.getList();
				case (int)PeDefs.PE_TYPE_VDATUM:
					return PeVDatumSyns.getList();
				case (int)PeDefs.PE_TYPE_GEOGTRAN:
					return PeGeogtranSyns.getList();
				case (int)PeDefs.PE_TYPE_VERTTRAN:
					return PeVerttranSyns.getList();
				case (int)PeDefs.PE_TYPE_ANGUNIT:
					return PeAngunitSyns.getList();
				case (int)PeDefs.PE_TYPE_LINUNIT:
					return PeLinunitSyns.getList();
				case (int)PeDefs.PE_TYPE_AREAUNIT:
					return PeAreaunitSyns.getList();
				case (int)PeDefs.PE_TYPE_PRIMEM:
					return PePrimemSyns.getList();
				case (int)PeDefs.PE_TYPE_SPHEROID:
					return PeSpheroidSyns.getList();
				case (int)PeDefs.PE_TYPE_METHOD:
					return PeMethodSyns.getList();
				case (int)PeDefs.PE_TYPE_HTMETHOD:
					return PeHTMethodSyns.getList();
				case (int)PeDefs.PE_TYPE_VTMETHOD:
					return PeVTMethodSyns.getList();
				case (int)PeDefs.PE_TYPE_PROJECTION:
					return PeProjectionSyns.getList();
				case (int)PeDefs.PE_TYPE_PARAMETER:
					return PeParameterSyns.getList();
				default:
					return null;
			}
		}

		//////////////////////////////////////////////////////////////
		// Public
		// count, index, search, lookup
		//////////////////////////////////////////////////////////////

		//////////////////////////////////////////////////////////////
		// Hdr.count( override objtype )
		//////////////////////////////////////////////////////////////
		internal static int count( int type )
		{
			// An unknown type counts as 0, so a loop over index( type, 0..count-1 ) simply runs no
			// times.
			PeSynonymEntry[] list = getList( type );
            if (list != null)
            {
                return list.Length;
            } // if
            return 0;
		}

		//////////////////////////////////////////////////////////////
		// PeDBbuiltin.index( override, synonym/actual name )
		//////////////////////////////////////////////////////////////
		internal static PeFactoryObjSynonym index( int type, int n )
		{
			// Negative and past-the-end positions both give null; with a 3-entry table, n = 3
			// returns null, as does n = -1.
			if ( n < 0 )
			{
				return null;
			}
			PeSynonymEntry[] list = getList( type );
            if (list == null)
            {
                return null;
            } // if
            if (n < list.Length)
            {
                return new PeFactoryObjSynonym(type, 
							list[n].getSynName(), list[n].getActName(),
							list[n].getAuthority(), list[n].getMistake() );
            } // if
			return null;
		}

		//////////////////////////////////////////////////////////////
		// Hdr.search(override objtype, key, keytype) - synonym/actual name
		//////////////////////////////////////////////////////////////
		internal static PeFactoryObjSynonym search( int type, PeDatabaseKey key, int keytype )
		{
			// A key of any other PeDatabaseKey subtype makes this cast throw InvalidCastException;
			// a null name ends the search before any table is read.
			PeDatabaseKeySynonym synkey = (PeDatabaseKeySynonym) key;

			if ( synkey.name == null )
			{
				return null;
			}

			PeSynonymEntry[] list = getList( type );
			if ( list == null || list.Length == 0 )
			{
				return null;
			}
			PeSynonymEntry entry;
			int n = -1;
			// BinarySearch returns a negative value (the complement of the insertion point) on a
			// miss, which the n >= 0 test below treats as not found. A hit is only reliable if the
			// table is ordered by synonym name, then authority.
			if ( keytype == (int) PeDatabase.DB_KEY_SYNONYM_S )//4
			{
				entry = new PeSynonymEntry( synkey.name, null, synkey.auth, false );
				n = Array.BinarySearch< PeSynonymEntry >( list, 0, list.Length, entry, new CompareSynonymS() );
			}
			else
			{
				// Any keytype other than DB_KEY_SYNONYM_S takes this linear scan by actual name,
				// so tables need no ordering by actual name. The key entry is passed first to
				// compareA so that a "*" authority on the key matches any entry, and the first
				// match wins.
				entry = new PeSynonymEntry( null, synkey.name, synkey.auth, false );
				for( int i = 0; i < list.Length; i++ )
				{
					if ( compareA( entry, list[i] ) == 0 )
					{
						n = i;
						break;
					}
				}
			}
			if ( n >= 0 )
			{
				return new PeFactoryObjSynonym( type, list[n].getSynName(), list[n].getActName(),
													  list[n].getAuthority(), list[n].getMistake() );
			}
			return null;
		}// search

		//////////////////////////////////////////////////////////////
		// Name/Auth pair comparison for PeSynonymEntry
		// Used by synonym search - search by Synonym
		//////////////////////////////////////////////////////////////
		internal static int compareS( PeSynonymEntry p1, PeSynonymEntry p2 )
		{
			// Orders by synonym name, then authority, with a null authority treated as "". A "*"
			// authority on p1 alone makes names that match compare equal. For example, ("A","*")
			// vs ("A","EPSG") gives 0, but ("A",null) vs ("A","EPSG") compares "" with "EPSG" and
			// is negative. p1's synonym name must be non-null, or CompareTo throws.
			int cmp = p1.getSynName().CompareTo( p2.getSynName() );
			if ( cmp != 0 )
			{
				return cmp;
			}
			string auth1 = p1.getAuthority();
			if ( auth1 == null )
			{
				auth1 = "";
			}
			if ( auth1.Equals( "*" ) )
			{
				return 0;
			}
			string auth2 = p2.getAuthority();
			if ( auth2 == null )
			{
				auth2 = "";
			}
			return auth1.CompareTo( auth2 );
		}

		//////////////////////////////////////////////////////////////
		// Name/Auth pair comparison for PeSynonymEntry
		// Used by synonym search - search by actual name
		//////////////////////////////////////////////////////////////
		internal static int compareA( PeSynonymEntry p1, PeSynonymEntry p2 )
		{
			// Same rules as compareS, keyed on the actual name instead of the synonym name.
			int cmp = p1.getActName().CompareTo( p2.getActName() );
			if ( cmp != 0 )
			{
				return cmp;
			}
			string auth1 = p1.getAuthority();
			if ( auth1 == null )
			{
				auth1 = "";
			}
			if ( auth1.Equals( "*" ) )
			{
				return 0;
			}
			string auth2 = p2.getAuthority();
			if ( auth2 == null )
			{
				auth2 = "";
			}
			return auth1.CompareTo( auth2 );
		}// compareA

	}//eoc
} //end ns PE.DB.Builtin

namespace ESRI.ArcGIS.PE
{
	public class PeFactoryObjVerttran : PeFactoryObj
	{
		public int mMacroCoordsys = 0;
		public int mMacroVertcs1 = 0;
		public int mMacroVertcs2 = 0;
		public int mMacroVTMethod = 0;
		public string mDataset = null;
		/// <summary>
		/// Fixed at 16 slots by the constructor; clone copies exactly 16, so the array must keep at
		/// least that length.
		/// </summary>
		public PeFactoryObjParameter[] mParams;

		public PeFactoryObjVerttran() 
		{
			mHdr = new PeHeader( (int)PeDefs.PE_TYPE_VERTTRAN );//524288
			mMacroCoordsys = 0;
			mMacroVertcs1 = 0;
			mMacroVertcs2 = 0;
			mMacroVTMethod = 0;
			mDataset = null;
			mParams = new PeFactoryObjParameter[16];
			for ( int i = 0; i < 16; i++ )
			{
				mParams[i] = null;
			}		
		}

		/// <summary>
		/// method to clone an object
		/// </summary>
		/// <returns>cloned Vtran object</returns>
		public override PeFactoryObj clone()
		{
			PeFactoryObjVerttran clone =
				new PeFactoryObjVerttran();

			clone.mHdr = mHdr.clone();
			clone.mMacroCoordsys = mMacroCoordsys;
			clone.mMacroVertcs1  = mMacroVertcs1;
			clone.mMacroVertcs2  = mMacroVertcs2;
			clone.mMacroVTMethod = mMacroVTMethod;
			// Strings are immutable, so sharing the reference cannot let one copy change the
			// other.
			clone.mDataset       = mDataset; // Yes, this is intended

            // Each non-null parameter is cloned and each null slot stays null, so the copy shares
            // no parameter objects with the original.
            clone.mParams = new PeFactoryObjParameter[16];
            for (int i = 0; i < 16; i++)
            {
                clone.mParams[i] = mParams[i] == null ? null : mParams[i].clone();
            } // for

			return clone;
		}

	}//eoc
}  //namespace ESRI.ArcGIS.PE

namespace ESRI.ArcGIS.PE
{
	public class PeFactoryObjSpheroid : PeFactoryObj
	{
		public double mAxis;
		public double mFlattening;
		public PeFactoryObjSpheroid() 
		{
			mHdr = new PeHeader( (int)PeDefs.PE_TYPE_SPHEROID );//2048
			mAxis = 0;
			mFlattening = 0;
		}

		/// <summary>
		/// method to clone an object
		/// </summary>
		/// <returns>cloned Spheroid object</returns>
		public override PeFactoryObj clone()
		{
			PeFactoryObjSpheroid clone =
				new PeFactoryObjSpheroid();

			// The header is cloned, not shared, so renaming or recoding the copy leaves the
			// original untouched.
			clone.mHdr = mHdr.clone();
			clone.mAxis = mAxis;
			clone.mFlattening = mFlattening;

			return clone; 
		}//clone

	}//class
} //namespace ESRI.ArcGIS.PE
