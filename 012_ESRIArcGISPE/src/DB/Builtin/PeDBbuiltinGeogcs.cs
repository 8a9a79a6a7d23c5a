/*
 * Holds one built-in geographic coordinate system as a code, a name and the codes of its datum,
 * prime meridian and angular unit. toObj turns it into a factory object and takes the authority
 * name and version from the code range that contains its code.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
  /**
   * @hide
   */
	internal class PeDBbuiltinGeogcs : PeDBbuiltinObject
	{
    internal int mDatum;
    internal int mPrimem;
    internal int mAngunit;
    
    internal PeDBbuiltinGeogcs(int code, 
      string name,
      int datum,
      int primem,
      int angunit)
    {
      mCode = code;
      mName = name;
      mDatum = datum;
      mPrimem = primem;
      mAngunit = angunit;
    }

    internal override PeFactoryObj toObj()
    {
      PeFactoryObjGeogcs obj = new PeFactoryObjGeogcs();
      
      PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(PeDefs.PE_TYPE_GEOGCS, this.mCode);

      obj.mHdr.setName(mName);
      obj.mHdr.setCode(mCode, range.getAuthName(), range.getAuthVersion());
      // The component codes are copied as plain codes into the macro fields, not resolved into
      // objects here.
      obj.mMacroDatum = mDatum;
      obj.mMacroPrimem = mPrimem;
      obj.mMacroAngunit = mAngunit;

      return obj;
    }
	}
}
