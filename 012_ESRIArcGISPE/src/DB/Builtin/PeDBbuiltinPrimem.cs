/*
 * Holds a built-in prime meridian record and builds a factory prime-meridian object from it,
 * copying the name and longitude and taking the authority name and version from the code range
 * that contains its code.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	class PeDBbuiltinPrimem : PeDBbuiltinObject
	{
		internal double mLongitude;
		internal PeDBbuiltinPrimem(int code, string name, double longitude)
		{
			mCode = code;
			mName = name;
			mLongitude = longitude;
		}
		override internal PeFactoryObj toObj()
		{
			PeFactoryObjPrimem obj = new PeFactoryObjPrimem();
			PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(1024, mCode);
			obj.mHdr.setName(mName);
			obj.mHdr.setCode(mCode, range.getAuthName(), range.getAuthVersion());
			obj.mLongitude = mLongitude;
			return obj;
		}
	}
}
