using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Horizons, defaults and information for the Eckert I projection.
	/// </summary>
	internal class PeHznEckertI
	{
		/// <summary>Gets the horizon for the geographic coordinate system.  
		/// </summary>
		/// <param name="sph">array containing semimajor axis and eccentricity.
		/// </param>
		/// <param name="parm">array parameter.  Input.
		/// </param>
		/// <returns>Array of horizons.
		/// </returns>
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical (sph, parm);
		}  // horizonGCS

		/// <summary>Gets the horizons for the projected coordinate system.  
		/// </summary>
		/// <param name="sph">An array containing semimajor axis and eccentricity.
		/// </param>
		/// <param name="parm">array parameter.  Input.
		/// </param>
		/// <returns>Array of horizons.
		/// </returns>
		internal static PeHorizon[] horizonPCS (double[] sph, double[] parm)
		{
			PeHorizon[] retval = null;
			retval = new PeHorizon[1];
			if (retval != null)
			{
				retval[0] = new PeHorizon ();
				retval[0].nump = 1;
				// Kind 1 with 7 points forms a closed ring; the last point repeats the first.
				retval[0].kind = 1;
				retval[0].inclusive = 1;
				retval[0].replicate = 0;
				retval[0].size = 7;
				retval[0].coord = new double[retval[0].size, 2];
				if (retval[0].coord != null)
				{
					// These x values are slightly smaller than pi; keep them as written.
					retval[0].coord[0, 0] = -3.1415926535895933;
					retval[0].coord[0, 1] = -(System.Math.PI / 2);
					retval[0].coord[1, 0] = -3.1415926535895933;
					retval[0].coord[1, 1] = 0.0;
					retval[0].coord[2, 0] = -3.1415926535895933;
					retval[0].coord[2, 1] = System.Math.PI / 2;
					retval[0].coord[3, 0] = 3.1415926535895933;
					retval[0].coord[3, 1] = System.Math.PI / 2;
					// This point sets y before x; the result matches the others.
					retval[0].coord[4, 1] = 0.0;
					retval[0].coord[4, 0] = 3.1415926535895933;
					retval[0].coord[5, 0] = 3.1415926535895933;
					retval[0].coord[5, 1] = -(System.Math.PI / 2);
					retval[0].coord[6, 0] = -3.1415926535895933;
					retval[0].coord[6, 1] = -(System.Math.PI / 2);
					// The central meridian in the caller's parm is set to 0 and left that way, so
					// the horizon is centred on x = 0 and the caller's array is changed.
					parm[2] = 0;
					PePrjEckertI.forward (sph, parm, retval[0].size, retval[0].coord, null, null);
				}
				else
					retval = null;
			}
			return retval;
		}  // horizonPCS

		/// <summary>Obtains default parameters for use in projecting in or from GCS or PCS.
		/// </summary>
		/// <param name="parms">Array of parameters.
		/// </param>
		/// <returns>Number of parameters obtained.
		/// </returns>
		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100001);  // false easting
			parms[1] = PeParmList.getParameter(100002); // false northing
			parms[2] = PeParmList.getParameter(100010);  // central meridian
			return 3;
		}  // defaults

		/// <summary>
		/// Obtain information from the map projection system.
		/// </summary>
		/// <param name="pcsinfo">Information structure to fill.</param>
		/// <param name="projcs">Projected coordinate system.</param>
		/// <param name="sph">array containing semimajor axis and eccentricity</param>
		/// <param name="ang">Angular unit factor.</param>
		/// <param name="parm">Parameter array.</param>
		/// <returns>Always 0.</returns>
		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs,
			double[] sph, double ang, double[] parm)
		{
			double lam0;

			pcsinfo.north_pole_location = 1;
			pcsinfo.north_pole_geometry = 2;
			pcsinfo.south_pole_location = 1;
			pcsinfo.south_pole_geometry = 2;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;
			pcsinfo.is_densification_needed = true;
			pcsinfo.is_central_meridian_vertical = true;
			lam0 = parm[2];
			pcsinfo.central_meridian = lam0 / ang;

			return (0);
		}  // pcsinfo

		internal static PeHorzListEntry vector = new PeHorzListEntry(43015,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null, null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo));
	}  // class PeHznEckertI
}
