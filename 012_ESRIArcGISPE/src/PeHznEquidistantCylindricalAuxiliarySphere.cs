namespace ESRI.ArcGIS.PE
{

using System;


/* internal class PeHznEquidistantCylindricalAuxiliarySphere
   to join projcs & geogcs
*/
internal class PeHznEquidistantCylindricalAuxiliarySphere
{
	/* PeHorizon[] horizonGCS(sph, parm)
	   Horizon joining function
	 */
	internal static PeHorizon[]
	horizonGCS(
		double[] sph,
		double[] parm)
	{
		return PeHorizonGCSrtns.normalCylindrical(sph, parm);
	}
	
	internal static PeHorizon[]
	horizonPCS(double[] sph, double[] parm)
	{
		PeHorizon[] hrzs = null;
		double a,e,k0,k1,k30;

		a   = sph[0]; 
		e   = sph[1];
		// parm[3] is the standard parallel; k1 scales longitude and k0 scales latitude.
		k30 = parm[3];
		if (PeMacros.PE_SPHERE(e))
		{
			k0 = a;
			k1 = k0 * Math.Cos(k30);
		}
		else
		{
			// The 0.001 keeps a type stored just under a whole number from truncating one lower.
			int lattype = (int)(parm[12]+.001);
			switch(lattype)
			{
			case PeDefs.PE_AUXS_USE_SEMI_MAJOR_RADIUS_N:
				// Geocentric
				k0 = a;
				k1 = k0 * Math.Cos(k30);
				break;
			case PeDefs.PE_AUXS_USE_SEMI_MINOR_RADIUS_N:
				// Rectifying
				k0 = a * Math.Sqrt(1.0 - e);
				k1 = k0 * Math.Cos(k30);
				break;
			case PeDefs.PE_AUXS_USE_AUTHALIC_RADIUS_ONLY_N:
				// Authalic
				k0 = PeMath.auth_r(a,e);
				k1 = k0 * Math.Cos(k30);
				break;
			case PeDefs.PE_AUXS_USE_AUTHALIC_SPHERE_N:
				// Conformal
				k0 = PeMath.auth_r(a,e);
				// The conformal type takes the cosine of the converted standard parallel.
				k1 = k0 * Math.Cos(PeMath.phi_to_beta(e, k30));
				break;
			default:
				k0 = a;
				k1 = k0 * Math.Cos(k30);
				break;
			}
		}
		
		/* allocate the new single-subregion horizon */
		hrzs = new PeHorizon[1];
		if (hrzs != null)
		{
			hrzs[0] = new PeHorizon();
			hrzs[0].nump = 1;
			hrzs[0].kind = PeDefs.PE_HORIZON_RECT;
			hrzs[0].inclusive = PeDefs.PE_HORIZON_INCLUSIVE;
			hrzs[0].replicate = 0;
			// Two corners, lower-left then upper-right, bound the rectangle.
			hrzs[0].size = 2;
			hrzs[0].coord = new double[hrzs[0].size,2];
			if (hrzs[0].coord != null)
			{
				// The 0.000001 pulls the east and west edges in so points at ±180° fall inside.
				// Example: a sphere with a = 6378137 and parallel 0 gives x about ±20037508.34 and
				// y ±10018754.17.
				hrzs[0].coord[0,0] = k1 * -Math.PI + 0.000001;
				hrzs[0].coord[0,1] = k0 * -PeDefs.PE_PI2;
				hrzs[0].coord[1,0] = k1 * Math.PI - 0.000001;
				hrzs[0].coord[1,1] = k0 * PeDefs.PE_PI2;
			}
			else
				hrzs = null;
		}
		return hrzs;
	}

/* int defaults(parms)
   returns default parameter list for Equidistant_Cylindrical.
 */
internal static int
defaults(PeParameter[] parms)
{
	parms[0] = PeParmList.getParameter(100001);	
	parms[1] = PeParmList.getParameter(100002);	
	parms[2] = PeParmList.getParameter(100010);	
	parms[3] = PeParmList.getParameter(100025);
	parms[12] = PeParmList.getParameter(100035);
	// The return value is the count of slots filled.
	return 5;
}

/* Pe_ROP_FULL Pe_RETURN_CODE pcsinfo(pcsinfo, geogcs, sph, ang, parm)
   Fills in the PePCSinfo object 'pcsinfo' with the geographic parameters
   specific to the horizon class.
 */
internal static int
pcsinfo(PePCSInfo pcsinfo,
PeProjcs projcs,
double[] sph,
double ang,
double[] parm)
{
	return PeHznEquidistantCylindrical.pcsinfo(pcsinfo, projcs, sph, ang, parm);
}

/* static PeHorzListEntry vector
   Defines the equidistant cylindrical auxiliary sphere object
 */
internal static PeHorzListEntry vector = new PeHorzListEntry(
	43102,
	new PeHorizonFunction(horizonGCS),
	new PeHorizonFunction(horizonPCS),
	null,
	null,
	new PePCSDefaultsFunction(defaults),
	new PePCSInfoFunction(pcsinfo));

} // End class PeHznEquidistantCylindricalAuxiliarySphere
}
