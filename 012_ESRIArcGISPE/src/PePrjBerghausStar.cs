namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// 
	/// <para><b> Berghaus_Star </b></para>
	/// <para>---------------------</para>
	/// <para>Star-shaped projection.</para>
	/// <para>A polar center uses the polar versions; any other center is rotated to the pole first.</para>
	/// </summary>
	///
	/// <remarks>
	/// <para><b> Projection Parameters </b></para>
	/// <para>-------------------------</para>
	/// <para>Longitude_Of_Center = Central meridian (parm[2])</para>
	/// <para>Latitude_Of_Center = Center of the star (parm[6])</para>
	/// </remarks>
	///
  internal class PePrjBerghausStar
  {
        //Berghaus_Star
    //10.1.0.580
    ///<summary>
    ///Berghaus_Star (43060)
    ///Projection (Name, type PeProjection)
    /// </summary>
    ///
    internal static int forward(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
      double a, b; /* ellipsoid parameters */
      double lambda0; /* central longitude */
      double phi1; /* standard parallel */
      double Zlat, Zlong; /* rect zone */
      int i;
      double[] star_parms = new double[2];	/* convert to star coords */
      double[] starp = new double[16];	/* convert to star coords */
      double[] mu_parm = new double[18];	/* rect_lat function of phi1 */
      double z;	/* rectifying latitude */
      double sinz, cosz;	/* sin Z, cos Z */
      double sinphi, cosphi, coslam, sinlam;	/* x-projection */
      PeDouble latOut=new PeDouble (), longOut=new PeDouble (), v3=new PeDouble(); // output bins

      a = sph[0];
      b = sph[1];
      lambda0 = parm[2];
      phi1 = parm[6];
      Zlat = PeMath.delta (parm[14]);

      /* if projection center is chosen to be a pole, conventional
       * Berghaus_Star is used.
       */
      if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1),1.5707963267948966)) {
      /* use Berghaus_Star NP or SP */
	if (phi1 > 0.0)
	  return PePrjBerghausStarNP.forward (sph, parm, n_in, coord,
		  iconst, dconst);

	// Only the exact pole counts as polar, and any latitude that is not north of the equator goes
	// to the south-pole version.
	return PePrjBerghausStarSP.forward (sph, parm, n_in, coord,
		  iconst, dconst);
      }/* else default handler */

	/* use rectifying version of phi1 */
      if (PeMacros.PE_SPHERE(b)) {
	// On the sphere the radius is a and the center latitude is used unchanged, so mu_parm stays
	// unfilled and is never read.
	Zlong = a;
	z = phi1;
      } else {
	// For the ellipsoid, each point is moved to the rectifying sphere of radius rect_r(a, b), and
	// every rotation happens on that sphere.
	Zlong = PeMath.rect_r (a, b);
	PeMath3.mu_rectifying_constants (b, mu_parm, 1);
		  /* rect_lat as a function of phi1 */
	z = PeMath3.phi_to_mu_wconst (b, phi1, mu_parm);
      }

      /* compute angle between projection pole & parallel to be star aligned */
      z = 1.5707963267948966 - z;
      // z is the colatitude of the center. For example, a center at 30 degrees rotates the sphere
      // by 60 degrees so that the center lands on the north pole.
      cosz = PeMath2.cos (z);
      sinz = PeMath2.sin (z);
      /* initialize star transformation, with zone */
      star_parms[0] = Zlong;
      // The polar forward step only sees radius Zlong with zero flattening, and parm[14] is passed
      // on as starp[14]. The rotation has already applied lambda0, so starp[2] must stay zero.
      star_parms[1] = 0.0;
      starp[2] = 0.0;
      starp[14] = Zlat;

      /*----------------------FORWARD-------------------------*/
      /* all transformations done on the sphere */
      /* rotate so that the chosen point becomes the pole */
      for (i = 0; i < n_in; i++) {
		/* make relative to central meridian */
	coslam = PeMath.delta (coord [i, 0] - lambda0);
	// phi1 is reused here as a scratch value for each point, and the center latitude is not needed
	// after this.
	phi1 = coord [i, 1];	/* sphere or ellip phi */
	// This mu_parm was filled in mode 1 above, which serves the latitude-to-rectifying direction.
	z = PeMacros.PE_SPHERE (b) ? phi1 : PeMath3.phi_to_mu_wconst (b, phi1, mu_parm);

	/* transform to cartesian on sphere of radius r */
	PeMath.curv_to_cart (Zlong, 0.0, z, coslam, 0.0,
		      latOut, longOut, v3);

	/* rotate about x axis */
	cosphi = cosz * latOut.val - sinz * v3.val;
	    sinlam = longOut.val;
		    sinphi = sinz * latOut.val + cosz * v3.val;
		    PeMath.cart_to_curv (Zlong, 0.0, cosphi, sinlam, sinphi,
		      latOut, longOut, v3);

	// The rotated points overwrite coord in place, because the polar forward routine reads the
	// same array.
	coord [i, 0] = longOut.val;
	coord [i, 1] = latOut.val;
      }

      /* complete forward polar Berghaus_Star projection after chosen proj center */
      return PePrjBerghausStarNP.forward (star_parms, starp, n_in,
		  coord, iconst, dconst);
    }
    internal static int inverse(double[] sph, double[] parm, int n_in, double[,] coord, int[] iconst, double[] dconst) {
      double a, b; /* ellipsoid parameters */
      double lambda0; /* central longitude */
      double phi1; /* standard parallel */
      double Zlat, Zlong; /* rect zone */
      int i, nn;
      double[] star_parms = new double[2];	/* convert to star coords */
      double[] starp = new double[16];	/* convert to star coords */
      double[] mu_parm = new double[18];	/* rect_lat function of phi1 */
      double sinz, cosz;	/* sin Z, cos Z */
      double sinphi, cosphi, coslam, sinlam, ii, zrot;	/* x-projection */
      double lat;
      PeDouble latOut=new PeDouble (), longOut=new PeDouble (), v3=new PeDouble(); // output bins

      a = sph[0];
      b = sph[1];
      lambda0 = parm[2];
      phi1 = parm[6];
      Zlat = PeMath.delta (parm[14]);

      /* if projection center is chosen to be a pole, conventional
       * Berghaus_Star is used.
       */
      if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1),1.5707963267948966)) {
      /* use Berghaus_Star NP or SP */
	if (phi1 > 0.0)
	  return PePrjBerghausStarNP.inverse (sph, parm, n_in, coord,
					       iconst, dconst);

	return PePrjBerghausStarSP.inverse (sph, parm, n_in, coord,
		 iconst, dconst);
      }/* else default handler */

      /* use rectifying version of phi1 */
      if (PeMacros.PE_SPHERE(b)) {
	Zlong = a;
	ii = phi1;
      } else {
	Zlong = PeMath.rect_r (a, b);
	// Mode 3 is requested here because mu_to_phi_wconst needs the rectifying-to-latitude direction
	// later.
	PeMath3.mu_rectifying_constants (b, mu_parm, 3);
		  /* rect_lat as a function of phi1 */
	ii = PeMath3.phi_to_mu_wconst (b, phi1, mu_parm);
      }

      /* compute angle between projection pole & parallel to be star aligned */
      ii = -1.0 * (1.5707963267948966 - ii);
      // The angle is negated so that this rotation undoes the rotation in forward.
      cosz = PeMath2.cos (ii);
      sinz = PeMath2.sin (ii);
      /* initialize star transformation, with zone */
      star_parms[0] = Zlong;
      star_parms[1] = 0.0;
      starp[2] = 0.0;
      starp[14] = Zlat;

      /*---------------------- INVERSE-------------------*/
      /* complete inverse polar Berghaus_Star */
      PePrjBerghausStarNP.inverse (star_parms, starp, n_in,
				    coord, iconst, dconst);

      /* the result is Berghaus and needs the final rotation
       * back to the chosen center.
       */
      nn = 0;    
      // This loop runs over all n_in points, and it ignores any count or failure that the polar
      // inverse returned.
      for (i = 0; i < n_in; i++) {
	sinlam = coord [i, 0];
	sinphi = coord [i, 1];

	/* transform to cartesian on sphere of radius r */
	PeMath.curv_to_cart (Zlong, 0.0, sinphi, sinlam,
		      0.0, latOut, longOut, v3);

	/* rotate about x axis */
	cosphi = cosz * latOut.val - sinz * v3.val;
	// The names are swapped on purpose: coslam holds the y component and zrot holds z, which fits
	// the argument order of cart_to_curv.
	coslam = longOut.val;
	    zrot = sinz * latOut.val + cosz * v3.val;

	/* back to curvilinear coordinates */
	PeMath.cart_to_curv (Zlong, 0.0, cosphi, coslam,
		      zrot, latOut, longOut, v3);

	sinphi = latOut.val;
	sinlam = longOut.val;
	// On the ellipsoid, the rectifying latitude is mapped back to a geodetic latitude. On the
	// sphere it is already final.
	lat = PeMacros.PE_SPHERE (b) ? sinphi : PeMath3.mu_to_phi_wconst (b, sinphi, mu_parm);

	// Adding lambda0 back reverses the central meridian shift, and delta puts the longitude back
	// into its range.
	coord [i, 0] = PeMath.delta (sinlam + lambda0);
	coord [i, 1] = lat;
	nn++;
      }

      // nn always equals n_in.
      return nn;
    }
    /// <summary>
    /// A vector to store the projection runtime infos.
    /// </summary>
	internal static PeProjListEntry vector = new PeProjListEntry (43060,"ESRI","10.1.0","Berghaus_Star",new PeProjectionFunction (forward), new PeProjectionFunction (inverse), null);
  }
}
