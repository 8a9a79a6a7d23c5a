/*
 * Registers the horizon callbacks for list entry 43019. horizonGCS hands off to a shared
 * normal-cylindrical outline, and horizonPCS builds a world outline and projects it with
 * PePrjWinkelII.forward. defaults supplies the parameter list, and pcsinfo reuses PeHznWinkelI's
 * info routine.
 */
namespace ESRI.ArcGIS.PE {
    internal class PeHznWinkelII {
        internal static PeHorzListEntry vector = new PeHorzListEntry(43019,
            new PeHorizonFunction(horizonGCS),
            new PeHorizonFunction(horizonPCS),
            null,
            null,
            new PePCSDefaultsFunction(defaults),
            new PePCSInfoFunction(pcsinfo));

        internal static PeHorizon[] horizonGCS(double[] sph, double[] parm) {
            return PeHorizonGCSrtns.normalCylindrical(sph, parm);
        }

        internal static PeHorizon[] horizonPCS(double[] sph, double[] parm) {
            PeHorizon[] horizon = null;
            horizon = PeHorizonPCSrtns.worldStraightLinePolesSetup(0.25, 0.10, 89.0, 2.0e-13);
            // Zeroes parm[2] in the caller's array, so the outline is projected with that value at
            // zero and the caller keeps the change.
            parm[2] = 0.0;
            if (horizon != null)
                PePrjWinkelII.forward(sph, parm, horizon[0].size, horizon[0].coord, null, null);
            return horizon;
        }

        internal static int defaults(PeParameter[] parms) {
            parms[0] = PeParmList.getParameter(100001);
            parms[1] = PeParmList.getParameter(100002);
            parms[2] = PeParmList.getParameter(100010);
            parms[3] = PeParmList.getParameter(100025);
            return 4;
        }

        internal static int pcsinfo(PePCSInfo pcsinfo, PeProjcs projcs, double[] sph, double ang, double[] parm) {
            return PeHznWinkelI.pcsinfo(pcsinfo, projcs, sph, ang, parm);
        }
    }
}
