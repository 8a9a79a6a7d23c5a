/*
 * Base factory object with a header and WKT text; clone copies the header through its own clone
 * and reuses the WKT string.
 */
namespace ESRI.ArcGIS.PE
{
  public class PeFactoryObj
  {
    public PeHeader mHdr;
    public string mWkt;

    public PeFactoryObj()
    {
      mHdr = null;
      mWkt = null;
    }

    /// <summary>
    /// Builds a header for the given type.
    /// </summary>
    public PeFactoryObj(int type)
    {
      mHdr = new PeHeader(type);
      mWkt = null;
    }

    public virtual PeFactoryObj clone()
    {
      return new PeFactoryObj() { mHdr = this.mHdr.clone(), mWkt = this.mWkt };
    }
  }
}
