/*
 * Code 43012 is registered with the same callback pattern as Eckert III, but the projected outline
 * goes through PePrjEckertIV.forward. It also has fun, an equation in x whose root is found
 * against a target value args[0].
 */
using System;

namespace ESRI.ArcGIS.PE {

    class PeHznEckertIV {
        static internal PeHorzListEntry vector = new PeHorzListEntry (
            43012,                                      // Code for EckertIV
            new PeHorizonFunction (horizonGCS),
            new PeHorizonFunction (horizonPCS),
            null,
            null,
            new PePCSDefaultsFunction (defaults),
            new PePCSInfoFunction (pcsinfo));

        static internal PeHorizon[] horizonGCS (double[] sph, double[] parm) {
            return PeHorizonGCSrtns.normalCylindrical (sph, parm);
        }

        static internal PeHorizon[] horizonPCS (double[] sph, double[] parm) {
            PeHorizon[]  hznarray = null;
        
            // As in Eckert III, the central meridian slot is zeroed in the caller's array before
            // the outline is projected.
            hznarray = PeHorizonPCSrtns.worldStraightLinePolesSetup (0.25, 0.1, 89.0, 2.0e-13);
            parm[2] = 0.0;

            if (hznarray != null) {
                PePrjEckertIV.forward (sph, parm, hznarray[0].size, hznarray[0].coord, null, null);
            }

            return hznarray;
        }

        static internal int defaults (PeParameter[] parms) {
            parms[0] = PeParmList.getParameter (100001);    // False easting
            parms[1] = PeParmList.getParameter (100002);    // False northing
            parms[2] = PeParmList.getParameter (100010);    // Central meridian
            // Three slots, 0 to 2, are filled.
            return 3;
        }

        static internal int pcsinfo (PePCSInfo pcsinfo, PeProjcs projcs, double[]    sph, 
                                                                         double      ang,
                                                                         double[]    parm) {
            // Basically the same as PeHznEckertI
            return PeHznEckertI.pcsinfo (pcsinfo, projcs, sph, ang, parm);
        }

        /// <summary>
        /// fun returns x + sin x cos x + 2 sin x − args[0]. Its derivative is 2cos²x + 2cos x,
        /// which is never negative on [−π/2, π/2], so the function rises across that range. At x =
        /// 0 it gives −args[0], and at x = π/2 it gives about 3.5708 − args[0], so one root exists
        /// when |args[0]| ≤ π/2 + 2.
        /// </summary>
        static internal double fun (double x, double[] args) {
            double sin_x = Math.Sin (x);
            double cos_x = Math.Cos (x);

            return x + sin_x*cos_x + 2.0*sin_x - args[0];
        }
    }
}
