/*
 * Holds one angular unit record and turns it into a factory object. toObj copies the stored fields
 * into a new PeFactoryObjAngunit. It sets the header name, then sets the code together with the
 * authority name and version of the code range that holds that code.
 */
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	internal class PeDBbuiltinAngunit : PeDBbuiltinObject
	{
		internal string mDisplay;

		internal string mPlural;

		internal string mAbbr;

		internal double mFactor;

		internal PeDBbuiltinAngunit(int code, string name, string display, string plural, string abbr, double factor)
		{
			this.mCode = code;
			this.mName = name;
			this.mDisplay = display;
			this.mPlural = plural;
			this.mAbbr = abbr;
			this.mFactor = factor;
		}

		internal override PeFactoryObj toObj()
		{
			PeFactoryObjAngunit peFactoryObjAngunit = new PeFactoryObjAngunit();
			// The range is looked up from type 512 and mCode, so mCode must already be set; the
			// constructor does that. The range supplies the authority name and version written
			// into the header.
			PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(512, this.mCode);
			peFactoryObjAngunit.mHdr.setName(this.mName);
			peFactoryObjAngunit.mHdr.setCode(this.mCode, range.getAuthName(), range.getAuthVersion());
			peFactoryObjAngunit.mDisplay = this.mDisplay;
			peFactoryObjAngunit.mPlural = this.mPlural;
			peFactoryObjAngunit.mAbbr = this.mAbbr;
			peFactoryObjAngunit.mFactor = this.mFactor;
			return peFactoryObjAngunit;
		}
	}
}
