/*
 * Registers the HARN grid-shift method. forward and inverse pass only the geogtran, the point
 * count and the coordinates to PeMthNadconHarn, and ignore the other arguments. constants loads
 * its grids from the harn directory.
 */
using System;


namespace ESRI.ArcGIS.PE {
  /// <exclude/>
  internal class PeMthHARN {

    internal static int forward(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm,
        int n, double[,] coord, double[] h) {
      return PeMthNadconHarn.forward(geogtran, n, coord);
    }

    internal static int inverse(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm,
        int n, double[,] coord, double[] h) {
      return PeMthNadconHarn.inverse(geogtran, n, coord);
    }

    internal static PeConstants constants(String dataset_name) {
      return PeMthNadconHarn.constants(dataset_name, "harn");
    }


    /// <summary>
    /// Fills only slot 15 of the parameter array with a parameter fetched from PeParmList, and
    /// reports success with 1.
    /// </summary>
    internal static int defaults(PeParameter[] parms) {
      parms[15] = PeParmList.getParameter(100047);

      return 1;
    }


    /* Methods list entry */
    internal static PeMethListEntry vector = new PeMethListEntry(109613,
      "ESRI", "10.1.0", "HARN",
      new PeMethodFunction(forward), new PeMethodFunction(inverse),
      new PeGTConstFunction(constants), new PeGTDefaultsFunction(defaults));
  }
}
