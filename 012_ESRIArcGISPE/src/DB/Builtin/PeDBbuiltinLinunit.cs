/*
 * Holds one built-in linear unit's code, name, display text, plural, abbreviation, factor and
 * reference code. toObj copies these into a new factory object. The header's authority name and
 * version come from the code range that holds mCode, not from the entry itself.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	using ESRI.ArcGIS.PE;

	internal class PeDBbuiltinLinunit:PeDBbuiltinObject
	{
		internal string mDisplay;
		internal string mPlural;
		internal string mAbbr;
		internal double mFactor;
		internal int mRefcode;

		internal PeDBbuiltinLinunit(int code,string name,string display,string plural,string abbr,double factor,int refcode)
		{
			mCode = code;
			mName = name;
			mDisplay = display;
			mPlural = plural;
			mAbbr = abbr;
			mFactor = factor;
			mRefcode = refcode;
		}

		internal override PeFactoryObj toObj()
		{
			PeFactoryObjLinunit obj = new PeFactoryObjLinunit();
			PeFactoryCodeRangeEntry range;

			// range is used right after this call without a null check, so toObj relies on
			// getRange finding a range for mCode.
			range = PeFactoryCodeRanges.getRange(
							PeDefs.PE_TYPE_LINUNIT,mCode);

			obj.mHdr.setName(mName);
			obj.mHdr.setCode(mCode,range.getAuthName(),range.getAuthVersion());

			obj.mDisplay = mDisplay;
			obj.mPlural = mPlural;
			obj.mAbbr = mAbbr;
			obj.mFactor = mFactor;
			obj.mRefcode = mRefcode;

			return obj;
		}
	}

}
