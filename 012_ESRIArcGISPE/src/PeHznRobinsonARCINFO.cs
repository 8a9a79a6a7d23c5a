namespace ESRI.ArcGIS.PE
{
  /// <summary>
  /// Purpose: Calculate the horizon of the Robinson_ARCINFO projection.
  /// </summary>
  internal class PeHznRobinsonARCINFO
  {
    internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
    {
      return PeHorizonGCSrtns.normalCylindrical(sph, parm);
    }

    /// <summary>
    /// Builds the world outline with straight pole lines and then projects it with the
    /// Robinson_ARCINFO forward function.
    /// </summary>
    internal static PeHorizon[] horizonPCS( double[] sph, double[] parm)
    {
	    PeHorizon[] phor = null;

      phor = PeHorizonPCSrtns.worldStraightLinePolesSetup(.25, .1, 89.0, 2e-13);
      // This sets the caller's parameter array to 0 before projecting, so the outline is centred
      // on longitude 0 and the caller's central meridian is lost.
      parm[2] = 0.0;	// cm or lon_center
      if(phor != null) {
        PePrjRobinsonARCINFO.forward(sph, parm, phor[0].size, phor[0].coord, null, null);
      }
      return phor;
    }

    internal static int defaults(PeParameter[] parms)
    {
      parms[0] = PeParmList.getParameter(100001);
      parms[1] = PeParmList.getParameter(100002);
      parms[2] = PeParmList.getParameter(100010);
      return 3;
    }

    // The properties of the horizon are equivalent to the horizon for Robinson.
    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm)
    {
      return PeHznRobinson.pcsinfo(pcsinfo, projcs, sph, ang, parm);
    } // end pcsinfo

    //
    // Datamembers
    //
    internal static PeHorzListEntry vector = new PeHorzListEntry(43057,
      new PeHorizonFunction(horizonGCS),
      new PeHorizonFunction(horizonPCS),
      null, null,
      new PePCSDefaultsFunction(defaults),
      new PePCSInfoFunction(pcsinfo));
  } // end PeHznRobinsonARCINFO
} // end namespace
