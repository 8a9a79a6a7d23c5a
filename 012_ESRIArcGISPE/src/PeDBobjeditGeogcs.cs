/*
 * Converts a Geogcs entry between one comma-separated text line and a PeFactoryObjGeogcs. load
 * allows an optional leading geogcs keyword, turns each macro field into a code with macroToCode
 * and stamps db's status on the object; save writes the fields back in the same order, with opts
 * choosing the layout.
 */
using System;

 

namespace ESRI.ArcGIS.PE
{
  namespace DB
  {
    namespace Objedit
    {
		internal class PeDBobjeditGeogcs
		{
		
			internal static PeFactoryObj load( PeDatabaseInfo db, String line )
			{
				String[]            parse_line      = PeString.parseLine( line, "," );
				int                  num_fields      = 1;
				PeInteger tmpMask = new PeInteger();
				int                  code;
				String              name;
				int                  p_datum;
				int                  p_primem;
				int                  p_angunit;

				// num_fields becomes the index of the first data field: 1 after a geogcs keyword,
				// 0 without one.
				if ( ! PeString.equals (parse_line[0], "geogcs") )
				{
					num_fields = 0;
				}
				// Five data fields are required, so a line needs six parts with the keyword or
				// five without; any other count returns null.
				if (  parse_line.Length != ( 5 + num_fields ) )
				{
					return null;
				}

				code            = PeFactoryDefstring.macroToCode( tmpMask, parse_line[num_fields + 0]);
				// macroToCode flags in tmpMask what kind of macro it matched; each field checks
				// its own bit, and a field of the wrong kind returns null.
				if ( ( tmpMask.val & 1 ) == 0 )
				{
					return null;
				}

				name            = parse_line[num_fields + 1];

				p_datum         = PeFactoryDefstring.macroToCode( tmpMask, parse_line[num_fields + 2] );
				if ( ( tmpMask.val & 32 ) == 0 )
				{
					return null;
				}

				p_primem        = PeFactoryDefstring.macroToCode( tmpMask, parse_line[num_fields + 3] );
				if ( ( tmpMask.val & 1024) == 0 )
				{
					return null;
				}

				p_angunit       = PeFactoryDefstring.macroToCode( tmpMask, parse_line[num_fields + 4] );
				if ( ( tmpMask.val & 512 ) == 0 ) 
				{
					return null;
				}

				PeFactoryObjGeogcs obj = new PeFactoryObjGeogcs();

				obj.mHdr.setName( name );
				PeDBobjeditUtils.setCode( db, 1, obj, code );
				obj.mHdr.setStatus( db.dbStatus );

				obj.mMacroDatum      = p_datum;
				obj.mMacroPrimem     = p_primem;
				obj.mMacroAngunit    = p_angunit;

				return obj;
			}
		
			internal static String save( PeFactoryObj obj, int opts )
			{
				String      str = "";
				PeFactoryObjGeogcs    m = (PeFactoryObjGeogcs) obj;

				String delim;
				String ending;
			
				// Bit 2 of opts puts each field on its own backslash-continued line and ends the
				// entry with a blank line.
				if ( ( opts & 2 ) != 0 )
				{
					delim = ", \\\n   ";
					ending= "\n\n";
				}
				else
				{
					delim = ", ";
					ending= "\n";
				}
    
				// Bit 4 of opts drops the leading keyword, which gives the five-field form that
				// load also reads.
				if ( ( opts & 4 ) == 0 )
				{
					String entry = "geogcs".ToUpper();
					str += entry + ", ";
				}
    
				str += PeDBobjeditUtils.toMacro( 1, m.mHdr.getCode(), opts ) + delim + "\"" + m.mHdr.getName() + "\"" + delim +
					PeDBobjeditUtils.toMacro( 32, m.mMacroDatum, opts) + delim +
					PeDBobjeditUtils.toMacro( 1024, m.mMacroPrimem, opts) + delim + 
					PeDBobjeditUtils.toMacro( 512, m.mMacroAngunit, opts) + ending;

				return str;
			}
		}
	}
  }
}
