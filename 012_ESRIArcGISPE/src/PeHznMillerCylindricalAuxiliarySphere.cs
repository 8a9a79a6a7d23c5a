/*
 * Provides the horizon, default-parameter and information functions of the Miller Cylindrical
 * Auxiliary Sphere projection and registers them in one PeHorzListEntry under code 43103. The
 * geographic horizon comes from PeHorizonGCSrtns.normalCylindrical and the information from
 * PeHznMillerCylindrical.pcsinfo. Only the projected horizon is built here, scaled by a radius
 * picked from the auxiliary sphere type in parm slot 12, the slot that defaults fills.
 */
using System;

namespace ESRI.ArcGIS.PE {

	/// <summary>
	/// Horizons, defaults and information for the Miller Cylindrical Auxiliary Sphere projection.
	/// </summary>
	internal class PeHznMillerCylindricalAuxiliarySphere 
	{
		internal static PeHorizon[] horizonGCS (double[] sph, double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical (sph, parm);
		}  // horizonGCS

		internal static PeHorizon[] horizonPCS (double[] sph, double[] parm) 
		{
			PeHorizon[] retval;
			double        a    = sph[0];
			double        es   = sph[1];
			double        htsf;

			if (PeMacros. PE_SPHERE (es))
				htsf = a;
			else
			{
				// Adding 0.001 before truncation keeps a type stored as 0.9999999 from becoming 0;
				// 2.0 or 3.0 picks auth_r, and any other value uses the semimajor axis.
				int aux = (int) (parm [12] + 0.001);
				switch (aux)
				{
					case 1 : htsf = a*System. Math.Sqrt (1.0-es);
								   break;
					case 2 :
					case 3 :
							       htsf = PeMath. auth_r (a, es);
							       break;
					default			:	htsf = a;
							       break;
				}
			}
			
			retval = new PeHorizon[1];
			if (retval != null)
			{
				retval[0] = new PeHorizon ();
				retval[0].nump = 1;
				retval[0].kind = 0;
				retval[0].inclusive = 1;
				retval[0].replicate = 0;
				retval[0].size = 2;
				retval[0].coord = new double[retval[0].size, 2];
				if (retval[0].coord != null)
				{
					retval[0].coord[0, 0] = htsf*-System.Math.PI + 1e-6;
					// Each y limit is 1.25·htsf·ln tan(π/4 + 0.4φ) at φ = ∓90°: tan(0.05π) ≈ 0.158
					// gives about −2.303·htsf, and tan(0.45π) gives about +2.303·htsf.
					retval[0].coord[0, 1] = htsf*System. Math.Log (System. Math.Tan (0.05*System.Math.PI))/0.8;
					retval[0].coord[1, 0] = htsf* System.Math.PI - 1e-6;
					retval[0].coord[1, 1] = htsf*System. Math.Log (System. Math.Tan (0.45*System.Math.PI))/0.8;
				}
				else
					retval = null;
			}
			return retval;
		}  // horizonPCS 

		internal static int defaults(PeParameter[] parms)
		{
			parms[0] = PeParmList.getParameter(100001);  // false easting
			parms[1] = PeParmList.getParameter(100002); // false northing
			parms[2] = PeParmList.getParameter(100010);	// central meridian
			parms[12] = PeParmList.getParameter(100035);  // auxiliary sphere type
			return 4;
		}  // defaults 

		internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, 
			double[] sph, double ang, double[] parm)
		{
			//
			// function to support the retrieval of various information from the map projection system
			//
			return PeHznMillerCylindrical.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}  // pcsinfo

		internal static PeHorzListEntry vector = new PeHorzListEntry(
				43103, new PeHorizonFunction(horizonGCS), 
				new PeHorizonFunction(horizonPCS), 
				null, null, 
				new PePCSDefaultsFunction(defaults), 
				new PePCSInfoFunction(pcsinfo));
	};  // PeHznMillerCylindricalAuxiliarySphere
}
