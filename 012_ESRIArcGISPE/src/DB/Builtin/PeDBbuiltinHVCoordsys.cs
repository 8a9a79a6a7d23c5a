/*
 * Built-in entry holding a code, a name and two referenced codes; toObj builds the matching
 * PeFactoryObjHVCoordsys from them.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	
	using PeFactoryObjHVCoordsys = ESRI.ArcGIS.PE.PeFactoryObjHVCoordsys;
	using PeFactoryCodeRangeEntry = ESRI.ArcGIS.PE.PeFactoryCodeRangeEntry;
	using PeFactoryCodeRanges = ESRI.ArcGIS.PE.PeFactoryCodeRanges;
	internal class PeDBbuiltinHVCoordsys:PeDBbuiltinObject
	{
		internal int mCoordsys;
		internal int mVertcs;
		
		internal PeDBbuiltinHVCoordsys(int code, System.String name, int coordsys, int vertcs)
		{
			
			mCode = code;
			mName = name;
			mCoordsys = coordsys;
			mVertcs = vertcs;
		}
		internal override PeFactoryObj toObj()
		{
			PeFactoryObjHVCoordsys obj = new PeFactoryObjHVCoordsys();
			
			// Authority name and version come from the code range for this type; the code must lie
			// in a registered range because rp is dereferenced unchecked.
			PeFactoryCodeRangeEntry rp = PeFactoryCodeRanges.getRange(PeDefs.PE_TYPE_HVCOORDSYS, mCode);
			
			obj.mHdr.setName(mName);
			obj.mHdr.setCode(mCode, rp.getAuthName(), rp.getAuthVersion());
			
			obj.mMacroCoordsys = mCoordsys;
			obj.mMacroVertcs = mVertcs;
			
			return obj;
		}
	}
}
