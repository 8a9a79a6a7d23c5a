/*
 * Supplies the horizon data for one projection through a registration entry of delegates. The
 * geographic horizon comes from the shared normal-cylindrical routine. The projected horizon is a
 * closed seven-vertex outline along longitudes ±MAX_LON and latitudes ±pi/2, passed through
 * PePrjEckertII.forward. Default parameters fill three slots, and projection info is taken from
 * PeHznEckertI.
 */
namespace ESRI.ArcGIS.PE
{
	internal class PeHznEckertII
	{
		/// <summary>
		/// The entry ties code 43014 to this class's delegates; the two null slots are left empty
		/// for this projection.
		/// </summary>
		internal static PeHorzListEntry vector = new PeHorzListEntry(43014,
			new PeHorizonFunction(PeHznEckertII.horizonGCS),
			new PeHorizonFunction(PeHznEckertII.horizonPCS),
			null,
			null,
			new PePCSDefaultsFunction(PeHznEckertII.defaults),
			new PePCSInfoFunction(PeHznEckertII.pcsinfo));

		/// <summary>
		/// Just under pi, by about 2e-13, so the side vertices sit a hair inside ±pi.
		/// </summary>
		private const double MAX_LON = 3.1415926535895933;
		private const double HALF_PI = 1.5707963267948966;

		//---------------------------------------------------------------------
		internal static PeHorizon[] horizonGCS(double[] sph, double[] parm)
		{
			return PeHorizonGCSrtns.normalCylindrical(sph, parm);
		}

		//---------------------------------------------------------------------
		internal static PeHorizon[] horizonPCS(double[] sph, double[] parm)
		{
			PeHorizon[] horizon = null;
			horizon = new PeHorizon[1];
			if (horizon != null)
			{
				horizon[0] = new PeHorizon();
				horizon[0].nump = 1;
				horizon[0].kind = 1;
				horizon[0].inclusive = 1;
				horizon[0].replicate = 0;
				// Seven vertices: up the left edge (three points), across the top, down the right
				// edge (three points), and back to the start. The last vertex repeats the first to
				// close the ring.
				horizon[0].size = 4 + 3;
				horizon[0].coord = new double[horizon[0].size,2];
				if (horizon[0].coord != null)
				{
					horizon[0].coord[0, 0] = -MAX_LON;
					horizon[0].coord[0, 1] = -HALF_PI;
					horizon[0].coord[1, 0] = -MAX_LON;
					horizon[0].coord[1, 1] = 0.0;
					horizon[0].coord[2, 0] = -MAX_LON;
					horizon[0].coord[2, 1] = HALF_PI;
					horizon[0].coord[3, 0] = MAX_LON;
					horizon[0].coord[3, 1] = HALF_PI;
					horizon[0].coord[4, 1] = 0.0;
					horizon[0].coord[4, 0] = MAX_LON;
					horizon[0].coord[5, 0] = MAX_LON;
					horizon[0].coord[5, 1] = -HALF_PI;
					horizon[0].coord[6, 0] = -MAX_LON;
					horizon[0].coord[6, 1] = -HALF_PI;
					// Zeroes the central meridian in the caller's array, so the outline is
					// projected about meridian 0; the caller sees this change.
					parm[2] = 0.0;
					// Projects the ring's coordinates; the same horizon array is returned
					// afterwards.
					PePrjEckertII.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
				}
				else
					horizon = null;
			}
			return horizon;
		}
		//---------------------------------------------------------------------
		internal static int defaults(PeParameter[] parms)
		{
			// Three slots are filled, and the returned count matches them.
			parms[0] = PeParmList.getParameter(100001);
			parms[1] = PeParmList.getParameter(100002);
			parms[2] = PeParmList.getParameter(100010);
			return 3;
		}

		//---------------------------------------------------------------------
		internal static int pcsinfo(PePCSInfo pcsinfo,
		PeProjcs projcs,
		double[] sph,
		double ang,
		double[] parm)
		{
			return PeHznEckertI.pcsinfo(pcsinfo, projcs, sph, ang, parm);
		}
	}
}
