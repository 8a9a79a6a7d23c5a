/*
 * Holds one built-in geographic transformation record whose parameters sit in a slice of two
 * shared tables, one of codes and one of values, and builds a factory transformation object from
 * it. toObj copies the scalar fields, then reads mNumParms entries starting at mParmStart and
 * places each parameter by its code.
 */
using System;
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	class PeDBbuiltinGeogtran : PeDBbuiltinObject
	{
		internal int mGeogcs1;
		internal int mGeogcs2;
		internal int mMethod;
		internal String mDataset;
		internal int mParmStart;
		internal int mNumParms;
		internal PeDBbuiltinGeogtran(int code, String name, int geogcs1, int geogcs2, int method, String dataset, int parm_start, int num_parms)
		{
			mCode = code;
			mName = name;
			mGeogcs1 = geogcs1;
			mGeogcs2 = geogcs2;
			mMethod = method;
			mDataset = dataset;
			mParmStart = parm_start;
			mNumParms = num_parms;
		}

		override internal PeFactoryObj toObj()
		{
			int[] cal_parm_codes = PeDBbuiltinGeogtranDat.getPcodes();
			double[] cal_parm_values = PeDBbuiltinGeogtranDat.getPvalues();
			PeFactoryObjGeogtran obj = new PeFactoryObjGeogtran();
			PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(128, mCode);
			obj.mHdr.setName(mName);
			obj.mHdr.setCode(mCode, range.getAuthName(), range.getAuthVersion());
			obj.mMacroGeogcs1 = mGeogcs1;
			obj.mMacroGeogcs2 = mGeogcs2;
			obj.mMacroMethod = mMethod;
			obj.mDataset = mDataset;
			// Sixteen slots start out null, so any parameter the record does not list stays unset.
			obj.mParams = new PeFactoryObjParameter[16];
			for (int i = 0; i < 16; i++)
			{
				obj.mParams[i] = null;
			}
			for (int i = 0; i < mNumParms; i++)
			{
				int pcode = cal_parm_codes[i + mParmStart];
				double pvalue = cal_parm_values[i + mParmStart];
				// The slot comes from the parameter code, not the loop position: with mParmStart
				// 10 and mNumParms 3, table entries 10, 11 and 12 each go wherever getIndex puts
				// their codes.
				int idx = PeParmList.getIndex(pcode);
				obj.mParams[idx] = new PeFactoryObjParameter(pcode, pvalue);
			}
			return obj;
		}
	}
}
