using System;
namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// Horizons, defaults and information for the Equidistant Cylindrical projection.
	/// </summary>
	internal class PeHznEquidistantCylindrical
	{
		/// <summary>Gets the horizon for the geographic coordinate system.  
		/// </summary>
		/// <param name="sph">An array containing semimajor axis and eccentricity.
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
		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] retval = null;
			double a = sph[0];
			double k = parm[3];
			// Horizontal extent per radian of longitude is a*cos of the standard parallel; at
			// parallel 0 it is a.
			double phclt = a * System.Math.Cos(k);   // horizontal scale factor

			retval = new PeHorizon[1];
			if (retval != null)
			{
				retval[0] = new PeHorizon();
				retval[0].nump = 1;
				retval[0].kind = 0;
				retval[0].inclusive = 1;
				retval[0].replicate = 0;
				retval[0].size = 2;
				retval[0].coord = new double[retval[0].size, 2];
				if (retval[0].coord != null)
				{
					// Box from -pi to pi times phclt, each pulled in by 1e-6, and from -a*pi/2 to
					// a*pi/2 in y.
					retval[0].coord[0, 0] = phclt * -System.Math.PI + 1e-6;
					retval[0].coord[0, 1] = a * -(System.Math.PI / 2);
					retval[0].coord[1, 0] = phclt * System.Math.PI - 1e-6;
					retval[0].coord[1, 1] = a * (System.Math.PI / 2);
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
			parms[2] = PeParmList.getParameter(100010);  //Central Meridian
			// Index 3 matches the parm[3] that horizonPCS reads.
			parms[3] = PeParmList.getParameter(100025);  // parameter 3 is the standard parallel
			return 4;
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
			double lam0;    // central projection meridian

			// Each pole is reported with location 1 and geometry 2.
			pcsinfo.north_pole_location = 1;
			pcsinfo.north_pole_geometry = 2;
			pcsinfo.south_pole_location = 1;
			pcsinfo.south_pole_geometry = 2;
			pcsinfo.is_horizon_convex_hull = true;
			pcsinfo.is_entire_world = true;
			pcsinfo.is_central_meridian_vertical = true;
			pcsinfo.is_pannable_rectangle = true;
			lam0 = parm[2];
			// Central meridian is converted from radians to the caller's angular unit by dividing
			// by ang.
			pcsinfo.central_meridian = lam0 / ang;

			return (0);
		}  // pcsinfo

		internal static PeHorzListEntry vector = new PeHorzListEntry(43002,
			new PeHorizonFunction(horizonGCS),
			new PeHorizonFunction(horizonPCS),
			null, null,
			new PePCSDefaultsFunction(defaults),
			new PePCSInfoFunction(pcsinfo));
	}
}
