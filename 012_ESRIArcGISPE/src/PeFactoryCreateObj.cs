/*
 * Turns factory descriptor objects into projection-engine objects. The entry point, create, first
 * tries to parse the descriptor's WKT for its header type. If there is no WKT or parsing yields
 * null, createObject dispatches on the type to a builder for that type. Compound builders obtain
 * each part by passing its type and stored macro code to PeFactoryCreate.create. Parameter arrays
 * are rebuilt slot by slot from code/value pairs. Methods, projections and parameters are not
 * assembled from fields; they are fetched from their lists by header code.
 */
namespace ESRI.ArcGIS.PE
{    
	using System;
    
	internal class PeFactoryCreateObj
	{
		/// <summary>
		/// Builds a geographic system from a datum, a prime meridian and an angular unit, each
		/// fetched by macro code. obj must really be a PeFactoryObjGeogcs, or the cast throws
		/// InvalidCastException.
		/// </summary>
		internal static PeGeogcs createGeogcs(PeFactoryObj obj)
		{
			PeFactoryObjGeogcs o = (PeFactoryObjGeogcs)obj;
			PeDatum dat = (PeDatum)PeFactoryCreate.create(PeDefs.PE_TYPE_DATUM,o.mMacroDatum);
			PePrimem prm = (PePrimem)PeFactoryCreate.create(PeDefs.PE_TYPE_PRIMEM,o.mMacroPrimem);
			PeAngunit anu = (PeAngunit)PeFactoryCreate.create(PeDefs.PE_TYPE_ANGUNIT,o.mMacroAngunit);

			PeGeogcs gcs = PeGeogcs.fromArgs(o.mHdr.getName(),dat,prm,anu);

			return gcs;
		}	
		/// <summary>
		/// Resolves the geographic system, projection and linear unit by macro code, then rebuilds
		/// the parameters before calling PeProjcs.fromArgs.
		/// </summary>
		internal static PeProjcs createProjcs(PeFactoryObj obj)
		{
			PeFactoryObjProjcs o = (PeFactoryObjProjcs)obj;
			PeGeogcs gcs = (PeGeogcs)PeFactoryCreate.create(PeDefs.PE_TYPE_GEOGCS,o.mMacroGeogcs);
			PeProjection prj = (PeProjection)PeFactoryCreate.create(PeDefs.PE_TYPE_PROJECTION,o.mMacroProjection);
			PeLinunit lin = (PeLinunit)PeFactoryCreate.create(PeDefs.PE_TYPE_LINUNIT,o.mMacroLinunit);
			PeParameter[] prs = new PeParameter[PeDefs.PE_PARM_MAX];

			// Slot positions are kept: prs[i] comes only from mParams[i], so a gap in mParams
			// stays a null gap at the same index. mParams must have at least PE_PARM_MAX entries,
			// or the indexing throws.
			for (int i=0;i<PeDefs.PE_PARM_MAX;i++)
			{
				if (o.mParams[i]!=null)
                {
					prs[i] = PeParmList.getParameter(o.mParams[i].mCode,o.mParams[i].mValue);
                }
				else
                {
					prs[i] = null;
                }
			}
			PeProjcs prc = PeProjcs.fromArgs(o.mHdr.getName(),gcs,prj,prs,lin);

			return prc;
		}	
		/// <summary>
		/// Uses the same slot-preserving parameter copy as createProjcs, but around a
		/// horizontal-vertical datum and a linear unit, with no geographic system.
		/// </summary>
		internal static PeVertcs createVertcs(PeFactoryObj obj)
		{
			PeFactoryObjVertcs o = (PeFactoryObjVertcs)obj;
			PeHVDatum hvd = (PeHVDatum)PeFactoryCreate.create(PeDefs.PE_TYPE_HVDATUM,o.mMacroHVDatum);
			PeLinunit lin = (PeLinunit)PeFactoryCreate.create(PeDefs.PE_TYPE_LINUNIT,o.mMacroLinunit);
			PeParameter[] prs = new PeParameter[PeDefs.PE_PARM_MAX];

			for (int i=0;i<PeDefs.PE_PARM_MAX;i++)
			{
				if (o.mParams[i]!=null)
                {
					prs[i] = PeParmList.getParameter(o.mParams[i].mCode,o.mParams[i].mValue);
                }
				else
                {
					prs[i] = null;
                }
			}
			PeVertcs vrt = PeVertcs.fromArgs(o.mHdr.getName(),hvd,prs,lin);

			return vrt;
		}	
		/// <summary>
		/// Pairs a coordinate system with a vertical system, each fetched by its own macro code.
		/// </summary>
		internal static PeHVCoordsys createHVCoordsys(PeFactoryObj obj)
		{
			PeFactoryObjHVCoordsys o = (PeFactoryObjHVCoordsys)obj;
			PeCoordsys crs = (PeCoordsys)PeFactoryCreate.create(PeDefs.PE_TYPE_COORDSYS,o.mMacroCoordsys);
			PeVertcs vrt = (PeVertcs)PeFactoryCreate.create(PeDefs.PE_TYPE_VERTCS,o.mMacroVertcs);

			PeHVCoordsys hvc = PeHVCoordsys.fromArgs(o.mHdr.getName(),crs,vrt);

			return hvc;
		}	
		/// <summary>
		/// Only the header name and a spheroid fetched by macro code go into the datum; no other
		/// descriptor field is read.
		/// </summary>
		internal static PeDatum createDatum(PeFactoryObj obj)
		{
			PeFactoryObjDatum o = (PeFactoryObjDatum)obj;
			PeSpheroid sph = (PeSpheroid)PeFactoryCreate.create(PeDefs.PE_TYPE_SPHEROID,o.mMacroSpheroid);
			PeDatum dat = PeDatum.fromArgs(o.mHdr.getName(),sph);

			return dat;
		}	
		/// <summary>
		/// Only the header name is read to build the vertical datum.
		/// </summary>
		internal static PeVDatum createVDatum(PeFactoryObj obj)
		{
			PeFactoryObjVDatum o = (PeFactoryObjVDatum)obj;
			PeVDatum vdt = PeVDatum.fromArgs(o.mHdr.getName());
			
			return vdt;
		}	
		/// <summary>
		/// Builds a transformation between two geographic systems using a method fetched by macro
		/// code and parameters copied as in createProjcs.
		/// </summary>
		internal static PeGeogtran createGeogtran(PeFactoryObj obj)
		{
			PeFactoryObjGeogtran o = (PeFactoryObjGeogtran)obj;
			PeGeogcs gcs1 = (PeGeogcs)PeFactoryCreate.create(PeDefs.PE_TYPE_GEOGCS,o.mMacroGeogcs1);
			PeGeogcs gcs2 = (PeGeogcs)PeFactoryCreate.create(PeDefs.PE_TYPE_GEOGCS,o.mMacroGeogcs2);
			PeMethod mth = (PeMethod)PeFactoryCreate.create(PeDefs.PE_TYPE_METHOD,o.mMacroMethod);
			PeParameter[] prs = new PeParameter[PeDefs.PE_PARM_MAX];

			for (int i=0;i<PeDefs.PE_PARM_MAX;i++)
			{
				if (o.mParams[i]!=null)
                {
					prs[i] = PeParmList.getParameter(o.mParams[i].mCode,o.mParams[i].mValue);
                }
				else
                {
					prs[i] = null;
                }
			}
			// A dataset name targets the last parameter slot. If mParams left that slot empty, a
			// parameter is looked up by the dataset name. Whatever then sits in the slot is
			// renamed to the dataset, even a parameter that came from mParams. If the lookup
			// yields null, the slot stays null and no rename happens.
			if (o.mDataset!=null)
			{
				if (prs[PeDefs.PE_PARM_MAX-1]==null)
				{
					prs[PeDefs.PE_PARM_MAX-1] = PeParmList.getParameter(o.mDataset);

				}
				if (prs[PeDefs.PE_PARM_MAX-1]!=null)
				{
					prs[PeDefs.PE_PARM_MAX-1].setName(o.mDataset);
				}
			}

			PeGeogtran gtr = PeGeogtran.fromArgs(o.mHdr.getName(),gcs1,gcs2,mth,prs);

			return gtr;
		}	
		/// <summary>
		/// Builds a vertical transformation between two vertical systems with a vertical method and
		/// an optional coordinate system. Parameters and the dataset are handled exactly as in
		/// createGeogtran.
		/// </summary>
		internal static PeVerttran createVerttran(PeFactoryObj obj)
		{
			PeFactoryObjVerttran o = (PeFactoryObjVerttran)obj;
			PeCoordsys crd = null;
			PeVertcs vrt1 = (PeVertcs)PeFactoryCreate.create(PeDefs.PE_TYPE_VERTCS,o.mMacroVertcs1);
			PeVertcs vrt2 = (PeVertcs)PeFactoryCreate.create(PeDefs.PE_TYPE_VERTCS,o.mMacroVertcs2);
			PeVTMethod mvt = (PeVTMethod)PeFactoryCreate.create(PeDefs.PE_TYPE_VTMETHOD,o.mMacroVTMethod);
			PeParameter[] prs = new PeParameter[PeDefs.PE_PARM_MAX];

			for (int i=0;i<PeDefs.PE_PARM_MAX;i++)
			{
				if (o.mParams[i]!=null)
                {
					prs[i] = PeParmList.getParameter(o.mParams[i].mCode,o.mParams[i].mValue);
                }
				else
                {
					prs[i] = null;
                }
			}
			// As in createGeogtran, getParameter may return null for an unknown dataset, so the
			// name is set only when a parameter exists.
			if (o.mDataset!=null)
			{
				if (prs[PeDefs.PE_PARM_MAX-1]==null)
                {
					prs[PeDefs.PE_PARM_MAX-1] = PeParmList.getParameter(o.mDataset);
                }
				if (prs[PeDefs.PE_PARM_MAX-1]!=null)
				{
					prs[PeDefs.PE_PARM_MAX-1].setName(o.mDataset);
				}
			}

			// A macro code of 0 means no coordinate system, so crd stays null and fromArgs
			// receives null for it.
			if (o.mMacroCoordsys!=0)
            {
				crd = (PeCoordsys)PeFactoryCreate.create(PeDefs.PE_TYPE_COORDSYS,o.mMacroCoordsys);
            }

			PeVerttran vtr = PeVerttran.fromArgs(o.mHdr.getName(),crd,vrt1,vrt2,mvt,prs);

			return vtr;
		}	
		/// <summary>
		/// An angular unit is built from name, display text, plural, abbreviation and factor.
		/// Unlike linear and area units, no reference code is applied.
		/// </summary>
		internal static PeAngunit createAngunit(PeFactoryObj obj)
		{
			PeFactoryObjAngunit o = (PeFactoryObjAngunit)obj;
			PeAngunit anu = PeAngunit.fromArgs(o.mHdr.getName(),o.mDisplay,o.mPlural,o.mAbbr,o.mFactor);
			
			return anu;
		}	
		internal static PeLinunit createLinunit(PeFactoryObj obj)
		{
			PeFactoryObjLinunit o = (PeFactoryObjLinunit)obj;
			PeLinunit lin = PeLinunit.fromArgs(o.mHdr.getName(),o.mDisplay,o.mPlural,o.mAbbr,o.mFactor);

			// The null check keeps a failed fromArgs from throwing here. Only a created unit
			// receives the reference code, with the three trailing arguments passed as null.
			if (lin!=null)
            {
				lin.setRefcode(o.mRefcode,null,null,null);
            }

			return lin;
		}	
		internal static PeAreaunit createAreaunit(PeFactoryObj obj)
		{
			PeFactoryObjAreaunit o = (PeFactoryObjAreaunit)obj;
			PeAreaunit await = PeAreaunit.fromArgs(o.mHdr.getName(),o.mDisplay,o.mPlural,o.mAbbr,o.mFactor);

			// Uses the same guarded reference-code step as createLinunit.
			if (await!=null)
            {
				await.setRefcode(o.mRefcode,null,null,null);
            }

			return await;
		}	
		internal static PePrimem createPrimem(PeFactoryObj obj)
		{
			PeFactoryObjPrimem o = (PeFactoryObjPrimem)obj;
			PePrimem prm = PePrimem.fromArgs(o.mHdr.getName(),o.mLongitude);

			return prm;
		}	
		internal static PeSpheroid createSpheroid(PeFactoryObj obj)
		{
			PeFactoryObjSpheroid o = (PeFactoryObjSpheroid)obj;
			PeSpheroid sph = PeSpheroid.fromArgs(o.mHdr.getName(),o.mAxis,o.mFlattening);

			return sph;
		}	
		/// <summary>
		/// All four bounds, the prime meridian and the factor are set on a fresh extent before
		/// fromArgs receives it, along with accuracy and area code.
		/// </summary>
		internal static PeMetadata createMetadata(PeFactoryObj obj)
		{
			PeFactoryObjMetadata o = (PeFactoryObjMetadata)obj;
			PeGCSExtent ext = new PeGCSExtent();

			ext.setSLat(o.mSlat);
			ext.setNLat(o.mNlat);
			ext.setLLon(o.mLlon);
			ext.setRLon(o.mRlon);
			ext.setPrimem(o.mPrimem);
			ext.setFactor(o.mFactor);

			PeMetadata met = PeMetadata.fromArgs(o.mHdr.getName(),ext,o.mAccuracy,o.mAreacode);

			return met;
		}	
		/// <summary>
		/// This and the four methods after it read nothing from obj but the header code and return
		/// the list lookup's result as is.
		/// </summary>
		internal static PeMethod createMethod(PeFactoryObj obj)
		{
			PeMethod mth = PeMethList.getMethod(obj.mHdr.getCode());

			return mth;
		}	
		internal static PeHTMethod createHTMethod(PeFactoryObj obj)
		{
			PeHTMethod mth = PeHTMethList.getHTMethod(obj.mHdr.getCode());

			return mth;
		}	
		internal static PeVTMethod createVTMethod(PeFactoryObj obj)
		{
			PeVTMethod mth = PeVTMethList.getVTMethod(obj.mHdr.getCode());

			return mth;
		}	
		internal static PeProjection createProjection(PeFactoryObj obj)
		{
			PeProjection prj = PeProjList.getProjection(obj.mHdr.getCode());
			
			return prj;
		}	
		internal static PeParameter createParameter(PeFactoryObj obj)
		{
			PeParameter prm = PeParmList.getParameter(obj.mHdr.getCode());

			return prm;
		}	
		/// <summary>
		/// The entry point. WKT takes precedence over field-by-field construction, and the header's
		/// code, authority and status are then applied under different rules for each path.
		/// </summary>
		internal static PeObject create(PeFactoryObj obj)
		{
			PeObject o = null;
			int type = obj.mHdr.getType();

			// Try the wkt first
			if (obj.mWkt != null)
			{
				o = PeObject.fromStringByType(type,obj.mWkt);
				if (o != null)
				{
					// After a successful parse, the header status is applied only if it is not
					// PE_STATUS_NONE, and the code only if it is nonzero. Otherwise the values
					// that came from the WKT stay in place.
					if (obj.mHdr.getStatus()!=PeDefs.PE_STATUS_NONE)
                    {
						o.setStatus(obj.mHdr.getStatus());
                    }
					if (obj.mHdr.getCode()!=0)
                    {
						o.setCode(obj.mHdr.getCode(),obj.mHdr.getAuthName(),obj.mHdr.getAuthVersion());
                    }
					return o;
				}
			}

			//Construct if no wkt
			switch (type)
			{
				case PeDefs.PE_TYPE_GEOGCS :
				case PeDefs.PE_TYPE_PROJCS :
				case PeDefs.PE_TYPE_VERTCS :
				case PeDefs.PE_TYPE_HVCOORDSYS :
				case PeDefs.PE_TYPE_DATUM :
				case PeDefs.PE_TYPE_VDATUM :
				case PeDefs.PE_TYPE_GEOGTRAN :
				case PeDefs.PE_TYPE_VERTTRAN :
				case PeDefs.PE_TYPE_ANGUNIT :
				case PeDefs.PE_TYPE_LINUNIT :
				case PeDefs.PE_TYPE_AREAUNIT :
				case PeDefs.PE_TYPE_PRIMEM :
				case PeDefs.PE_TYPE_SPHEROID :
				case PeDefs.PE_TYPE_METADATA :
				case PeDefs.PE_TYPE_METHOD :
				case PeDefs.PE_TYPE_HTMETHOD :
				case PeDefs.PE_TYPE_VTMETHOD :
				case PeDefs.PE_TYPE_PROJECTION :
				case PeDefs.PE_TYPE_PARAMETER :
					o = createObject(obj);
					break;
			}

			if (o!=null)
			{
				// On the construction path, the code, authority and status are always applied from
				// the header, even a zero code or a PE_STATUS_NONE status.
				o.setCode(obj.mHdr.getCode(),obj.mHdr.getAuthName(),obj.mHdr.getAuthVersion());
				o.setStatus(obj.mHdr.getStatus());
			}

			return o;
		}

		/// <summary>
		/// Each builder casts obj to its own descriptor class, so the header type must agree with
		/// the object's actual class. An unlisted type returns null.
		/// </summary>
		private static PeObject createObject(PeFactoryObj obj)
		{
			switch (obj.mHdr.getType())
			{
				case PeDefs.PE_TYPE_GEOGCS :
					return createGeogcs(obj);
				case PeDefs.PE_TYPE_PROJCS :
					return createProjcs(obj);
				case PeDefs.PE_TYPE_VERTCS :
					return createVertcs(obj);
				case PeDefs.PE_TYPE_HVCOORDSYS :
					return createHVCoordsys(obj);
				case PeDefs.PE_TYPE_DATUM :
					return createDatum(obj);
				case PeDefs.PE_TYPE_VDATUM :
					return createVDatum(obj);
				case PeDefs.PE_TYPE_GEOGTRAN :
					return createGeogtran(obj);
				case PeDefs.PE_TYPE_VERTTRAN :
					return createVerttran(obj);
				case PeDefs.PE_TYPE_ANGUNIT :
					return createAngunit(obj);
				case PeDefs.PE_TYPE_LINUNIT :
					return createLinunit(obj);
				case PeDefs.PE_TYPE_AREAUNIT :
					return createAreaunit(obj);
				case PeDefs.PE_TYPE_PRIMEM :
					return createPrimem(obj);
				case PeDefs.PE_TYPE_SPHEROID :
					return createSpheroid(obj);
				case PeDefs.PE_TYPE_METADATA :
					return createMetadata(obj);
				case PeDefs.PE_TYPE_METHOD :
					return createMethod(obj);
				case PeDefs.PE_TYPE_HTMETHOD :
					return createHTMethod(obj);
				case PeDefs.PE_TYPE_VTMETHOD :
					return createVTMethod(obj);
				case PeDefs.PE_TYPE_PROJECTION :
					return createProjection(obj);
				case PeDefs.PE_TYPE_PARAMETER :
					return createParameter(obj);
			}

			return null;
		}
	}
}
