#if ! CORECLR
using System.Runtime.InteropServices;
#endif

namespace ESRI.ArcGIS.PE
{
#if ! CORECLR 
  [ComVisible(false)]
#endif
  internal class PeMthNull
  {
    internal static PeMethListEntry vector =
      new PeMethListEntry(
        109600,
        "EPSG",
        "7.8.4",
        "Null",                             /* method name            */
        new PeMethodFunction(forward),      /* method forward func    */
        new PeMethodFunction(inverse),      /* method inverse func    */
        null,                               /* not implemented        */
        new PeGTDefaultsFunction(defaults)  /* default parms for GT   */
      );

    /*==========================================================================*/
    /*                        null transform (forward)                          */
    /*==========================================================================*/
    internal static int forward(PeGeogtran geogtran, double[] sph1, double[] sph2,
      double[] parm, int n, double[,] coord, double[] h)
    {
     return n;
    }

    /*==========================================================================*/
    /*                        null transform (inverse)                          */
    /*==========================================================================*/
    internal static int inverse(PeGeogtran geogtran, double[] sph1, double[] sph2,
      double[] parm, int n, double[,] coord, double[] h)
    {

      return n;
    }

    internal static int defaults(PeParameter[] parms)
    {
      return 0;
    }
  }
}
