/* Contains PeBoolean class. */


namespace ESRI.ArcGIS.PE {
/*
 *                                   CLASS
 *
 *                          Mutable boolean holder
 */
public class PeBoolean
{
  /// <summary>
  /// Reference holder, so a callee can set val and the caller sees it; it starts false.
  /// </summary>
  public bool val;

  public PeBoolean()
  {
    val = false;
  }

  public PeBoolean(bool bval)
    {
        val = bval;
    }
}
} /* End Of Namespace */
