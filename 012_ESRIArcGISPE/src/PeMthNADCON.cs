using System;


namespace ESRI.ArcGIS.PE {
  /// <exclude/>
  internal class PeMthNADCON {

    /// <summary>
    /// Delegates to the shared grid shift. sph1, sph2, parm and h are not read, so heights pass
    /// through unchanged.
    /// </summary>
    internal static int forward(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm,
        int n, double[,] coord, double[] h) {
      return PeMthNadconHarn.forward(geogtran, n, coord);
    }

    internal static int inverse(PeGeogtran geogtran, double[] sph1, double[] sph2, double[] parm,
        int n, double[,] coord, double[] h) {
      return PeMthNadconHarn.inverse(geogtran, n, coord);
    }

    /// <summary>
    /// Only the data subdirectory differs from HARN.
    /// </summary>
    internal static PeConstants constants(String dataset_name) {

      /* Note: NADCON and HARN use the exact same algorithm, but on
         different data. Thus, we can call HARN's constraints. */
      return PeMthNadconHarn.constants(dataset_name, "nadcon");
    }


    /// <summary>
    /// Fills only slot 15, so parms must hold at least 16 entries.
    /// </summary>
    internal static int defaults(PeParameter[] parms) {
      parms[15] = PeParmList.getParameter(100047);

      return 1;
    }

    /* Methods list entry */
    internal static PeMethListEntry vector = new PeMethListEntry(9613,
      "EPSG", "7.8.4", "NADCON", new PeMethodFunction(forward), new PeMethodFunction(inverse),
      new PeGTConstFunction(constants), new PeGTDefaultsFunction(defaults));
  }
}
