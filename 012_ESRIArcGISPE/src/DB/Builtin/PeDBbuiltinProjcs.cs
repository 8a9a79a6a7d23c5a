/*
 * Builds a projected coordinate system factory object from one built-in record. The record copies
 * its header fields and macro codes into the object and fills parameters from a slice of shared
 * code and value arrays.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
  class PeDBbuiltinProjcs : PeDBbuiltinObject
  {
    internal int mGeogcs;
    internal int mProjection;
    internal int mLinunit;
    /// <summary>
    /// mParmStart and mNumParms pick a slice of the shared arrays. For example, a start of 10 with
    /// 3 parameters reads entries 10, 11 and 12 of both.
    /// </summary>
    internal int mParmStart;
    internal int mNumParms;
    internal PeDBbuiltinProjcs(int code, String name, int geogcs, int projection, int linunit, int parm_start, int num_parms)
    {
      mCode=code;
      mName=name;
      mGeogcs=geogcs;
      mProjection=projection;
      mLinunit=linunit;
      mParmStart=parm_start;
      mNumParms=num_parms;
    }
    internal override PeFactoryObj toObj()
    {
      int[] pcodes=PeDBbuiltinProjcsDat.getPcodes();
      double[] pvalues=PeDBbuiltinProjcsDat.getPvalues();
      // Fill in Properties
      PeFactoryObjProjcs obj = new PeFactoryObjProjcs();
      // The authority name and version come from the code range that holds mCode under category 2.
      PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(2, mCode);
      obj.mHdr.setName(mName);
      obj.mHdr.setCode(mCode, range.getAuthName(), range.getAuthVersion());
      obj.mMacroGeogcs=mGeogcs;
      obj.mMacroProjection=mProjection;
      obj.mMacroLinunit=mLinunit;
      // NULL Params
      obj.mParams = new PeFactoryObjParameter[16];
      for(int i=0; i<16; i++)
      { obj.mParams[i]=null; }
      // Fill in Params
      for(int i=0; i<mNumParms; i++)
      {
        int pcode=pcodes[i+mParmStart];
        double dvalue=pvalues[i+mParmStart];
        int index=PeParmList.getIndex(pcode);
        // If two codes in one slice map to the same slot, only the later one is kept.
        obj.mParams[index]=new PeFactoryObjParameter(pcode, dvalue);
      }
      return obj;
    }// toObj
  }// PeDBbuiltinProjcs class
}
