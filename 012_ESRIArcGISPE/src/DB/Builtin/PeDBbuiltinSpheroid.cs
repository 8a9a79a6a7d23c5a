/*
 * Holds a builtin spheroid's code, name, axis and flattening, and builds a new factory spheroid
 * object from them on each toObj call.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
using ESRI.ArcGIS.PE;

    internal class PeDBbuiltinSpheroid : PeDBbuiltinObject
    {
        // Methods
        internal PeDBbuiltinSpheroid(int code, string name, double axis, double flattening)
        {
            // mCode and mName are not declared in this class, so they come from the base class.
            this.mCode = code;
            this.mName = name;
            this.mAxis = axis;
            this.mFlattening = flattening;
        }

        internal override PeFactoryObj toObj()
        {
            PeFactoryObjSpheroid obj = new PeFactoryObjSpheroid();
            // The authority name and version written to the header come from the range entry found
            // for 0x800 and this code.
            PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(0x800, this.mCode);
            obj.mHdr.setName(this.mName);
            obj.mHdr.setCode(this.mCode, range.getAuthName(), range.getAuthVersion());
            obj.mAxis = this.mAxis;
            obj.mFlattening = this.mFlattening;
            return obj;
        }


        // Fields
        internal double mAxis;
        internal double mFlattening;
    }
}
