using System;
namespace ESRI.ArcGIS.PE
{

  internal class PeHznGallStereographic
    {

    /**********************************************
#E PeHorizon */
    internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
      {
      return (PeHorizonGCSrtns.normalCylindrical(sph, parm));
      }

    /**********************************************
#E PeHorizon */
    internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
      {
      PeHorizon[] rtnptr = null;

      double a=sph[0];
      double k0=1.4142135623730951; /* sqrt(2) */
      double x0=a/k0;

      rtnptr=new PeHorizon[1];
      if (rtnptr!=null)
        {
        rtnptr[0]=new PeHorizon();
        rtnptr[0].nump=1;
        rtnptr[0].kind=0;
        rtnptr[0].inclusive=1;
        rtnptr[0].replicate=0;

        rtnptr[0].size=2;
        rtnptr[0].coord=new double[rtnptr[0].size, 2];
        if (rtnptr[0].coord!=null)
          {
          rtnptr[0].coord[0,0]=x0*(-PeDefs.PE_PI)+1.0e-6;
          rtnptr[0].coord[0,1]=(a+x0)*Math.Tan(0.25*-PeDefs.PE_PI);
          rtnptr[0].coord[1,0]=x0*PeDefs.PE_PI-1.0e-6;
          rtnptr[0].coord[1,1]=(a+x0)*Math.Tan(0.25*PeDefs.PE_PI);
          }
        else
          rtnptr=null;
        }

      return (rtnptr);
      }

    /**********************************************
#E PeHorizon */
    static internal PeHorzListEntry vector=
      new PeHorzListEntry(43016, new PeHorizonFunction(horizonGCS),
                          new PeHorizonFunction(horizonPCS), null, null,
                          new PePCSDefaultsFunction(defaults), 
                          new PePCSInfoFunction(pcsinfo));

    /**********************************************/
    internal static int defaults(PeParameter[] parms)
      {
      parms[0]=PeParmList.getParameter(100001); /* semimajor */
      parms[1]=PeParmList.getParameter(100002); /* flattening */

      parms[2]=PeParmList.getParameter(100010); /* central meridian */

      return 3;
      }

    /**********************************************/
    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs,
                                double[] sph, double ang, double[] parm)
      {

      pcsinfo.north_pole_location=1;
      pcsinfo.north_pole_geometry=2;

      pcsinfo.south_pole_location=1;
      pcsinfo.south_pole_geometry=2;
      
      pcsinfo.is_horizon_convex_hull=true;
      pcsinfo.is_entire_world=true;
      pcsinfo.is_central_meridian_vertical=true;
      pcsinfo.is_pannable_rectangle=true;

      pcsinfo.central_meridian=(double)(parm[2]/ang); /* parameters are in radians */

      return 0;
      }
    }
}
