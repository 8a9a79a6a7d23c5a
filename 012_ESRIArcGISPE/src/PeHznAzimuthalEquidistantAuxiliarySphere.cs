/*
 * Builds the valid-region horizons for an azimuthal equidistant projection on an auxiliary sphere,
 * in geographic form from horizonGCS and in projected form from horizonPCS. With an ellipsoid and
 * authalic type 3, both use a converted centre latitude. GCS converts the horizon latitudes back
 * afterwards, while PCS rewrites the caller's sph and parm so the final forward projection runs on
 * a sphere. A centre within 2e-7 of a pole gets a special horizon. Otherwise a circle around the
 * centre is used. The vector entry registers both functions with defaults and pcsinfo.
 */
namespace ESRI.ArcGIS.PE
{
  internal class PeHznAzimuthalEquidistantAuxiliarySphere
    {

    /*********************************************************/
    internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
      {
      PeHorizon[] rtnptr=null;

      double a=sph[0];
      double es=sph[1];
      double lon0=parm[2];
      double lat0=parm[6];
      double alat1, o_lon_beta;
      double angle;
      double dpidPe;

      int auth_type; /* for authalic latitude type - default=0 for lat-lon, 1- parametric */
      bool new_sphere;
      double[] new_sphereConst = new double[18];
      int i, j;
      /* authalic latitude type (PeAngAuthLat2)
         Automatic 0 - lat-lon
                   1 - parametric
                   2 - spherical (rare)
                   3 - geocentric
      */
  
      auth_type=(int)(parm[12]+0.001);
      // Adding 0.001 before truncating lets a stored 2.9999999 still count as type 3.
      if (!PeMacros.PE_SPHERE(es) && auth_type==3) /* convert to geocentric */
        new_sphere=true;
      else
        new_sphere=false;

      // The latitude limit is also mapped into the converted latitude, so the polar test below
      // compares values of the same kind.
      if (new_sphere)
        {
        int control=auth_type;
        if (control==3) /* geocentric */
          PeMath3.beta_authalic_constants(es, new_sphereConst, 3);
        o_lon_beta = PeMath3.phi_to_beta_wconst(es, lat0, new_sphereConst);
        alat1 = 1.5707961267948967;
        alat1 = PeMath3.phi_to_beta_wconst(es, alat1, new_sphereConst); /* convert back to beta */
        }
      else
        {
        o_lon_beta = lat0;
        alat1 = 1.5707961267948967;
        }

      // A centre latitude past the limit, which lies 2e-7 below pi/2, is treated as a pole. The
      // horizon is then a rectangle spanning all longitudes, widened by 2e-7. It runs from the
      // pole at the centre down to just short of the opposite pole. For example, lat0=+pi/2 gives
      // lat1=-alat1 and lat2=pi/2.
      if (PeMacros.PE_ABS(o_lon_beta) > alat1) /* it's non-central coordinate */
        {
        double lat1, lat2;
        double lon1, lon2;

        lon1=-PeDefs.PE_2PI-2.0e-07;
        lon2=PeDefs.PE_2PI+2.0e-07;
        
        if (lat0>0)
          {
          lat1=-alat1;
          lat2=PeDefs.PE_PI2;
          }
        else
          {
          lat1=-PeDefs.PE_PI2;
          lat2=alat1;
          }
        rtnptr = new PeHorizon[1];
        if (rtnptr != null)
          {
          rtnptr[0] = new PeHorizon();
          rtnptr[0].nump = 1;
          rtnptr[0].kind = 0;
          rtnptr[0].inclusive = 1;
          rtnptr[0].replicate = 0;

          rtnptr[0].size=2;
          rtnptr[0].coord=new double[rtnptr[0].size, 2];
          if (rtnptr[0].coord!=null)
            {
            rtnptr[0].coord[0,0]=lon1;
            rtnptr[0].coord[0,1]=lat1;
            rtnptr[0].coord[1,0]=lon2;
            rtnptr[0].coord[1,1]=lat2;
            }
          else
            {
            rtnptr=null;
            }
          }
        }
      else
        {
        // The circle reaches 179.75 degrees from the centre, which stops 0.25 degrees short of the
        // antipode.
        angle=179.75*PeDefs.PE_PI180;

        rtnptr = PeHorizonGCSrtns.circleSetup(a, 0, lon0, o_lon_beta, angle, 0.25);
        }
      // The circle was built in converted latitudes, so each latitude column is mapped back to
      // geodetic latitude with the same constants.
      if (new_sphere && rtnptr != null)
        {
        for (i=0;i<rtnptr[0].nump;i++)
          {
          if (rtnptr[i].coord!=null)
            for (j=0;j<rtnptr[i].size;j++)
              {
              dpidPe = PeMath3.beta_to_phi_wconst(es, rtnptr[i].coord[j,1], new_sphereConst);
              rtnptr[i].coord[j,1]=dpidPe;
              }
          }
        }
      return rtnptr;
      }

    /**********************************************/
    internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
      {
      PeHorizon[] rtnptr=null;

      double a=sph[0];
      double es=sph[1];
      double lon0=parm[2];
      double lat0=parm[6];
      double n_angle=0.25; /* degrees between pole points */
      /* Cut out a little bit so we avoid getting edges distorted due to numeric errors.
         Distortion creeps in arounds 0.25 degrees.
       */
      double reduction=0.25*PeDefs.PE_PI180;
      double lat0b=lat0;
      double maxangle=PeDefs.PE_PI-reduction;
      int auth_type;

      bool new_sphere;
      /* authalic latitude type (PeAngAuthLat2)
         Automatic 0 - lat-lon
                   1 - parametric
                   2 - spherical (rare)
                   3 - geocentric
      */
       
      auth_type=(int)(parm[12]+0.001);
      if (!PeMacros.PE_SPHERE(es) && auth_type==3) /* convert to geocentric */
        new_sphere=true;
      else
        new_sphere=false;

      if (new_sphere)
        {
        int control=auth_type;
        if (control==3) /* geocentric */
          {
          // The caller's arrays are overwritten here. The centre latitude becomes the converted
          // latitude, the type is reset to 0, and the spheroid becomes a sphere of authalic radius
          // with es=0. The forward call below then projects on that sphere.
          lat0b = PeMath.phi_to_beta(es, lat0);
          parm[6] = lat0b;
          parm[12] = 0;
          sph[0] = PeMath.auth_r(a, es);
          sph[1] = 0;
          }
        else
          lat0b = lat0;
        }

      // With the centre within 2e-7 of a pole, the horizon is a ring of fixed latitude just short
      // of the opposite pole. For lat0=+pi/2, yy is about -pi/2, and longitude starts at pi and
      // steps by -0.25 degrees.
      if (PeDefs.PE_PI2-PeMacros.PE_ABS(lat0b)<2.0e-07) /* N pole */
        {
        double yy;

        yy=-1.5707961267948964*PeMacros.PE_SGN(1.0, lat0b);
        // 360/0.25 plus 0.5, truncated, gives 1440 points, and one more slot closes the ring.
        int numpts = (int)((360.0/n_angle)+0.5);
        rtnptr = new PeHorizon[1];
        if (rtnptr != null)
          {
          rtnptr[0] = new PeHorizon();
          rtnptr[0].nump = 1;
          rtnptr[0].kind = 1;
          rtnptr[0].inclusive = 1;
          rtnptr[0].replicate = 0;

          rtnptr[0].size = numpts + 1;
          rtnptr[0].coord = new double[rtnptr[0].size, 2];
          if (rtnptr[0].coord != null)
            {
            int i;
            double lon, lon_inc;

            /* LAT will be the same for all points */
            /* LON needs to be adjustedfor the center */
            lon=PeMacros.PE_SGN(PeDefs.PE_PI, lat0b);
            lon_inc=PeDefs.PE_PI180*-PeMacros.PE_SGN(n_angle, lat0b);
            for (i=0;i<numpts;i++)
              {
              rtnptr[0].coord[i, 0] = lon;
              rtnptr[0].coord[i, 1] = yy;
              lon+=lon_inc;
              }
            // After the loop i equals numpts, so the last slot repeats the first point and closes
            // the ring.
            rtnptr[0].coord[i, 0] = rtnptr[0].coord[0,0];
            rtnptr[0].coord[i, 1] = rtnptr[0].coord[0,1];
            }
          else 
            {
            rtnptr=null;
            }
          }
        }
      else
        {
        rtnptr=PeHorizonPCSrtns.circleSetup(a, 0, lon0, lat0b, maxangle, 0.25);
        }
      // The horizon points are projected in place into x/y, using the possibly rewritten sph and
      // parm.
      if (rtnptr != null)
        {
        PePrjAzimuthalEquidistantAuxiliarySphere.forward(sph, parm,
                             rtnptr[0].size,
                             rtnptr[0].coord, /* xy */
                             null, null);
        }
      return rtnptr;
      }

    /**********************************************/
    static internal PeHorzListEntry vector=
      new PeHorzListEntry(43132, new PeHorizonFunction(horizonGCS),
                        new PeHorizonFunction(horizonPCS), null, null,
                        new PePCSDefaultsFunction(defaults),
                        new PePCSInfoFunction(pcsinfo));

    /**********************************************/
    internal static int defaults(PeParameter[] parms)
      {
      // These fill the slots the horizon functions read: 2 and 6 for the centre and 12 for the
      // authalic type. The return value 5 is the number of slots filled.
      parms[0]=PeParmList.getParameter(100001); /* semimajor */
      parms[1]=PeParmList.getParameter(100002); /* flattening */

      parms[2]=PeParmList.getParameter(100010); /* longitude center */
      parms[6]=PeParmList.getParameter(100021); /* latitude center */
      parms[12]=PeParmList.getParameter(100035);

      return 5;
      }

    /**********************************************/
    internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs,
                                double[] sph, double ang, double[] parm)
      {
      // Pole and meridian information is taken unchanged from the plain azimuthal equidistant
      // horizon.
      return (PeHznAzimuthalEquidistant.pcsinfo(pcsinfo, projcs, sph, ang, parm));
      }
    }
}
