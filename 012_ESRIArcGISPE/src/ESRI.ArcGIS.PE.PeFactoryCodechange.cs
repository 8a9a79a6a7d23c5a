/*
 * Answers code-change queries, where an object code was replaced by another, and parses database
 * definition strings. The public query methods each pick a key type and call lookup. lookup splits
 * a composite type into its two member types and searches the code-change records. On a hit it
 * fills the caller's two PeFactoryCodechange objects with the old and new codes and their
 * authority names and versions. PeDatabaseDef turns a "module@name(options)" string into a
 * normalized definition, with parseTables folding a table list into a type bit mask.
 */
using System;
using System.Text;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Summary description for PeFactoryCodechange
	/// getType(), getCode(), getAuthName(), getAuthVer() - call equivalent accessor fn
	/// </summary>
	public class PeFactoryCodechange
	{
        /// <summary>
        /// Written in place by lookup on a hit; on a miss the caller's objects keep whatever values
        /// they held before.
        /// </summary>
        internal int type;
        internal int code;
        internal string authName;
        internal string authVer;

		public PeFactoryCodechange() 
		{
			type = 0;
            code = 0;
            authName = null;
            authVer = null;
		}

        public int getType()
        {
            return type;
        }

        public int getCode()
        {
            return code;
        }

        public string getAuthName()
        {
            return authName;
        }

        public string getAuthVer()
        {
            return authVer;
        }

        /// <summary>
        /// Returns true on a hit after filling oldCode and newCode; rtype receives the concrete
        /// type that was searched. Composite types try their first member type, then their second,
        /// and because || short-circuits, a hit in the first member type means the second is never
        /// searched.
        /// </summary>
        private static bool lookup( int type, int code, int keytype,
                                    PeFactoryCodechange oldCode, PeFactoryCodechange newCode,
                                    PeInteger rtype )
        {
            // Runs on every call, including each recursive call for a composite type, so the
            // database is set up before any Search.
            PeDatabase.init( null, 0 );

            switch ( type )
            {
                case ( int ) PeDefs.PE_TYPE_COORDSYS: // 3
                    return lookup( ( int ) PeDefs.PE_TYPE_GEOGCS, code, keytype,
                                   oldCode, newCode, rtype ) ||
                           lookup( ( int ) PeDefs.PE_TYPE_PROJCS, code, keytype,
                                   oldCode, newCode, rtype );
                case ( int ) PeDefs.PE_TYPE_HVDATUM: // 96
                    return lookup( ( int ) PeDefs.PE_TYPE_DATUM, code, keytype,
                                   oldCode, newCode, rtype ) ||
                           lookup( ( int ) PeDefs.PE_TYPE_VDATUM, code, keytype,
                                   oldCode, newCode, rtype );
                case ( int ) PeDefs.PE_TYPE_UNIT: // 768
                    return lookup( ( int ) PeDefs.PE_TYPE_ANGUNIT, code, keytype,
                                   oldCode, newCode, rtype ) ||
                           lookup( ( int ) PeDefs.PE_TYPE_LINUNIT, code, keytype,
                                   oldCode, newCode, rtype );
                default:
                    // For a composite type this is overwritten by each recursive call. After a
                    // miss it holds the second member type, for example PE_TYPE_PROJCS for
                    // PE_TYPE_COORDSYS.
                    rtype.val = type;
                    PeDatabaseKeyCode key = new PeDatabaseKeyCode( code );
                    PeFactoryObj obj = null;
                    // Any keytype other than the three handled here leaves obj null, so lookup
                    // returns false.
                    switch ( keytype )
                    {
                        case ( int ) PeDatabase.DB_KEY_CODE_OLD: // 6
                        case ( int ) PeDatabase.DB_KEY_CODE_NEW: // 7
                            obj = PeDatabase.Search( 0, null, rtype.val, 
                                ( int )PeDatabase.DB_REC_CHG, 
                                key, keytype );
                            break;
                        // A plain code is first looked up as an old code, then as a new one, so a
                        // code present on both sides resolves to the record where it is old.
                        case ( int ) PeDatabase.DB_KEY_CODE: // 1
                            obj = PeDatabase.Search( 0, null, rtype.val, 
                                ( int )PeDatabase.DB_REC_CHG, key,
                                ( int )PeDatabase.DB_KEY_CODE_OLD );
                            if ( obj == null )
                            {
                                obj = PeDatabase.Search( 0, null, rtype.val, 
                                    ( int )PeDatabase.DB_REC_CHG, key,
                                    ( int )PeDatabase.DB_KEY_CODE_NEW );
                            } 
                            break;
                    } // switch
                    if ( obj == null )
                    {
                        return false;
                    }
                    PeFactoryObjCodechange cch = ( PeFactoryObjCodechange ) obj;

                    oldCode.type = rtype.val;
                    oldCode.code = cch.old_code;
                    newCode.type = rtype.val;
                    newCode.code = cch.new_code;

                    // The two codes are ranged separately, so the old and new codes can report
                    // different authority names and versions.
                    PeFactoryCodeRangeEntry range =
                        PeFactoryCodeRanges.getRange( rtype.val, cch.old_code );
                    oldCode.authName = range.getAuthName();
                    oldCode.authVer = range.getAuthVersion();

                    range = PeFactoryCodeRanges.getRange( rtype.val, cch.new_code );
                    newCode.authName = range.getAuthName();
                    newCode.authVer = range.getAuthVersion();
                    return true;
            } // switch
        }


		/// <summary>
		/// Query the CodeChg table, return -1, if code not found, oldCode & newCode changed
		/// </summary>
		public static int queryChange( int type, int code,
										 PeFactoryCodechange oldCode, 
										 PeFactoryCodechange newCode )
		{
			// Accepts the code from either side of a change record; 0 means oldCode and newCode
			// were filled, and -1 means no record was found and both are unchanged.
			PeInteger rtype = new PeInteger();
			int keytype = ( int ) PeDatabase.DB_KEY_CODE; // 1
			if (!lookup(type, code, keytype, oldCode, newCode, rtype))
			{
				return -1;
			}
			return 0;
		}

        /// <summary>
        /// Query the Old CodeChg table, return -1, if code not found, oldCode & newCode changed
		/// </summary>
        public static int queryChangeForOld( int type, int code,
                                      PeFactoryCodechange oldCode, PeFactoryCodechange newCode )
        {
            PeInteger rtype = new PeInteger();
            // Matches the given code against new codes, so oldCode reports what it replaced. With
            // a record old 1000, new 2000, passing 2000 fills oldCode.code = 1000 and newCode.code
            // = 2000. Passing 1000 returns -1 unless 1000 is also a new code in another record.
            int keytype = ( int )PeDatabase.DB_KEY_CODE_NEW; // 7
            if ( !lookup( type, code, keytype, oldCode, newCode, rtype ) )
            {
                return -1;
            }
            return 0;
        }

        /// <summary>
        /// Query the New CodeChg table, return -1, if code not found, oldCode & newCode changed
		/// </summary>
        public static int queryChangeForNew( int type, int code,
                                      PeFactoryCodechange oldCode, PeFactoryCodechange newCode )
        {
            PeInteger rtype = new PeInteger();
            // Matches the given code against old codes; with the record old 1000, new 2000,
            // passing 1000 yields newCode.code = 2000.
            int keytype = ( int )PeDatabase.DB_KEY_CODE_OLD; // 6
            if ( !lookup( type, code, keytype, oldCode, newCode, rtype ) )
            {
                return -1;
            }
            return 0;
        }
    } // ec

    /// <summary>
    /// Each field holds the result of parseDefstring; the module, name, user-option and language
    /// strings are never null after construction.
    /// </summary>
    public class PeDatabaseDef
    {
        public string dbModule;
        public string dbName; 
        public string dbUopt;
        public string dbLang;
        public int dbMask;
        public int dbMode;
        public int dbStatus;
        public string dbAuthName;
        public string dbAuthVersion;

        public PeDatabaseDef( string module, string name, string uopt, string lang,
                              int mask, int mode, int status, string authname, string authver )
        {
            dbModule = ( module == null ) ? "" : module;
            dbName = ( name == null ) ? "" : name;
            dbUopt = ( uopt == null ) ? "" : uopt;
            dbLang = ( lang == null ) ? "" : lang;
            // A mask of 0 means "all tables".
            dbMask = ( mask == 0 ) ? ( int ) PeDefs.PE_TYPE_ALL : mask;
            dbMode = mode;
            dbStatus = status;
            // Authority fields are stored as passed and may stay null, unlike the four strings
            // above.
            dbAuthName = authname;
            dbAuthVersion = authver;
            // Expands the short module names builtin, objedit and wkt to their pe_db_ forms; any
            // other module name is kept unchanged.
            if ( PeString.equals( dbModule, "builtin" ) )
            {
                dbModule = "pe_db_builtin";
            }
            else if ( PeString.equals( dbModule, "objedit" ) )
            {
                dbModule = "pe_db_objedit";
            }
            else if ( PeString.equals( dbModule, "wkt" ) )
            {
                dbModule = "pe_db_wkt";
            }
        }// eos ctor

        /// <summary>
        /// Folds a list of table words into a bit mask, starting from 0 and applying each word in
        /// order: a leading '-' clears its bits, and '+' or no sign sets them. So "all-x" yields
        /// every type but x's bits, while "-x all" yields every type. A word that maps to 0 is
        /// ignored. A result of 0 reaches the constructor, which widens it to all tables.
        /// </summary>
        private static int parseTables( string str )
        {
            char[] cha = str.Trim().ToCharArray();
            int ka = 0;
            int i = 0;
            while( i < cha.Length )
            {
                bool plus = true;
                if ( cha[i] == '-' )
                {
                    plus = false;
                    i++;
                }
                else if ( cha[i] == '+' )
                {
                    plus = true;
                    i++;
                }
                else if ( !Char.IsLetter( cha[i] ) )
                {
                    i++;
                    continue;
                }
                StringBuilder scratch = new StringBuilder();
                for ( ; i < cha.Length; i++ )
                {
                    if( Char.IsLetter( cha[i] ) )
                    {
                        scratch.Append( cha[i] );
                    }
                    else {
                        break;
                    }
                } // for
                int mask = 0;
                string s = scratch.ToString();
                if ( PeString.equals( s, "all" ) )
                {
                    mask = ( int ) PeDefs.PE_TYPE_ALL;
                }
                else
                {
                    mask = PeUtils.abbrToType( s );
                }

                if ( mask != 0 )
                {
                    if ( plus )
                    {
                        ka |= mask;
                    }
                    else
                    {
                        ka &= ~mask;
                    }
                }
            } // while
            return ka;
        }

        /// <summary>
        /// Splits "module@name(opt,opt,...)" on the first '@' and the first '('. With no '@' the
        /// whole trimmed string is the module and the name ends up "". A string starting with '@'
        /// gives null, as does a null string. For example, "builtin@x(loaddata)" gives module
        /// "pe_db_builtin", name "x" and the 0x0010 mode bit.
        /// </summary>
        public static PeDatabaseDef parseDefstring( string str, int mask, int mode )
        {
            string module = null;
            string name = null;
            string uopt = null;
            string lang = null;
            string context = null;
            string cls = null;
            string authname = null;
            string authver = null;
            int status = ( int ) PeDefs.PE_STATUS_NEW; // 8

            if ( str == null )	
            {
                return null;
            }
            int tkay = str.IndexOf( '@' );

            if ( tkay < 0 )
            {
                module = str.Trim();
            }
            else
            {
                if ( tkay == 0)
                {
                    return null;
                }
                module = str.Substring( 0, tkay ).Trim();
                name = str.Substring( tkay+1 ).Trim();

                // Look for comma delimited modifiers
                int ken = name.IndexOf( '(' );
                if ( ken >= 0 )
                {
                    // Takes everything after '(' except the string's final character, which the
                    // format reserves for the closing ')'.
                    context = name.Substring( ken + 1, name.Length - ken - 2 ).Trim();
                    name = name.Substring( 0, ken ).Trim();
                } // if

            } // else
            if ( context != null )
            {
                // Flag words OR bits into the incoming mode. Valued items overwrite any earlier
                // value, so a repeated "language=" keeps the last one. Items matching no known
                // word are ignored.
                string[] items = PeString.parseLine( context, "," );
                for ( int i = 0; i < items.Length; i++ )
                {
                    if ( PeString.equals( items[i], "loaddata" ) )
                    {
                        mode |= 0x0010;
                        continue;
                    }
                    if ( PeString.equals( items[i], "loadlazy" ) )
                    {
                        mode |= 0x0020;
                        continue;
                    }
                    if ( PeString.equals( items[i], "restrict" ) )
                    {
                        mode |= 0x0040;
                        continue;
                    }
                    if ( PeString.equals( items[i], "useronly" ) )
                    {
                        mode |= 0x0080;
                        continue;
                    }
                    if ( PeString.equals( items[i], "nounload" ) )
                    {
                        mode |= 0x0100;
                        continue;
                    }
                    if ( PeString.equalsLen2( items[i], "language=" ) )
                    {
                        lang = items[i].Substring( "language=".Length );
                        continue;
                    }
                    if ( PeString.equalsLen2( items[i], "useropts=" ) )
                    {
                        uopt = items[i].Substring( "useropts=".Length );
                        continue;
                    }
                    if ( PeString.equalsLen2( items[i], "tables=" ) )
                    {
                        string tables = items[i].Substring( "tables=".Length );
                        // Replaces the caller's mask rather than combining with it.
                        mask = parseTables( tables );
                        continue;
                    }
                    if ( PeString.equalsLen2( items[i], "status=" ) )
                    {
                        string sname = items[i].Substring( "status=".Length);
                        // Without a status= item the status stays PE_STATUS_NEW.
                        status = PeUtils.nameToStatus( sname );
                        continue;
                    }
                    if ( PeString.equalsLen2( items[i], "authname=" ) )
                    {
                        authname = items[i].Substring( "authname=".Length );
                        continue;
                    }
                    if ( PeString.equalsLen2( items[i], "authver=" ) )
                    {
                        authver = items[i].Substring( "authver=".Length );
                        continue;
                    }
                } //for
            } // if
            return new PeDatabaseDef( module, name, uopt, lang, mask, mode, status, 
                                      authname, authver );
        }// eof
    }//eoc
}
