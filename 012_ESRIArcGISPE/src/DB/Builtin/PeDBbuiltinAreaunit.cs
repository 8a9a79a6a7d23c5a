/*
 * Holds one built-in area unit record and builds a factory area-unit object from it on request,
 * copying each field into the new object.
 */
using System;
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	class PeDBbuiltinAreaunit : PeDBbuiltinObject
	{
		internal String mDisplay;
		internal String mPlural;
		internal String mAbbr;
		internal double mFactor;
		internal int mRefcode;
		internal PeDBbuiltinAreaunit(int code, String name, String display, String plural, String abbr, double factor, int refcode)
		{
			mCode = code;
			mName = name;
			mDisplay = display;
			mPlural = plural;
			mAbbr = abbr;
			mFactor = factor;
			mRefcode = refcode;
		}

		override internal PeFactoryObj toObj()
		{
			PeFactoryObjAreaunit obj = new PeFactoryObjAreaunit();
			// The range that contains mCode supplies the authority name and version written into
			// the header together with the code.
			PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(67108864, mCode);
			obj.mHdr.setName(mName);
			obj.mHdr.setCode(mCode, range.getAuthName(), range.getAuthVersion());
			obj.mDisplay = mDisplay;
			obj.mPlural = mPlural;
			obj.mAbbr = mAbbr;
			obj.mFactor = mFactor;
			obj.mRefcode = mRefcode;
			return obj;
		}
	}
}
