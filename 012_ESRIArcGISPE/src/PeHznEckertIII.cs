
/*
 * Code 43013 is registered with a set of horizon callbacks. The geographic horizon comes from
 * PeHorizonGCSrtns.normalCylindrical. The projected horizon takes the outline built by
 * worldStraightLinePolesSetup and runs it through PePrjEckertIII.forward. Defaults supply three
 * parameters, and pcsinfo reuses PeHznEckertI.
 */
namespace ESRI.ArcGIS.PE {
    class PeHznEckertIII {
        static internal PeHorzListEntry vector = new PeHorzListEntry (
            43013,                                      // Code for EckertIII 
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
        
            // Slot 2 is the central meridian slot filled by defaults. It is zeroed before
            // projecting, so the outline is centred on zero, and this also changes the caller's
            // parm array.
            hznarray = PeHorizonPCSrtns.worldStraightLinePolesSetup (0.25, 0.1, 89.0, 2.0e-13);
            parm[2] = 0.0;

            // If setup returns null, no projection happens and null is passed back.
            if (hznarray != null) {
                PePrjEckertIII.forward (sph, parm, hznarray[0].size, hznarray[0].coord, null, null);
            }

            return hznarray;
        }

        static internal int defaults (PeParameter[] parms) {
            parms[0] = PeParmList.getParameter (100001);    // False easting
            parms[1] = PeParmList.getParameter (100002);    // False northing
            parms[2] = PeParmList.getParameter (100010);    // Central meridian
            // The return value is the number of slots filled, 0 to 2.
            return 3;
        }

        static internal int pcsinfo (PePCSInfo pcsinfo, PeProjcs projcs, double[]    sph, 
                                                                         double      ang,
                                                                         double[]    parm) {
            // Basically the same as PeHznEckertI
            return PeHznEckertI.pcsinfo (pcsinfo, projcs, sph, ang, parm);
        }
    }
}
