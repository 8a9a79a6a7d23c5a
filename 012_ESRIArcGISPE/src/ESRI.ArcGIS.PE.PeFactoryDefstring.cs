using System;

namespace ESRI.ArcGIS.PE
{
	using Hdr = PeDatabase;
	/// <summary>
	/// Summary description for PeFactoryDefstring
	/// </summary>
	public class PeFactoryDefstring
	{
		/// <summary>
		///  macroToCode( rtype, macro )
		/// </summary>
		/// <param name="rtype"></param>
		/// <param name="macro"></param>
		/// <returns></returns>
		public static int macroToCode( PeInteger rtype, string macro )
		{
			// Sets rtype to 0 first so that every failed path reports no type.
			int commonMacro = 0;
			if ( rtype != null )
			{
				rtype.val = 0;
			}
			// Handle nulls
			if ( macro == null || macro.Length == 0 )
			{
				return 0;
			}
			// Handle numeric macros
			if ( Char.IsDigit( macro[0] ) )
			{
				commonMacro = PeConvert.atoi( macro );
				if ( commonMacro > 0 && rtype != null )
				{
					rtype.val = PeFactoryCodeRanges.getMask( ( int )
							PeDefs.PE_TYPE_ALL,
							commonMacro );
				}
				return commonMacro;
			}
			// Handle string macros
			PeDatabaseKeyName key = new PeDatabaseKeyName( macro );
			PeFactoryObj obj = Hdr.Search( 0, null, ( int )PeDefs.PE_TYPE_DEFSTRING ,
							  ( int )PeDatabase.DB_REC_OBJ, key,
							  ( int )PeDatabase.DB_KEY_NAME );
			if ( obj == null )
			{
				return 0;
			}
			PeFactoryObjDefstring def = ( PeFactoryObjDefstring ) obj;
			if ( rtype != null )
			{
				rtype.val = def.type;
			}
			return def.code;

		}

		/// <summary>
		/// Convert suffixless macros to strings, return NULL for not found
		/// </summary>
		/// <param name="type"></param>
		/// <param name="code"></param>
		/// <returns></returns>
		public static string codeToMacro( int type, int code )
		{
			// Don't handle with suffixes for numeric macros
			if ( type == 0 ) // PE_DS_NONE
			{
				return null;
			}

			// Handle string macros
			PeDatabaseKeyTypeCode key = new PeDatabaseKeyTypeCode( type, code );
			PeFactoryObj obj = Hdr.Search( 0, null, ( int )PeDefs.PE_TYPE_DEFSTRING,
										  ( int )PeDatabase.DB_REC_OBJ, key,
										  ( int )PeDatabase.DB_KEY_TYPECODE );
			if ( obj == null )
			{
				return null;
			}
			PeFactoryObjDefstring def = ( PeFactoryObjDefstring ) obj;
			return def.mHdr.getName();
		}// codeToMacro
	} //eoc
}
