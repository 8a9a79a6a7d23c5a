namespace ESRI.ArcGIS.PE
{
	using Hdr = PeDatabase;

	/// <summary>
	/// Summary description for PeFactoryFind.
	/// </summary>
	internal class PeFactoryFind
	{
		///////////////////////////////////////////////////////////
		// search for objects by code, name/synonym, or type/code
		///////////////////////////////////////////////////////////

		/// <summary>
		/// The function look up coordinate code in codechange file for objtype in dbid database
		/// </summary>
		/// <param name="dbid">database handler id</param>
		/// <param name="objtype">objecttype defined in enum</param>
		/// <param name="code">old projection code</param>
		/// <returns>new projection code</returns>
		private static PeFactoryObjCodechange lookupCodechange( int dbid, int objtype, int code ) 
		{
			PeFactoryObj obj;

			switch ( objtype )
			{
				case (int)PeDefs.PE_TYPE_COORDSYS:// 3
					obj = lookupCodechange( dbid, (int)PeDefs.PE_TYPE_GEOGCS, code );
					if ( obj == null )
					{
						obj = lookupCodechange( dbid, (int)PeDefs.PE_TYPE_PROJCS, code );
					}			
					break;
				case (int)PeDefs.PE_TYPE_HVDATUM:// 96
					obj = lookupCodechange( dbid, (int)PeDefs.PE_TYPE_DATUM, code );
					if ( obj == null )
					{
						obj = lookupCodechange( dbid, (int)PeDefs.PE_TYPE_VDATUM, code );
					}
					break;
				case (int)PeDefs.PE_TYPE_UNIT: // 768
					obj = lookupCodechange( dbid, (int)PeDefs.PE_TYPE_ANGUNIT, code );
					if ( obj == null )
					{
						obj = lookupCodechange( dbid, (int)PeDefs.PE_TYPE_LINUNIT, code );
					}
					break;
				default:
					PeDatabaseKeyCode key = new PeDatabaseKeyCode( code );
					// Searches the old-code side of the code-change table; a hit means the code
					// was renumbered.
					obj = PeDatabase.Search( dbid, null, objtype, ( int )PeDatabase.DB_REC_CHG,
						key, ( int )PeDatabase.DB_KEY_CODE_OLD );
                    break;
            } //switch
			return ( PeFactoryObjCodechange ) obj;			
		}// lookupCodechange


		/// <summary>
		/// function to lookup synonym in synonym file for objtype in dbid database
		/// </summary>
		/// <param name="dbid">database handler id</param>
		/// <param name="objtype">objecttype defined in enum</param>
		/// <param name="name">synonym name</param>
		/// <returns>PeFactoryObjSynonym</returns>
		private static PeFactoryObjSynonym lookupSynonym( int dbid, int objtype, string name ) 
		{
			PeFactoryObj obj;

			switch ( objtype )
			{
				case (int)PeDefs.PE_TYPE_COORDSYS:// 3
					obj = lookupSynonym( dbid, (int)PeDefs.PE_TYPE_GEOGCS, name );
					if ( obj == null )
					{
						obj = lookupSynonym( dbid, (int)PeDefs.PE_TYPE_PROJCS, name );
					}
					break;
				case (int)PeDefs.PE_TYPE_HVDATUM:// 96
					obj = lookupSynonym( dbid, (int)PeDefs.PE_TYPE_DATUM, name );
					if ( obj == null )
					{
						obj = lookupSynonym( dbid, (int)PeDefs.PE_TYPE_VDATUM, name );
					}
					break;
				case (int)PeDefs.PE_TYPE_UNIT://768
					obj = lookupSynonym( dbid, (int)PeDefs.PE_TYPE_ANGUNIT, name );
					if ( obj == null )
					{
						obj = lookupSynonym( dbid, (int)PeDefs.PE_TYPE_LINUNIT, name );
					}
					break;
				default:
					 // Synonym keys are built with a null authority.
					 PeDatabaseKeySynonym key = new PeDatabaseKeySynonym( name, null );
					 obj = PeDatabase.Search( dbid, null, objtype, 
											 (int)PeDatabase.DB_REC_SYN,
											key, ( int )PeDatabase.DB_KEY_SYNONYM_S );
                    break;
			} //switch
			return ( PeFactoryObjSynonym ) obj;

		} //lookupSynonym

		/// <summary>
		///  function to search an object in dbid by code for objtype
		/// </summary>
		/// <param name="dbid">database handler id</param>
		/// <param name="objtype">objecttype defined in enum</param>
		/// <param name="key">eck code</param>
		/// <returns><datum, projection, unit> factory object</returns>
		private static PeFactoryObj findByCode( int dbid, int objtype, PeDatabaseKey key )
		{
			PeFactoryObj obj = null;
			int status = 0;
			// A copy of the key is made because the default branch rewrites the code, and the
			// caller's key must stay as it was.
			PeDatabaseKeyCode code = new PeDatabaseKeyCode( (( PeDatabaseKeyCode ) key).code ) ;
			PeMethListEntry me;
			PeHTMethListEntry hme;
			PeVTMethListEntry vme;
			PeProjListEntry ple;
			PeParmListEntry pme; 
			PeFactoryObjCodechange cch;

			switch ( objtype )
			{
				case (int)PeDefs.PE_TYPE_COORDSYS: // 3
					obj = findByCode( dbid, (int)PeDefs.PE_TYPE_GEOGCS, key );
					if ( obj == null )
					{
						obj = findByCode( dbid, (int)PeDefs.PE_TYPE_PROJCS, key );
					}
					break;
				case (int)PeDefs.PE_TYPE_HVDATUM: //96
					obj = findByCode( dbid, (int)PeDefs.PE_TYPE_DATUM, key );
					if ( obj == null )
					{
						obj = findByCode( dbid, (int)PeDefs.PE_TYPE_VDATUM, key );
					}
					break;
				case (int)PeDefs.PE_TYPE_UNIT: //768
					obj = findByCode( dbid, (int)PeDefs.PE_TYPE_ANGUNIT, key );
					if ( obj == null )
					{
						obj = findByCode( dbid, (int)PeDefs.PE_TYPE_LINUNIT, key );
					}
					break;
				case (int)PeDefs.PE_TYPE_METHOD://4096
					// Method, projection and parameter codes come from the built-in lists rather
					// than the database, and results are marked as not canonical.
					me = PeMethList.getEntry( code.code );
					if ( me != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( me.getName() );
						obj.mHdr.setCode( me.getCode(), me.getAuthName(), me.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE ) ;
					} 
					break;
				case (int)PeDefs.PE_TYPE_HTMETHOD://8192
					hme = PeHTMethList.getEntry( code.code );
					if ( hme != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( hme.getName() );
						obj.mHdr.setCode( hme.getCode(), hme.getAuthName(),  hme.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE ) ;
					}
					break;
				case (int)PeDefs.PE_TYPE_VTMETHOD://1048576
					vme = PeVTMethList.getEntry( code.code );
					if ( vme != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( vme.getName() );
						obj.mHdr.setCode( vme.getCode(), vme.getAuthName(), vme.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE ) ;
					}
					break;
				case (int)PeDefs.PE_TYPE_PROJECTION://16384
					ple = PeProjList.getEntry( code.code );
					if ( ple != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( ple.getName() );
						obj.mHdr.setCode( ple.getCode(), ple.getAuthName(), ple.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE );
					}
					break;
				case (int)PeDefs.PE_TYPE_PARAMETER://32768
					pme = PeParmList.getEntry( code.code );
					if ( pme != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( pme.getName() );
						obj.mHdr.setCode( pme.getCode(), pme.getAuthName(), pme.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE ) ;
					}
					break;
				default:
					//lookup for new code
					cch = lookupCodechange( dbid, objtype, code.code );
					// When a renumbered code is found, the search moves to the database that holds
					// the change and uses the new code. The result is flagged deprecated, so
					// callers can tell the caller's code was renumbered.
					if ( cch != null )
					{
						dbid = cch.mHdr.getID();
						code.code = cch.new_code;
						status = ( int )PeDefs.PE_STATUS_CODECHANGE;
					}
					obj = PeDatabase.Search( dbid, null, objtype,
											 ( int )PeDatabase.DB_REC_OBJ,
											 code, ( int )PeDatabase.DB_KEY_CODE );
					if ( obj != null && status != 0 )
					{
						obj.mHdr.setStatus( status );
					} 
                    break;
			}//switch
			return obj;
		} //eof

		/// <summary>
		/// finds the object in dbid database for objtype by name key
		/// </summary>
		/// <param name="dbid">database id</param>
		/// <param name="objtype">objecttype defined in enum</param>
		/// <param name="key">key object</param>
		/// <returns>Datum, projection, unit factory obj</returns>
		private static PeFactoryObj findByName( int dbid, int objtype, PeDatabaseKey key )
		{
			PeFactoryObj obj = null;
			// A copy of the key is made because the synonym branch replaces the name.
			PeDatabaseKeyName nameKey =	new PeDatabaseKeyName( ( ( PeDatabaseKeyName ) key ).name );
			PeMethListEntry me;
			PeHTMethListEntry hme;
			PeVTMethListEntry vme;
			PeProjListEntry pe;
			PeParmListEntry pme;
			PeFactoryObjSynonym syn;
			switch( objtype )
			{
				case (int)PeDefs.PE_TYPE_COORDSYS: //3
					//Lookup by name
					obj = findByName( dbid, (int)PeDefs.PE_TYPE_GEOGCS, key );

					//Lookup by name
					if ( obj == null )
					{
						obj = findByName( dbid, (int)PeDefs.PE_TYPE_PROJCS, key );
					}
					break;
				case (int)PeDefs.PE_TYPE_HVDATUM: //96
					//Lookup by name
					obj = findByName( dbid, (int)PeDefs.PE_TYPE_DATUM, key );

					//Lookup by name
					if ( obj == null )
					{
						obj = findByName ( dbid, (int)PeDefs.PE_TYPE_VDATUM, key );
					}
					break;
				case (int)PeDefs.PE_TYPE_UNIT://768
					//Lookup by name
					obj = findByName ( dbid, (int)PeDefs.PE_TYPE_ANGUNIT, key );

					//Lookup by name
					if ( obj == null )
					{
						obj = findByName ( dbid, (int)PeDefs.PE_TYPE_LINUNIT, key );
					}
					break;
				case (int)PeDefs.PE_TYPE_METHOD://4096
					me = PeMethList.getEntry( nameKey.name );
					if ( me != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( me.getName() );
						obj.mHdr.setCode( me.getCode(), me.getAuthName(), me.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE );
					}
					break;
				case (int)PeDefs.PE_TYPE_HTMETHOD://8192
					hme = PeHTMethList.getEntry( nameKey.name );
					if ( hme != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( hme.getName() );
						obj.mHdr.setCode( hme.getCode(), hme.getAuthName(), hme.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE );
					}
					break;
				case (int)PeDefs.PE_TYPE_VTMETHOD://1048576
					vme = PeVTMethList.getEntry( nameKey.name );
					if ( vme != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( vme.getName() );
						obj.mHdr.setCode( vme.getCode(), vme.getAuthName(), vme.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE );
					}
					break;
				case (int)PeDefs.PE_TYPE_PROJECTION://16384
					pe = PeProjList.getEntry( nameKey.name );
					if ( pe != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( pe.getName() );
						obj.mHdr.setCode( pe.getCode(), pe.getAuthName(), pe.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE );
					}
					break;
				case (int)PeDefs.PE_TYPE_PARAMETER://32768
					pme = PeParmList.getEntry( nameKey.name );
					if ( pme != null )
					{
						obj = new PeFactoryObj( objtype );
						obj.mHdr.setName( pme.getName() );
						obj.mHdr.setCode( pme.getCode(), pme.getAuthName(), pme.getAuthVersion() );
						obj.mHdr.setStatus( ( int )PeDefs.PE_STATUS_CODE );
					}
					break;
				default:
					//privileged search by name - synonym
					syn = lookupSynonym( dbid, objtype, nameKey.name );
					// A known synonym is replaced by its actual name, and the search moves to the
					// database that holds the synonym.
					if ( syn != null )
					{
						dbid = syn.mHdr.getID();
						nameKey.name = syn.act_name;
					}

					obj = PeDatabase.Search( dbid, null, objtype,
											 ( int )PeDatabase.DB_REC_OBJ,
											 nameKey, ( int )PeDatabase.DB_KEY_NAME );
					break;
			}//switch
			return obj;
		} // eof

		
		/// <summary>
		/// finds the object in dbid database for objtype by type and code key
		/// </summary>
		/// <param name="dbid">database id</param>
		/// <param name="objtype">objecttype defined in enum</param>
		/// <param name="key">key object</param>
		/// <returns>Datum, projection, unit factory obj</returns>
		private static PeFactoryObj findByTypeCode( int dbid, int objtype, PeDatabaseKey key )
		{	
			int status = 0;
			PeDatabaseKeyTypeCode typeKey = 
				new PeDatabaseKeyTypeCode( ( ( PeDatabaseKeyTypeCode ) key ).type, 
										   ( ( PeDatabaseKeyTypeCode )key).code );

			// A type+code key also follows renumbering, in the same way as findByCode.
			PeFactoryObjCodechange ch = lookupCodechange( dbid, objtype, typeKey.code );
			if ( ch != null )
			{
				dbid = ch.mHdr.getID();
				typeKey.code = ch.new_code;
				status = ( int )PeDefs.PE_STATUS_CODECHANGE;
			}
			PeFactoryObj obj = Hdr.Search( dbid, null, objtype,
											   ( int )PeDatabase.DB_REC_OBJ,
											   typeKey, ( int )PeDatabase.DB_KEY_TYPECODE );
			if ( obj != null && status != 0 )
			{
				obj.mHdr.setStatus( status );
			}
			return obj;
		}

		/// <summary>
		/// The public interface function for searching an object within dbid for the objtype using key/keytype
		/// </summary>
		/// <param name="dbid"></param>
		/// <param name="objtype"></param>
		/// <param name="key"></param>
		/// <param name="keytype"></param>
		/// <returns></returns>
		internal static PeFactoryObj find( int dbid, int objtype, PeDatabaseKey key, int keytype )
		{
			// Makes sure the database is initialised before any search; an unknown keytype returns
			// null.
			PeDatabase.init( null, 0 );

			switch ( keytype )
			{
				case ( int )PeDatabase.DB_KEY_CODE:
					return findByCode( dbid, objtype, key );
				case ( int )PeDatabase.DB_KEY_NAME:
					return findByName( dbid, objtype, key );
				case ( int )PeDatabase.DB_KEY_TYPECODE:
					return findByTypeCode( dbid, objtype, key );
			}//switch
			return null;		
		}		
	}//eoc
}// eons ESRI.ArcGIS.PE
