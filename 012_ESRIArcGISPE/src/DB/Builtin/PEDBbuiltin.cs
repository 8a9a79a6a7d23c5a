/*
 * Serves the spatial reference tables compiled into the library as a database that can only be
 * read. Open stamps fixed mode bits, a narrowed mask and version numbers onto the caller's
 * PeDatabaseInfo, and every write operation answers -1. Count, Index and Search share one
 * dispatch. The record type picks the code-change, deprecated or synonym tables. For object
 * records, the object type then picks the built-in object, definition-string or metadata table.
 * Index and Search stamp object records with PE_STATUS_CODE before handing them back.
 */
using System;

using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	class PeDBbuiltin
	{
		/// <summary>
		/// Open ANDs dbMask with this, so after Open, Mask can only report bits that are also set
		/// here.
		/// </summary>
		private const int BUILTIN_MASK = 125370367;
		
		/// <summary>
		/// Returns -1 and leaves db untouched when bit 1 of dbMode is set. Otherwise it sets bits 8
		/// and 4, clears bits 16 and 32, narrows the mask, sets dbVerMajor, dbVerMinor and
		/// dbVerRelease to 10, 1 and 0, and returns 0.
		/// </summary>
		internal static int Open(PeDatabaseInfo db)
		{
		   if ((db.dbMode & 1) != 0) return (-1);
		
		   //
		   // Always open spatial reference database as read-only
		   //
		   db.dbMode |= 8;
		   db.dbMode |= 4;
		   db.dbMode &= ~16;
		   db.dbMode &= ~32;
		   db.dbMask &= BUILTIN_MASK;
		   db.dbVerMajor = 10;
		   db.dbVerMinor = 1;
		   db.dbVerRelease = 0;
		   return 0;
		}

		/// <summary>
		/// Open allocates nothing, so there is nothing to release here.
		/// </summary>
		internal static void Close(PeDatabaseInfo db)
		{
		}

		/// <summary>
		/// Reports dbMask, which after Open holds only bits that BUILTIN_MASK also has.
		/// </summary>
		internal static int Mask(PeDatabaseInfo db)
		{
		   return db.dbMask;
		}

		/// <summary>
		/// Create, Delete, Flush and the three record writers below all return -1, so the built-in
		/// tables cannot be changed through this class.
		/// </summary>
		internal static int Create(PeDatabaseInfo db, int objtype, int rectype)
		{
		   return (-1);
		}
		
		internal static int Delete(PeDatabaseInfo db, int objtype, int rectype)
		{
		   return (-1);
		}

		internal static int Flush(PeDatabaseInfo db, int objtype, int rectype)
		{
		   return (-1);
		}
		
		internal static int Addrec(PeDatabaseInfo db, int objtype, int rectype, PeFactoryObj obj)
		{
		   return (-1);
		}

		internal static int Updrec(PeDatabaseInfo db, int objtype, int rectype, PeFactoryObj obj)
		{
		   return (-1);
		}

		internal static int Delrec(PeDatabaseInfo db, int objtype, int rectype, PeDatabaseKey key)
		{
		   return (-1);
		}

		/// <summary>
		/// Any rectype other than the code-change, deprecated and synonym kinds counts objects by
		/// objtype. An objtype with no case here leaves the switch and yields 0.
		/// </summary>
		internal static int Count(PeDatabaseInfo db, int objtype, int rectype)
		{
		   switch (rectype)
		   {
		   default:
		   {
		      switch (objtype)
		      {
		      case PeDefs.PE_TYPE_GEOGCS:		// all coordsys, datum, ellipsoid,
		      case PeDefs.PE_TYPE_PROJCS:		// geoxyz, projection, hv, linear
		      case PeDefs.PE_TYPE_VERTCS:		// vertical, angular, area units,
		      case PeDefs.PE_TYPE_GEOXYZCS:	// prime meridian, geogtran,
		      case PeDefs.PE_TYPE_HVCOORDSYS:		// and transfortions
		      case PeDefs.PE_TYPE_DATUM:
		      case PeDefs.PE_TYPE_VDATUM:
		      case PeDefs.PE_TYPE_GEOGTRAN:
		      case PeDefs.PE_TYPE_VERTTRAN:
		      case PeDefs.PE_TYPE_ANGUNIT:
		      case PeDefs.PE_TYPE_LINUNIT:
		      case PeDefs.PE_TYPE_AREAUNIT:
		      case PeDefs.PE_TYPE_PRIMEM:
		      case PeDefs.PE_TYPE_SPHEROID:
		         return PeDBbuiltinObject.count(objtype);

		      case PeDefs.PE_TYPE_METADATA:
		         return PeDBbuiltinMetadata.count();

		      case 33554432: //defstring
		         return PeDBbuiltinDefstring.count();
		
		      case PeDefs.PE_TYPE_METHOD:
		         return PeMethList.getSize();
		
		      case PeDefs.PE_TYPE_HTMETHOD:
		         return PeHTMethList.getSize();
		
		      case PeDefs.PE_TYPE_VTMETHOD:
		         return PeVTMethList.getSize();
		
		      case PeDefs.PE_TYPE_PROJECTION:
		         return PeProjList.getSize();
		
		      case PeDefs.PE_TYPE_PARAMETER:
		         return PeParmList.getSize();
		      }
		   }
		   break;

		   case PeDatabase.DB_REC_CHG:
		      return PeDBbuiltinCodechange.count(objtype);

		   case PeDatabase.DB_REC_DEP:
		      return PeDBbuiltinDeprecated.count(objtype);

		   case PeDatabase.DB_REC_SYN:
		      return PeDBbuiltinSynonym.count(objtype);
		   }
		
		   return 0;
		}

		/// <summary>
		/// Returns record n, counted from zero, or null. Null also comes back for negative n and
		/// for a rectype or objtype with no case here.
		/// </summary>
		internal static PeFactoryObj Index(PeDatabaseInfo db, int objtype, int rectype, int n)
		{
		   PeFactoryObj obj = null;
		   PeDBbuiltinObject bobj;
		
		   if (n < 0) return null;
		
		   switch (rectype)
		   {
		   case PeDatabase.DB_REC_CHG:
		      obj = PeDBbuiltinCodechange.index(objtype, n);
		      break;
		   
		   case PeDatabase.DB_REC_DEP:
		      obj = PeDBbuiltinDeprecated.index(objtype, n);
		      break;
		  
		   case PeDatabase.DB_REC_SYN:
		      obj = PeDBbuiltinSynonym.index(objtype, n);
		      break;
		
		   case PeDatabase.DB_REC_OBJ:
		   {
		      switch (objtype)
		      {
		      case PeDefs.PE_TYPE_GEOGCS:
		      case PeDefs.PE_TYPE_PROJCS:
		      case PeDefs.PE_TYPE_VERTCS:
		      case PeDefs.PE_TYPE_GEOXYZCS:
		      case PeDefs.PE_TYPE_HVCOORDSYS:
		      case PeDefs.PE_TYPE_DATUM:
		      case PeDefs.PE_TYPE_VDATUM:
		      case PeDefs.PE_TYPE_GEOGTRAN:
		      case PeDefs.PE_TYPE_VERTTRAN:
		      case PeDefs.PE_TYPE_ANGUNIT:
		      case PeDefs.PE_TYPE_LINUNIT:
		      case PeDefs.PE_TYPE_AREAUNIT:
		      case PeDefs.PE_TYPE_PRIMEM:
		      case PeDefs.PE_TYPE_SPHEROID:
		         bobj = PeDBbuiltinObject.index(objtype, n);
		         // A null built-in entry stays null instead of being converted.
		         if (bobj != null) obj = bobj.toObj();
				 break;
             
		      case PeDefs.PE_TYPE_DEFSTRING:
		         obj = PeDBbuiltinDefstring.index(n);
		         break;
		      
		      case PeDefs.PE_TYPE_METADATA:
		         obj =  PeDBbuiltinMetadata.index(n);
		         break;
		      }
		   
		      // Only object records get the status stamp; code-change, deprecated and synonym
		      // records come back exactly as their tables return them.
		      if (obj != null) obj.mHdr.setStatus(PeDefs.PE_STATUS_CODE);
		      break;
		   }
		   }
		   return obj;
		}

		/// <summary>
		/// Each record kind accepts only certain key types. Deprecated records need DB_KEY_CODE,
		/// and synonym records need one of the two synonym key types; any other key type there
		/// gives null.
		/// </summary>
		internal static PeFactoryObj Search(PeDatabaseInfo db, int objtype, int rectype, PeDatabaseKey key, int keytype)
		{
		   int code;
		   PeFactoryObj obj = null;
		
		   switch (rectype)
		   {
		   case PeDatabase.DB_REC_CHG:
		   {
		      // This branch casts without checking keytype, so key must be a PeDatabaseKeyCode or
		      // the cast throws InvalidCastException. keytype is passed on to the table search.
		      PeDatabaseKeyCode codekey = (PeDatabaseKeyCode)key;
		      code = codekey.code;
		      obj = PeDBbuiltinCodechange.search(objtype, code, keytype);
		      break;
		   }
		   
		   case PeDatabase.DB_REC_DEP:
		   {
		      if (keytype == PeDatabase.DB_KEY_CODE)
		      {
		         PeDatabaseKeyCode codekey = (PeDatabaseKeyCode)key;
		         code = codekey.code;
		         obj = PeDBbuiltinDeprecated.search(objtype, code);
		      }
		      break;
		   }
		   
		   case PeDatabase.DB_REC_SYN:
		   {
		      if ((keytype == PeDatabase.DB_KEY_SYNONYM_S) || 
				  (keytype == PeDatabase.DB_KEY_SYNONYM_A) )
		         obj = PeDBbuiltinSynonym.search(objtype, key, keytype);
		      break;
		   }
		   
		   case PeDatabase.DB_REC_OBJ:
		   {
		      switch (objtype)
		      {
		      case PeDefs.PE_TYPE_GEOGCS:
		      case PeDefs.PE_TYPE_PROJCS:
		      case PeDefs.PE_TYPE_VERTCS:
		      case PeDefs.PE_TYPE_GEOXYZCS:
		      case PeDefs.PE_TYPE_HVCOORDSYS:
		      case PeDefs.PE_TYPE_DATUM:
		      case PeDefs.PE_TYPE_VDATUM:
		      case PeDefs.PE_TYPE_GEOGTRAN:
		      case PeDefs.PE_TYPE_VERTTRAN:
		      case PeDefs.PE_TYPE_ANGUNIT:
		      case PeDefs.PE_TYPE_LINUNIT:
		      case PeDefs.PE_TYPE_AREAUNIT:
		      case PeDefs.PE_TYPE_PRIMEM:
		      case PeDefs.PE_TYPE_SPHEROID:
		         obj = PeDBbuiltinObject.search(objtype, key, keytype);
		         break;
             
		      case PeDefs.PE_TYPE_DEFSTRING:
		         obj = PeDBbuiltinDefstring.search(key, keytype);
		         break;
		      
		      case PeDefs.PE_TYPE_METADATA:
		         obj = PeDBbuiltinMetadata.search(key, keytype);
		         break;
		      }
		   
		      if (obj != null) obj.mHdr.setStatus(PeDefs.PE_STATUS_CODE);
		      break;
		   }
		   }
		
		return obj;
		}
	}
}
