/*
 * Geographic transformation record holding two geographic coordinate system codes, a method code,
 * a dataset name and a fixed array of 16 parameter slots. clone copies the header and each
 * parameter through their own clone methods, so the copy shares no mutable parts with the source.
 */
namespace ESRI.ArcGIS.PE
{
  public class PeFactoryObjGeogtran : PeFactoryObj
  {
    public int mMacroGeogcs1;
    public int mMacroGeogcs2;
    public int mMacroMethod;
    public string mDataset;
    public PeFactoryObjParameter[] mParams;

    public PeFactoryObjGeogtran()
    {
      mHdr = new PeHeader(PeDefs.PE_TYPE_GEOGTRAN);
      mMacroGeogcs1 = 0;
      mMacroGeogcs2 = 0;
      mMacroMethod = 0;
      mDataset = null;
      // Slots are positional; unused ones stay null.
      mParams = new PeFactoryObjParameter[16];
      for (int i = 0; i < 16; i++)
      {
        mParams[i] = null;
      }
    }

    public override PeFactoryObj clone()
    {
      PeFactoryObjGeogtran obj = new PeFactoryObjGeogtran();

      obj.mHdr = this.mHdr.clone();
      obj.mMacroGeogcs1 = this.mMacroGeogcs1;
      obj.mMacroGeogcs2 = this.mMacroGeogcs2;
      obj.mMacroMethod = this.mMacroMethod;
      obj.mDataset = this.mDataset;

      obj.mParams = new PeFactoryObjParameter[16];
      for (int i = 0; i < 16; i++)
      {
        // Null slots stay null, and filled slots are cloned one by one.
        obj.mParams[i] = mParams[i] == null ? null : this.mParams[i].clone();
      }

      return obj;
    }
  }

}
