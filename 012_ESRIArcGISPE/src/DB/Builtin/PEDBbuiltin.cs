using System;

using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	/// <summary>
	/// Read-only built-in database: every write operation fails.
	/// </summary>
	class PeDBbuiltin
	{
		private const int BUILTIN_MASK = 125370367;
		
		internal static int Open(PeDatabaseInfo db)
		{
		   // Fails if mode bit 1 is requested, since the store cannot be written.
		   if ((db.dbMode & 1) != 0) return PeResult.FAILURE;
		
		   //
		   // Always open spatial reference database as read-only
		   //
		   db.dbMode |= 8;
		   // The mode and mask are forced on each open, so a caller cannot widen access or the set
		   // of object types.
		   db.dbMode |= 4;
		   db.dbMode &= ~16;
		   db.dbMode &= ~32;
		   // Clears any type bits the built-in store does not serve.
		   db.dbMask &= BUILTIN_MASK;
		   db.dbVerMajor = 10;
		   db.dbVerMinor = 1;
		   db.dbVerRelease = 0;
		   return PeResult.SUCCESS;
		}

		internal static void Close(PeDatabaseInfo db)
		{
		}

		/// <summary>
		/// Reflects the mask as narrowed by Open.
		/// </summary>
		internal static int Mask(PeDatabaseInfo db)
		{
		   return db.dbMask;
		}

		internal static int Create(PeDatabaseInfo db, int objtype, int rectype)
		{
		   return PeResult.FAILURE;
		}
		
		internal static int Delete(PeDatabaseInfo db, int objtype, int rectype)
		{
		   return PeResult.FAILURE;
		}

		internal static int Flush(PeDatabaseInfo db, int objtype, int rectype)
		{
		   return PeResult.FAILURE;
		}
		
		internal static int Addrec(PeDatabaseInfo db, int objtype, int rectype, PeFactoryObj obj)
		{
		   return PeResult.FAILURE;
		}

		internal static int Updrec(PeDatabaseInfo db, int objtype, int rectype, PeFactoryObj obj)
		{
		   return PeResult.FAILURE;
		}

		internal static int Delrec(PeDatabaseInfo db, int objtype, int rectype, PeDatabaseKey key)
		{
		   return PeResult.FAILURE;
		}

		/// <summary>
		/// The default branch handles data records; change-code, deprecated and synonym records are
		/// counted per type. An unlisted type or record type counts 0.
		/// </summary>
		internal static int Count(PeDatabaseInfo db, int objtype, int rectype)
		{
		   switch (rectype)
		   {
		   default:
		   {
		      switch (objtype)
		      {
		      case PeDBtype.PE_DBTYPE_GCS:		// all coordsys, datum, ellipsoid,
		      case PeDBtype.PE_DBTYPE_PCS:		// geoxyz, projection, hv, linear
		      case PeDBtype.PE_DBTYPE_VCS:		// vertical, angular, area units,
		      case PeDBtype.PE_DBTYPE_GEOXYZ:	// prime meridian, geogtran,
		      case PeDBtype.PE_DBTYPE_HVC:		// and transfortions
		      case PeDBtype.PE_DBTYPE_HD:
		      case PeDBtype.PE_DBTYPE_VD:
		      case PeDBtype.PE_DBTYPE_GT:
		      case PeDBtype.PE_DBTYPE_VT:
		      case PeDBtype.PE_DBTYPE_ANGU:
		      case PeDBtype.PE_DBTYPE_LINU:
		      case PeDBtype.PE_DBTYPE_AREAU:
		      case PeDBtype.PE_DBTYPE_PM:
		      case PeDBtype.PE_DBTYPE_SPH:
		         return PeDBbuiltinObject.count(objtype);

		      case PeDBtype.PE_DBTYPE_METAD:
		         return PeDBbuiltinMetadata.count();

		      // Literal value used for the definition-string type in this switch, unlike the named
		      // constant in Index and Search.
		      case 33554432: //defstring
		         return PeDBbuiltinDefstring.count();
		
		      case PeDBtype.PE_DBTYPE_GPROJM:
		         return PeMethList.getSize();
		
		      case PeDBtype.PE_DBTYPE_HTRNM:
		         return PeHTMethList.getSize();
		
		      case PeDBtype.PE_DBTYPE_VTRNM:
		         return PeVTMethList.getSize();
		
		      case PeDBtype.PE_DBTYPE_PROJ:
		         return PeProjList.getSize();
		
		      case PeDBtype.PE_DBTYPE_PARA:
		         return PeParmList.getSize();
		      }
		   }
		   break;

		   case PeDBrectype.PE_DBRECTYPE_CHGCD:
		      return PeDBbuiltinCodechange.count(objtype);

		   case PeDBrectype.PE_DBRECTYPE_DEPRE:
		      return PeDBbuiltinDeprecated.count(objtype);

		   case PeDBrectype.PE_DBRECTYPE_SYN:
		      return PeDBbuiltinSynonym.count(objtype);
		   }
		
		   return 0;
		}

		/// <summary>
		/// Negative n returns null. Only data records get the built-in status flag.
		/// </summary>
		internal static PeFactoryObj Index(PeDatabaseInfo db, int objtype, int rectype, int n)
		{
		   PeFactoryObj obj = null;
		   PeDBbuiltinObject bobj;
		
		   if (n < 0) return null;
		
		   switch (rectype)
		   {
		   case PeDBrectype.PE_DBRECTYPE_CHGCD:
		      obj = PeDBbuiltinCodechange.index(objtype, n);
		      break;
		   
		   case PeDBrectype.PE_DBRECTYPE_DEPRE:
		      obj = PeDBbuiltinDeprecated.index(objtype, n);
		      break;
		  
		   case PeDBrectype.PE_DBRECTYPE_SYN:
		      obj = PeDBbuiltinSynonym.index(objtype, n);
		      break;
		
		   case PeDBrectype.PE_DBRECTYPE_DATA:
		   {
		      switch (objtype)
		      {
		      case PeDBtype.PE_DBTYPE_GCS:
		      case PeDBtype.PE_DBTYPE_PCS:
		      case PeDBtype.PE_DBTYPE_VCS:
		      case PeDBtype.PE_DBTYPE_GEOXYZ:
		      case PeDBtype.PE_DBTYPE_HVC:
		      case PeDBtype.PE_DBTYPE_HD:
		      case PeDBtype.PE_DBTYPE_VD:
		      case PeDBtype.PE_DBTYPE_GT:
		      case PeDBtype.PE_DBTYPE_VT:
		      case PeDBtype.PE_DBTYPE_ANGU:
		      case PeDBtype.PE_DBTYPE_LINU:
		      case PeDBtype.PE_DBTYPE_AREAU:
		      case PeDBtype.PE_DBTYPE_PM:
		      case PeDBtype.PE_DBTYPE_SPH:
		         bobj = PeDBbuiltinObject.index(objtype, n);
		         if (bobj != null) obj = bobj.toObj();
				 break;
             
		      case PeDBtype.PE_DBTYPE_DEFSTRING:
		         obj = PeDBbuiltinDefstring.index(n);
		         break;
		      
		      case PeDBtype.PE_DBTYPE_METAD:
		         obj =  PeDBbuiltinMetadata.index(n);
		         break;
		      }
		   
		      if (obj != null) obj.mHdr.setStatus(PeHeader.PE_HDR_BUILTIN);
		      break;
		   }
		   }
		   return obj;
		}

		internal static PeFactoryObj Search(PeDatabaseInfo db, int objtype, int rectype, PeDatabaseKey key, int keytype)
		{
		   int code;
		   PeFactoryObj obj = null;
		
		   switch (rectype)
		   {
		   case PeDBrectype.PE_DBRECTYPE_CHGCD:
		   {
		      // The key is cast without checking keytype, so change-code searches require a code
		      // key.
		      PeDatabaseKeyCode codekey = (PeDatabaseKeyCode)key;
		      code = codekey.code;
		      obj = PeDBbuiltinCodechange.search(objtype, code, keytype);
		      break;
		   }
		   
		   case PeDBrectype.PE_DBRECTYPE_DEPRE:
		   {
		      // Deprecated records answer only code keys; any other key type yields null.
		      if (keytype == PeDatabase.PE_DBKEY_CODE)
		      {
		         PeDatabaseKeyCode codekey = (PeDatabaseKeyCode)key;
		         code = codekey.code;
		         obj = PeDBbuiltinDeprecated.search(objtype, code);
		      }
		      break;
		   }
		   
		   case PeDBrectype.PE_DBRECTYPE_SYN:
		   {
		      // Synonym records answer only synonym-name or alias keys.
		      if ((keytype == PeDatabase.PE_DBKEY_SYN_NAME) || 
				  (keytype == PeDatabase.PE_DBKEY_SYN_ALIAS) )
		         obj = PeDBbuiltinSynonym.search(objtype, key, keytype);
		      break;
		   }
		   
		   case PeDBrectype.PE_DBRECTYPE_DATA:
		   {
		      switch (objtype)
		      {
		      case PeDBtype.PE_DBTYPE_GCS:
		      case PeDBtype.PE_DBTYPE_PCS:
		      case PeDBtype.PE_DBTYPE_VCS:
		      case PeDBtype.PE_DBTYPE_GEOXYZ:
		      case PeDBtype.PE_DBTYPE_HVC:
		      case PeDBtype.PE_DBTYPE_HD:
		      case PeDBtype.PE_DBTYPE_VD:
		      case PeDBtype.PE_DBTYPE_GT:
		      case PeDBtype.PE_DBTYPE_VT:
		      case PeDBtype.PE_DBTYPE_ANGU:
		      case PeDBtype.PE_DBTYPE_LINU:
		      case PeDBtype.PE_DBTYPE_AREAU:
		      case PeDBtype.PE_DBTYPE_PM:
		      case PeDBtype.PE_DBTYPE_SPH:
		         obj = PeDBbuiltinObject.search(objtype, key, keytype);
		         break;
             
		      case PeDBtype.PE_DBTYPE_DEFSTRING:
		         obj = PeDBbuiltinDefstring.search(key, keytype);
		         break;
		      
		      case PeDBtype.PE_DBTYPE_METAD:
		         obj = PeDBbuiltinMetadata.search(key, keytype);
		         break;
		      }
		   
		      if (obj != null) obj.mHdr.setStatus(PeHeader.PE_HDR_BUILTIN);
		      break;
		   }
		   }
		
		return obj;
		}
	}
}
