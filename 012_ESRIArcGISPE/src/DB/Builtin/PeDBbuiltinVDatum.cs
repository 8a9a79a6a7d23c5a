/*
 * Builds a vertical datum factory object that holds only a name and code, with authority details
 * looked up from the code range under category 64.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Builtin {
  class PeDBbuiltinVDatum : PeDBbuiltinObject {
    internal PeDBbuiltinVDatum(int code, String name) {
      mCode=code;
      mName=name;
    }
    internal override PeFactoryObj toObj() {
      PeFactoryObjVDatum obj = new PeFactoryObjVDatum();
      PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(64, mCode);
      obj.mHdr.setName(mName);
      obj.mHdr.setCode(mCode, range.getAuthName(), range.getAuthVersion());
      return obj;
    }
  }
}
