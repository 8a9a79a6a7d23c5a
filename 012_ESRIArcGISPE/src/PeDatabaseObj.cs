/*
 * Copies a projection-engine object, given by type and code, from one PeDatabaseInfo to another,
 * and when asked also the objects it points to through its macro codes. The public copy dispatches
 * on type to a private copy_ method per type. Each of these calls copy_generic for the object
 * itself; composite types then call the copy_ methods for each referenced code and copy_metadata
 * for the object's metadata record. Status codes are OR-ed together, so 0 means every step
 * succeeded and any nonzero step leaves the result nonzero.
 */
namespace ESRI.ArcGIS.PE
{
	public class PeDatabaseObj
	{
		
		/// <summary>
		/// Mutable holder that lets copy_generic return the located object alongside its int
		/// status, so the caller can read the referenced codes from it.
		/// </summary>
		private class ObjPtr
		{
			internal PeFactoryObj obj;
			internal ObjPtr()
			{
				obj = null;
			}
		}
		
		/// <summary>
		/// Looks the code up in dbout first and returns 0 without touching dbinp if it is already
		/// there. Otherwise it reads the object from dbinp, returning -1 if absent, and adds it to
		/// dbout, returning Addrec's status. In both success paths p.obj holds the object, so
		/// callers still walk its references even when the object itself was already present.
		/// </summary>
		private static int copy_generic(ObjPtr p, PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, int objtype)
		{
			PeDatabaseKeyCode key = new PeDatabaseKeyCode(code);
			
			p.obj = dbout.Search(objtype, 1, key, 1);
			if (p.obj != null)
			{
				return 0;
			}
			
			p.obj = dbinp.Search(objtype, 1, key, 1);
			if (p.obj == null)
			{
				return - 1;
			}
			
			return dbout.Addrec(objtype, 1, p.obj);
		}
		
		/// <summary>
		/// Resolves a code that may name either a geographic or a projected coordinate system: the
		/// two type constants are added to form one mask, getMask reports which of them the code's
		/// range belongs to, and any other answer returns -1.
		/// </summary>
		private static int copy_coordsys(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			// A code of 0 is an empty reference and counts as success, which lets callers pass
			// unset macro fields straight through.
			if (code == 0)
				return 0;
			
			int mask = PeFactoryCodeRanges.getMask(PeDefs.PE_TYPE_GEOGCS + PeDefs.PE_TYPE_PROJCS, code);
			
			if (mask == PeDefs.PE_TYPE_GEOGCS)
				return copy_geogcs(dbinp, dbout, code, recurse);
			else if (mask == PeDefs.PE_TYPE_PROJCS)
				return copy_projcs(dbinp, dbout, code, recurse);
			else
				return - 1;
		}
		
		/// <summary>
		/// Same routing as copy_coordsys, choosing between a datum and a vertical datum by code
		/// range.
		/// </summary>
		private static int copy_hvdatum(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			int mask = PeFactoryCodeRanges.getMask(PeDefs.PE_TYPE_DATUM + PeDefs.PE_TYPE_VDATUM, code);
			
			if (mask == PeDefs.PE_TYPE_DATUM)
				return copy_datum(dbinp, dbout, code, recurse);
			else if (mask == PeDefs.PE_TYPE_VDATUM)
				return copy_vdatum(dbinp, dbout, code, recurse);
			else
				return - 1;
		}
		/// <summary>
		/// Unlike the other composite copies here, the datum, prime meridian and angular unit are
		/// followed whenever the object was found or added, whatever recurse says; recurse is only
		/// passed on to copy_datum.
		/// </summary>
		private static int copy_geogcs(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_GEOGCS);
			
			if (rc == 0)
			{
				PeFactoryObjGeogcs gp = (PeFactoryObjGeogcs) in_Renamed.obj;
				// Each dependency step is OR-ed in: for example 0 | -1 gives -1, and later
				// successes cannot clear it, but every step is still attempted.
				rc |= copy_datum(dbinp, dbout, gp.mMacroDatum, recurse);
				rc |= copy_primem(dbinp, dbout, gp.mMacroPrimem, recurse);
				rc |= copy_angunit(dbinp, dbout, gp.mMacroAngunit, recurse);
				// Metadata is keyed by the object's own header code and type and is copied without
				// recursion. A missing metadata record in dbinp makes this step return -1, so the
				// whole call reports failure even though the object was added.
				rc |= copy_metadata(dbinp, dbout, gp.mHdr.getCode(), PeDefs.PE_TYPE_GEOGCS, false);
			}
			
			return rc;
		}
		private static int copy_projcs(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_PROJCS);
			
			// Referenced objects are copied only when recurse is set and the projected system
			// itself was found or added; the geographic system is then copied with the same flag,
			// so its datum chain follows too.
			if (recurse && rc == 0)
			{
				PeFactoryObjProjcs gp = (PeFactoryObjProjcs) in_Renamed.obj;
				rc |= copy_geogcs(dbinp, dbout, gp.mMacroGeogcs, recurse);
				rc |= copy_linunit(dbinp, dbout, gp.mMacroLinunit, recurse);
				rc |= copy_metadata(dbinp, dbout, gp.mHdr.getCode(), PeDefs.PE_TYPE_PROJCS, false);
			}
			
			return rc;
		}
		
		private static int copy_vertcs(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_VERTCS);
			
			if (recurse && rc == 0)
			{
				PeFactoryObjVertcs gp = (PeFactoryObjVertcs) in_Renamed.obj;
				rc |= copy_hvdatum(dbinp, dbout, gp.mMacroHVDatum, recurse);
				rc |= copy_linunit(dbinp, dbout, gp.mMacroLinunit, recurse);
				rc |= copy_metadata(dbinp, dbout, gp.mHdr.getCode(), PeDefs.PE_TYPE_VERTCS, false);
			}
			
			return rc;
		}
		
		private static int copy_geoxyzcs(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_GEOXYZCS);
			
			if (recurse && rc == 0)
			{
				PeFactoryObjGeoxyzcs gp = (PeFactoryObjGeoxyzcs) in_Renamed.obj;
				rc |= copy_geogcs(dbinp, dbout, gp.mMacroGeogcs, recurse);
				rc |= copy_linunit(dbinp, dbout, gp.mMacroLinunit, recurse);
				rc |= copy_metadata(dbinp, dbout, gp.mHdr.getCode(), PeDefs.PE_TYPE_GEOXYZCS, false);
			}
			
			return rc;
		}
		
		private static int copy_hvcoordsys(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_HVCOORDSYS);
			
			if (recurse && rc == 0)
			{
				PeFactoryObjHVCoordsys gp = (PeFactoryObjHVCoordsys) in_Renamed.obj;
				// The mMacroCoordsys code may name a geographic or projected system, so it is
				// routed through copy_coordsys.
				rc |= copy_coordsys(dbinp, dbout, gp.mMacroCoordsys, recurse);
				rc |= copy_vertcs(dbinp, dbout, gp.mMacroVertcs, recurse);
				rc |= copy_metadata(dbinp, dbout, gp.mHdr.getCode(), PeDefs.PE_TYPE_HVCOORDSYS, false);
			}
			
			return rc;
		}
		
		private static int copy_datum(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_DATUM);
			
			if (recurse && rc == 0)
			{
				PeFactoryObjDatum gp = (PeFactoryObjDatum) in_Renamed.obj;
				// Datums carry no metadata step here; only the spheroid is followed.
				rc |= copy_spheroid(dbinp, dbout, gp.mMacroSpheroid, recurse);
			}
			
			return rc;
		}
		
		/// <summary>
		/// Leaf type: nothing is referenced, so recurse is ignored.
		/// </summary>
		private static int copy_vdatum(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_VDATUM);
			
			return rc;
		}
		
		private static int copy_geogtran(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_GEOGTRAN);
			
			if (recurse && rc == 0)
			{
				PeFactoryObjGeogtran gp = (PeFactoryObjGeogtran) in_Renamed.obj;
				// Both geographic systems referenced by the transformation are copied; a zero code
				// on either side is skipped.
				rc |= copy_geogcs(dbinp, dbout, gp.mMacroGeogcs1, recurse);
				rc |= copy_geogcs(dbinp, dbout, gp.mMacroGeogcs2, recurse);
				rc |= copy_metadata(dbinp, dbout, gp.mHdr.getCode(), PeDefs.PE_TYPE_GEOGTRAN, false);
			}
			
			return rc;
		}
		
		private static int copy_verttran(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_VERTTRAN);
			
			if (recurse && rc == 0)
			{
				PeFactoryObjVerttran gp = (PeFactoryObjVerttran) in_Renamed.obj;
				rc |= copy_coordsys(dbinp, dbout, gp.mMacroCoordsys, recurse);
				rc |= copy_vertcs(dbinp, dbout, gp.mMacroVertcs1, recurse);
				rc |= copy_vertcs(dbinp, dbout, gp.mMacroVertcs2, recurse);
				rc |= copy_metadata(dbinp, dbout, gp.mHdr.getCode(), PeDefs.PE_TYPE_VERTTRAN, false);
			}
			
			return rc;
		}
		
		private static int copy_angunit(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_ANGUNIT);
			
			return rc;
		}
		
		/// <summary>
		/// Has no zero-code check, so a code of 0 is passed to copy_generic and looked up like any
		/// other code.
		/// </summary>
		private static int copy_linunit(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_LINUNIT);
			
			if (recurse && rc == 0)
			{
				PeFactoryObjLinunit gp = (PeFactoryObjLinunit) in_Renamed.obj;
				// Linear and area units reference each other through mRefcode; passing false here
				// stops the chain after one step, so the pair cannot recurse back and forth.
				rc |= copy_areaunit(dbinp, dbout, gp.mRefcode, false);
			}
			
			return rc;
		}
		
		private static int copy_areaunit(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_AREAUNIT);
			
			if (recurse && rc == 0)
			{
				PeFactoryObjAreaunit gp = (PeFactoryObjAreaunit) in_Renamed.obj;
				rc |= copy_linunit(dbinp, dbout, gp.mRefcode, false);
			}
			
			return rc;
		}
		
		private static int copy_primem(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_PRIMEM);
			
			return rc;
		}
		
		private static int copy_spheroid(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, bool recurse)
		{
			if (code == 0)
				return 0;
			
			ObjPtr in_Renamed = new ObjPtr();
			int rc = copy_generic(in_Renamed, dbinp, dbout, code, PeDefs.PE_TYPE_SPHEROID);
			
			return rc;
		}
		
		/// <summary>
		/// Copies the metadata record for (objtype, code) using a type-and-code key, in the same
		/// order as copy_generic: an existing record in dbout returns 0, a record absent from dbinp
		/// returns -1, and otherwise Addrec's status is returned.
		/// </summary>
		private static int copy_metadata(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int code, int objtype, bool recurse)
		{
			if (code == 0)
				return 0;
			/* Check the output just in case this was called with some unusual combination */
			ObjPtr out_Renamed = new ObjPtr();
			
			PeDatabaseKeyTypeCode key = new PeDatabaseKeyTypeCode(objtype, code);
			
			out_Renamed.obj = dbout.Search(PeDefs.PE_TYPE_METADATA, 1, key, 3);
			if (out_Renamed.obj != null)
			{
				return 0;
			}
			
			out_Renamed.obj = dbinp.Search(PeDefs.PE_TYPE_METADATA, 1, key, 3);
			if (out_Renamed.obj == null)
			{
				return - 1;
			}
			
			int rc = dbout.Addrec(PeDefs.PE_TYPE_METADATA, 1, out_Renamed.obj);
			if (recurse && rc == 0)
			{
				switch (objtype)
				{
					
					case PeDefs.PE_TYPE_GEOGCS: 
						rc |= copy_geogcs(dbinp, dbout, code, false);
						break;
					
					case PeDefs.PE_TYPE_PROJCS: 
						rc |= copy_projcs(dbinp, dbout, code, false);
						break;
					
					case PeDefs.PE_TYPE_VERTCS: 
						rc |= copy_vertcs(dbinp, dbout, code, false);
						break;
					
					case PeDefs.PE_TYPE_GEOXYZCS: 
						rc |= copy_geoxyzcs(dbinp, dbout, code, false);
						break;
					
					case PeDefs.PE_TYPE_HVCOORDSYS:
						rc |= copy_hvcoordsys(dbinp, dbout, code, false);
						break;
					
					case PeDefs.PE_TYPE_GEOGTRAN: 
						rc |= copy_geogtran(dbinp, dbout, code, false);
						break;
					
					case PeDefs.PE_TYPE_VERTTRAN: 
						rc |= copy_verttran(dbinp, dbout, code, false);
						break;
				}
			}
			
			return rc;
		}
		
		/// <summary>
		/// Entry point that dispatches on objtype. With recurse false only the named object is
		/// copied, except that geographic systems still bring in their datum, prime meridian,
		/// angular unit and metadata.
		/// </summary>
		public static int copy(PeDatabaseInfo dbinp, PeDatabaseInfo dbout, int objtype, int code, bool recurse)
		{
			switch (objtype)
			{
				
				case PeDefs.PE_TYPE_GEOGCS: 
					return copy_geogcs(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_PROJCS: 
					return copy_projcs(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_VERTCS: 
					return copy_vertcs(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_GEOXYZCS: 
					return copy_geoxyzcs(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_HVCOORDSYS:
					return copy_hvcoordsys(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_DATUM: 
					return copy_datum(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_VDATUM: 
					return copy_vdatum(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_GEOGTRAN: 
					return copy_geogtran(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_VERTTRAN: 
					return copy_verttran(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_ANGUNIT: 
					return copy_angunit(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_LINUNIT: 
					return copy_linunit(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_AREAUNIT: 
					return copy_areaunit(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_PRIMEM: 
					return copy_primem(dbinp, dbout, code, recurse);
				
				case PeDefs.PE_TYPE_SPHEROID:
					return copy_spheroid(dbinp, dbout, code, recurse);
				
				// Types with no copy routine here, metadata among them, return -1.
				default: 
					return - 1;
				
			}
		}
	}
}
