/*
 * A header-only object; clone gives a new instance carrying a clone of this header.
 */
namespace ESRI.ArcGIS.PE
{
    public class PeFactoryObjVDatum : PeFactoryObj
    {
        public PeFactoryObjVDatum()
        {
            this.mHdr = new PeHeader(64);
        }

        public override PeFactoryObj clone()
        {
            return (PeFactoryObj)new PeFactoryObjVDatum() { mHdr = this.mHdr.clone() };
        }
    }
}
