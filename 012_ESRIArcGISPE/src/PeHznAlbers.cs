/*
 * Supplies the Albers projection's horizon routines through a registry entry, and defines
 * PeHeader, the name, code, status and authority record shared by PE objects. horizonGCS and
 * horizonPCS build the geographic and projected horizons from the spheroid and the standard
 * parallels phi1 and phi2. defaults lists the six parameters the projection takes. pcsinfo
 * classifies how the poles and the horizon appear in projected space. The static vector entry
 * binds these four functions to PE_PRJ_ALBERS and leaves two slots null.
 */
using System;
namespace ESRI.ArcGIS.PE
{
	/// <exclude/>
	internal class PeHznAlbers
	{
		internal static PeHorizon [] horizonGCS (double [] sph, double [] parm)
		{
			PeHorizon [] horizons = null;
			double phi1 = parm[PeDefs.PE_PARM_PHI1];
			double phi2 = parm[PeDefs.PE_PARM_PHI2];
			// Reaches 2e-07 beyond PE_2PI, and the rectangle below runs from the negative of this
			// value to the positive.
			double phiOffset = PeDefs.PE_2PI + 2e-07;
			// When both standard parallels sit at the same pole, the horizon is a single inclusive
			// rectangle from -phiOffset to phiOffset in longitude and from -PE_PI2 to PE_PI2 in
			// latitude. Otherwise the normal cylindrical routine supplies the horizon.
			if (PeMacros.PE_EQ(phi1, phi2) && PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2)) {
				horizons = new PeHorizon [1];
				if (horizons != null) {
					horizons[0] = new PeHorizon ();
					horizons[0].nump = 1;
					horizons[0].kind = PeDefs.PE_HORIZON_RECT;
					horizons[0].inclusive = (int) PeDefs.PE_HORIZON_INCLUSIVE;
					horizons[0].size = 2;
					horizons[0].coord = new double [horizons[0].size, 2];
					if (horizons[0].coord != null) {
						horizons[0].coord [0, 0] = -(phiOffset);
						horizons[0].coord [0, 1]= -PeDefs.PE_PI2;
						horizons[0].coord [1, 0]= phiOffset;
						horizons[0].coord [1, 1] = PeDefs.PE_PI2;
					} else {
						horizons = null;
					}
				}
			} else {
				horizons = PeHorizonGCSrtns.normalCylindrical (sph, parm);
			}
			return horizons;
		}
						
		internal static PeHorizon [] horizonPCS (double [] sph, double [] parm)
		{
			PeHorizon [] horizons = null;
			double phi1 = parm[PeDefs.PE_PARM_PHI1];
			double phi2 = parm[PeDefs.PE_PARM_PHI2];

			// Standard parallels at opposite poles give no horizon, and pcsinfo returns -1 for the
			// same case.
			if (PeMacros.PE_EQ(phi1, -phi2) &&
					PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
				return horizons;

			// This writes into the caller's parm array. The central meridian becomes zero before
			// conic1 builds the horizon, and only the first horizon's points are then handed to
			// PePrjAlbers.forward.
			parm[PeDefs.PE_PARM_LAM0] = 0;
			horizons = PeHorizonPCSrtns.conic1 (sph, parm);
			if (horizons != null)
				PePrjAlbers.forward (sph, parm, horizons[0].size, horizons[0].coord, null, null);
			return horizons;
		}

		/// <summary>
		/// Fills six slots of parms and returns that count.
		/// </summary>
		internal static int defaults (PeParameter[] parms)
		{
			parms[PeDefs.PE_PARM_X0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_FALSE_EASTING);
			parms[PeDefs.PE_PARM_Y0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_FALSE_NORTHING);
			parms[PeDefs.PE_PARM_LAM0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_CENTRAL_MERIDIAN);
			parms[PeDefs.PE_PARM_K0] = PeParmList.getParameter (PeParameterDefs.PE_PAR_SCALE_FACTOR);
			parms[PeDefs.PE_PARM_PHI1] = PeParmList.getParameter (PeParameterDefs.PE_PAR_STANDARD_PARALLEL_1);
			parms[PeDefs.PE_PARM_PHI2] = PeParmList.getParameter (PeParameterDefs.PE_PAR_STANDARD_PARALLEL_2);

			return 6;
		}

		internal static int pcsinfo (PePCSInfo pcsinfo, PeProjcs projcs, double [] sph, double ang,
							 double [] parm)
		{
			double phi1 = parm[PeDefs.PE_PARM_PHI1];
			double phi2 = parm[PeDefs.PE_PARM_PHI2];

			// Set before the early return, so it stays true even when -1 is returned.
			pcsinfo.is_entire_world = true;
			if (PeMacros.PE_EQ(phi1, -phi2) &&
					PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2)) {
				return -1;
			}

			// Parallels symmetric about the equator put each pole on the edge as a point, and the
			// horizon is convex.
			if (PeMacros.PE_EQ(phi1, -phi2)) {
				pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
				pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
				pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
				pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.POINT;
				pcsinfo.is_horizon_convex_hull = true;
			}
			else if (PeMacros.PE_EQ(phi1, phi2) && PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2)) {
				pcsinfo.is_horizon_convex_hull = true;
				if (phi1 > 0) {		/*  North is top center  */
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;

					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				}
				else {				/*  South is top left */
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;

					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.INSIDE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				}
			}
			else if (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2) ||
					 PeMacros.PE_EQ(PeMacros.PE_ABS(phi2), PeDefs.PE_PI2)) {
				double ctop, rho1, rho2, CA, CB;
				// one_pole is the sign of whichever parallel lies at a pole, with phi1 checked
				// first.
				int one_pole = (PeMacros.PE_EQ(PeMacros.PE_ABS(phi1), PeDefs.PE_PI2))
						 ? (int) PeMacros.PE_SGN (1, phi1) : (int) PeMacros.PE_SGN (1, phi2);
				double a = sph[0];
				double es = sph[1];

				/*  one_pole is  1 = North is top one line/one side
				 *              -1 = South is top one line/one side  */
				if (one_pole > 0) {
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;

					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				}
				else {
					pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;

					pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
					pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				}
				// ctop decides the convex-hull flag below. On a sphere it is the mean of the two
				// sines: sines 1 and 0 give 0.5, so the flag is true, while sines 1 and 0.5 give
				// 0.75, so the flag is false.
				if (PeMacros.PE_SPHERE(es))
					ctop = (Math.Sin (phi1) + Math.Sin (phi2)) / 2;
				else {
					double rho_f;

					// On the ellipsoid, rho_f is the ratio of PeMath.auth_r (a, es) to a, squared.
					// If rho1 equals rho2, the denominator below would be zero, so sin(phi1) is
					// used instead.
					rho_f = PeMath.auth_r (a, es) / a;
					rho_f *= rho_f;

					/* Eqns. 3-15 and 3-16  */
					rho1 = 2.0 * rho_f * Math.Sin (PeMath.phi_to_beta (es, phi1));
					rho2 = 2.0 * rho_f * Math.Sin (PeMath.phi_to_beta (es, phi2));

					CA = Math.Cos (phi1) / PeMath.w (es, phi1);
					CB = Math.Cos (phi2) / PeMath.w (es, phi2);

					if (PeMacros.PE_EQ (rho1, rho2))
						ctop = Math.Sin (phi1);
					else
						ctop = (CA * CA - CB * CB) / (rho2 - rho1);
				}
				pcsinfo.is_horizon_convex_hull = PeMacros.PE_ABS(ctop) <= .5 ? true : false;
				pcsinfo.is_densification_needed = true;
			}
			else {
				pcsinfo.north_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
				pcsinfo.north_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;

				pcsinfo.south_pole_location = (int)PePCSInfo.POLE_LOCATION.EDGE_PCS;
				pcsinfo.south_pole_geometry = (int)PePCSInfo.POLE_GEOMETRY.LINE;
				// A general pair of standard parallels puts both poles on the edge as lines, and
				// the horizon is not treated as convex.
				pcsinfo.is_horizon_convex_hull = false;
				pcsinfo.is_densification_needed = true;
			}

			/*  Could be off the projection as it crosses the standard parallels.
			 *  Because of that we don't set the flag is_left_right_intersection.  */

			pcsinfo.is_central_meridian_vertical = true;
			// The central meridian is reported as parm[PE_PARM_LAM0] divided by ang.
			pcsinfo.central_meridian = parm[PeDefs.PE_PARM_LAM0] / ang;
			return 0;
		}

		internal static PeHorzListEntry vector = new PeHorzListEntry (
			PeProjectionDefs.PE_PRJ_ALBERS,
			new PeHorizonFunction (PeHznAlbers.horizonGCS),
			new PeHorizonFunction(PeHznAlbers.horizonPCS),
			null, null,
			new PePCSDefaultsFunction (PeHznAlbers.defaults),
			new PePCSInfoFunction (PeHznAlbers.pcsinfo));

	}

	/// <exclude/>
	public class PeHeader
	{
		/// <summary>
		/// mCode starts at -1, so a code &gt; 0 test such as the one in PeHTMethod.getAuth fails
		/// until setCode stores a positive code.
		/// </summary>
		internal int mType, mCode, mStatus, mID;
		internal string mName;
		internal string mAuthName, mAuthVersion;

		public PeHeader (int type)
		{
			mType = type;
			mStatus = 0;
			mCode = -1;
			mID = 0;
			mName = null;

			mAuthName = null;
			mAuthVersion = null;
		}

		/// <summary>
		/// Only the string fields are cleared; type, code, status and ID keep their values.
		/// </summary>
		public void Delete ()
		{
			mName = null;
			mAuthName = null;
			mAuthVersion = null;
		}

		/// <summary>
		/// Copies every field. The strings are shared, but since .NET strings are immutable,
		/// neither header can change them through the other.
		/// </summary>
		public PeHeader clone ()
		{
			PeHeader hdr = new PeHeader (mType);
			hdr.mStatus = mStatus;
			hdr.mCode = mCode;
			hdr.mID = mID;
			hdr.mName = mName;
			hdr.mAuthName = mAuthName;
			hdr.mAuthVersion = mAuthVersion;
			return hdr;
		}
    
		public int getType () { return mType; }
		public int getStatus () { return mStatus; }
		public int getID () { return mID; }
		public string  getName () { return mName; }
		public int getCode () { return mCode; }
		public string getAuthName () { return mAuthName; }
		public string getAuthVersion () { return mAuthVersion; }

		public void setType (int type) { mType = type; }
		public void setStatus (int status) { mStatus = status; }
		public void setID (int id) { mID = id; }
		public void setName (string s) { mName = s; }
		/// <summary>
		/// The code, authority name and authority version are always set together.
		/// </summary>
		public void setCode (int code, string authName, string authVersion)
		{
			mCode = code;
			mAuthName = authName;
			mAuthVersion = authVersion;
		}
	}
}
