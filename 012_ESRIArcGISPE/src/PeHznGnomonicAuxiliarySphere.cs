namespace ESRI.ArcGIS.PE
{
  internal class PeHznGnomonicAuxiliarySphere
    {

    /*********************************************************
#E PeHorizonAux */
    internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
      {
      PeHorizon[] rtnptr;
      double a=sph[0]; 
      double es=sph[1];

      double alat1=parm[10];
      double lat0=parm[11];
      const double DGRAD=0.017453292519943295;

      /* Chooses a max of 75. degs from center. */    
      double maxgrad = 75.0*DGRAD;    

      int auth_type;
      bool new_sphere;
      double[] new_sphereConst = new double[18];

      auth_type=(int)(parm[12]+0.001); /* authalic latitude type - default=0 for lat-lon, 1- parametric */

      /* authalic latitude type (PeAngAuthLat2)
         Automatic 0 - lat-lon
                   1 - parametric
                   2 - spherical (rare)
                   3 - geocentric
      */

      if (!PeMacros.PE_SPHERE(es) && auth_type==3) /* convert to geocentric */
        {
      new_sphere = true;
        }
      else
        new_sphere = false;

      if (!new_sphere)
        rtnptr = PeHorizonGCSrtns.circleSetup(a, 0, alat1, lat0, maxgrad, 0.25);
      else
        {
        double beta;
        double phi;
        PeHorizon[] h;
        int i;  int j;
        int control=auth_type;

        if (control==3) /* geocentric */
          PeMath3.beta_authalic_constants(es, new_sphereConst, 3);

        beta = PeMath3.phi_to_beta_wconst(es, lat0, new_sphereConst);
        h = PeHorizonGCSrtns.circleSetup(a, 0, alat1, beta, maxgrad, 0.25);
        rtnptr = h;

        if (rtnptr != null)
          {
          for (i=0; i<(int)(rtnptr[0].nump); i++)
            {
            if ((rtnptr[i].coord) != null)
              for (j=0; j<(int)(rtnptr[i].size); j++)
                {
                phi = PeMath3.beta_to_phi_wconst(es, rtnptr[i].coord[j,1], new_sphereConst);
                rtnptr[i].coord[j,1] = phi;
                }
            }
          }
        }
      return rtnptr;
      }

    /**********************************************
#E PeHorizonAux */
    internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
      {
      PeHorizon[] rtnptr;

      double a=sph[0];
      double es=sph[1];
      double alat1=parm[10];
      double lat0=parm[11];
      const double DGRAD=0.017453292519943295;
      double maxgrad=75.0*DGRAD; /* Cutoff angle for a slightly deeper horizon */
      int auth_type; /* for authalic latitude type - default=0 for lat-lon, 1- parametric */
      bool new_sphere; /* plus stuff for reprojecting if authalic type != 0 */
      /* authalic latitude type (PeAngAuthLat2)
         Automatic 0 - lat-lon
                   1 - parametric
                   2 - spherical (rare)
                   3 - geocentric
      */
  
      auth_type = (int)(parm[12]+0.001);
      if (!PeMacros.PE_SPHERE(es) && auth_type==3) /* convert to geocentric */
        new_sphere = true;
      else
        new_sphere = false;

      if (!new_sphere)
        {
        rtnptr = PeHorizonPCSrtns.circleSetup(a, 0, alat1, lat0, maxgrad, 0.25);
        if (rtnptr != null)
          PePrjGnomonicAuxiliarySphere.forward(sph, parm, 
                                               rtnptr[0].size, rtnptr[0].coord, null, null);
        }
      else
        {
        double beta;
        double[] xy = new double[2];
        int control=auth_type;
        if (control==3) /* geocentric */
          {
          beta = PeMath.phi_to_beta(es, lat0);
          parm[11] = beta;
          parm[12] = 0;
          xy[0] = PeMath.auth_r(a, es);
          xy[1] = 0;
          }
        else
          {
          beta = a;
          xy[0] = a;
          xy[1] = es;
          }

        rtnptr = PeHorizonPCSrtns.circleSetup(a, 0, alat1, beta, maxgrad, 0.25);
        if (rtnptr != null)
          PePrjGnomonicAuxiliarySphere.forward(xy, parm, 
                                               rtnptr[0].size, rtnptr[0].coord, null, null);
        }
      return rtnptr;
      }

    /**********************************************
#E PeHorizonAux */
    static internal PeHorzListEntry vector =
      new PeHorzListEntry(43147, new PeHorizonFunction(horizonGCS), 
                          new PeHorizonFunction(horizonPCS), null, null, 
                          new PePCSDefaultsFunction(defaults),
                          new PePCSInfoFunction(pcsinfo));

    /**********************************************/
    internal static int defaults(PeParameter[] parms)
      {
      parms[0] = PeParmList.getParameter(100001); /* semimajor */
      parms[1] = PeParmList.getParameter(100002); /* flattening */

      parms[10] = PeParmList.getParameter(100012);
      parms[11] = PeParmList.getParameter(100022);
      parms[12] = PeParmList.getParameter(100035);
      return 5;
      }

    /**********************************************/
    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs,
                                double[] sph, double ang, double[] parm)
      {
      return (PeHznGnomonic.pcsinfo(pcsinfo, projcs, sph, ang, parm));
      }
    }
}
