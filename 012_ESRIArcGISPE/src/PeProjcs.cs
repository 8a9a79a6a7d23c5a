/*
 * Models a projected coordinate system: a geographic system, a projection, a 16-slot parameter
 * array indexed by parameter list position, a linear unit and optional authority and metadata, all
 * released by Delete. Instances come from the validating constructor or fromArgs, from fromString,
 * which tokenizes text and hands the tokens to parse, or from clone and cloneAlterUnits; toString
 * writes the bracketed text form back. The four horizon generators and loadConstants share one
 * step: parameters are scaled by the unit factors, missing slots defaulted and the spheroid
 * reduced to axis and squared eccentricity, then the projection's function is called.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    public class PeProjcs : PeCoordsys
    {
        private PeAuthority		mAuthority;
        private PeMetadata			mMetadata;
        private PeGeogcs			mGeogcs;
        private PeProjection		mProjection;
        /// <summary>
        /// Slot n holds the parameter whose parameter list entry has index n, or null; clone,
        /// Delete, toString, isEqualNoName and the horizon methods read exactly 16 slots, and parse
        /// always builds 16.
        /// </summary>
        private PeParameter[]		mParameters;
        private PeLinunit			mLinunit;

        /// <summary>
        /// Constants cached by loadConstants; owned here and released by unloadConstants or Delete,
        /// and not copied by clone.
        /// </summary>
        private PeConstants			mPCSconstants;
        /// <summary>
        /// Outcome of the last loadConstants: 0 none loaded, 1 loaded, -1 the constants function
        /// returned null, 2 the projection has no constants function.
        /// </summary>
        private int					mConstStatus;

        /// <summary>
        /// Sets every member to null and makes a fresh header; both constructors run it first, so
        /// any field a caller or parse does not set stays null.
        /// </summary>
        private void init()
        {
            mHdr = new PeHeader(2);

            mAuthority = null;
            mMetadata = null;
            mGeogcs = null;
            mProjection = null;
            mParameters = null;
            mLinunit = null;
            mPCSconstants = null;
            mConstStatus = 0;
        }

        /// <summary>
        /// Leaves an empty shell that clone or parse then fills; geogcs, projection and unit are
        /// null until then.
        /// </summary>
        internal PeProjcs()
        {
            init();
            return;
        }
        public PeProjcs(string name, PeGeogcs geogcs, PeProjection projection, PeParameter[] parameters, PeLinunit linunit)
        {
            // All checks run before init, so a rejected call builds nothing; a null name passes
            // the length check, and names of 80 or more characters are refused.
            if (name != null && name.Length >= 80) { throw new PeProjectionException("PeProjcs()", 354, name); }
            if (geogcs == null) { throw new PeProjectionException("PeProjcs()", 331); }
            if (projection == null) { throw new PeProjectionException("PeProjcs()", 328); }
            if (linunit == null) { throw new PeProjectionException("PeProjcs()", 324); }
            if (parameters == null) { throw new PeProjectionException("PeProjcs()", 330); }
            init();

            // A name found in the projected system synonym list is stored under the spelling that
            // list gives; parse runs the same lookup.
            mHdr.setName(PeSynonym.lookup(name, PeProjcsSyns.getList()));

            // Status 1 marks an object built from arguments; parse sets 2.
            mHdr.setStatus(1);
            mAuthority = null;
            mGeogcs = geogcs;
            mProjection = projection;
            // The caller's array is kept as is, not copied, so later changes to it show through
            // here.
            mParameters = parameters;
            mLinunit = linunit;

            mPCSconstants = null;
            return;
        }


        /// <summary>
        /// Same checks as the constructor, but any PeProjectionException becomes a null result.
        /// </summary>
        public static PeProjcs fromArgs(string name, PeGeogcs geogcs, PeProjection projection, PeParameter[] parameters, PeLinunit linunit)
        {
            PeProjcs projcs = null;
            try
            {
                projcs = new PeProjcs(name, geogcs, projection, parameters, linunit);
            }
            catch (PeProjectionException e) { projcs = null; }
            return projcs;
        }


        public static PeProjcs fromString(string str)
        {
            PeProjcs projcs = null;
            try
            {
                // A null string is thrown and caught below, so it also yields null.
                if (str == null) { throw new PeProjectionException("PeProjcs.fromString()", 456); }
                PeTokenList tl = new PeTokenList();
                // A nonzero tokenizer result leaves projcs null; the index that parse returns is
                // not used, so only the construct starting at token 0 is read.
                if (tl.parse(str, "projcs") == 0)
                {
                    projcs = new PeProjcs();
                    projcs.parse(tl, 0);
                    tl.Delete();
                    tl = null;
                }
            }
            catch (PeProjectionException e) { projcs = null; }
            return projcs;
        }

        /// <summary>
        /// Deep copy of the header, authority, metadata, geogcs, projection, unit and the 16
        /// parameter slots; geogcs, projection and unit must be non-null. The cached constants are
        /// not copied, so the copy reports status 0 until loadConstants runs on it.
        /// </summary>
        public override PeObject clone()
        {
            PeProjcs cloned_projcs = new PeProjcs();
            cloned_projcs.mHdr = mHdr.clone();
            cloned_projcs.mAuthority = (mAuthority == null) ? null : (PeAuthority)mAuthority.clone();
            cloned_projcs.mMetadata = (mMetadata == null) ? null : (PeMetadata)mMetadata.clone();
            cloned_projcs.mGeogcs = (PeGeogcs)mGeogcs.clone();
            cloned_projcs.mProjection = (PeProjection)mProjection.clone();
            cloned_projcs.mLinunit = (PeLinunit)mLinunit.clone();

            cloned_projcs.mParameters = new PeParameter[16];
            for (int n = 0; n < 16; n++)
            {
                if (mParameters[n] == null) { cloned_projcs.mParameters[n] = null; }
                else { cloned_projcs.mParameters[n] = (PeParameter)mParameters[n].clone(); }
            }
            return cloned_projcs;
        }

        public override void Delete()
        {
            // After Delete every member is null, so the object must not be used again.
            // A system handed to several owners is deleted by each of them; only the first call has work to do.
            if (mHdr == null) return;
            mHdr.Delete(); mHdr = null;
            if (mAuthority != null) { mAuthority.Delete(); } mAuthority = null;
            if (mMetadata != null) { mMetadata.Delete(); } mMetadata = null;
            if (mGeogcs != null) { mGeogcs.Delete(); } mGeogcs = null;
            if (mProjection != null) { mProjection.Delete(); } mProjection = null;
            if (mParameters != null)
            {
                for (int n = 0; n < 16; n++)
                {
                    if (mParameters[n] != null) { mParameters[n].Delete(); mParameters[n] = null; }
                }
                mParameters = null;
            }
            if (mLinunit != null) { mLinunit.Delete(); } mLinunit = null;
            // The cached constants are owned too and released with the rest.
            if (mPCSconstants != null) { mPCSconstants.Delete(); } mPCSconstants = null;
            return;
        }

        public override bool isEqual(PeObject peobj)
        {
            // Null, or anything that is not a PeProjcs, compares unequal.
            if (peobj != null && peobj is PeProjcs) { return isEqual((PeProjcs)peobj); }
            return false;
        }

        public bool isEqual(PeCoordsys coordsys)
        {
            if (coordsys != null && coordsys is PeProjcs) { return isEqual((PeProjcs)coordsys); }
            return false;
        }

        public bool isEqual(PeProjcs projcs)
        {
            if (projcs == null) { return false; }
            // Content is compared first, then the names through PeString.equals.
            if (!isEqualNoName(projcs)) { return false; }
            if (!PeString.equals(getName(), projcs.getName())) { return false; }
            return true;
        }

        /// <summary>
        /// Compares the parameters slot by slot, then geogcs, projection and unit; authority and
        /// metadata are ignored. Presence must match in every slot: a system with slot 5 empty
        /// differs from one that holds 1.0 there, even though loadConstants treats an empty slot 5
        /// as 1.
        /// </summary>
        public bool isEqualNoName(PeProjcs projcs)
        {
            if (projcs == null) { return false; }
            // One array null and the other not means unequal; two null arrays pass.
            if ((mParameters != null) && (projcs.mParameters == null) || (mParameters == null) && (projcs.mParameters != null))
            {
                return false;
            }
            if (mParameters != null)
            {
                for (int n = 0; n < 16; n++)
                {
                    if ((mParameters[n] != null) && (projcs.mParameters[n] == null) || (mParameters[n] == null) && (projcs.mParameters[n] != null))
                    {
                        return false;
                    }
                    if (mParameters[n] != null && !mParameters[n].isEqual(projcs.mParameters[n])) { return false; }
                }
            }
            // These three members are dereferenced, so this object must have them set.
            if (!mGeogcs.isEqual(projcs.mGeogcs)) { return false; }
            if (!mProjection.isEqual(projcs.mProjection)) { return false; }
            if (!mLinunit.isEqual(projcs.mLinunit)) { return false; }
            return true;
        }

        public override string toString() { return toString(0); }

        /// <summary>
        /// Bit 2 of mode exports this system's authority and passes mode unchanged to every child.
        /// Bit 1 alone also exports it but clears bits 1 and 2 for the children, so mode 1 gives
        /// the children mode 0 and only the outer authority is written; mode 3 takes the bit 2
        /// path. With neither bit set no authority is written, even if one is stored.
        /// </summary>
        public override string toString(int mode)
        {
            PeAuthority authority = null;
            int mode_all_true = mode;   //copy of mode;
            if ((mode_all_true & 2) != 0) { authority = getAuth(); }	//export authority too
            else if ((mode_all_true & 1) != 0) {
                authority = getAuth();				// export only if authority is defined
                mode_all_true &= ~3; // turn off export authority flags
            }

            // Output has the form PROJCS[name,geogcs,projection, parameters in slot order, unit,
            // metadata, authority], with the name in double quotes and the last two only when
            // present.
            string buf = "projcs".ToUpper() + "[\"" + getName() + "\"," + mGeogcs.toString(mode_all_true) + "," + mProjection.toString(mode_all_true);
            if (mParameters != null)
            {
                for (int n = 0; n < 16; n++)
                {
                    if (mParameters[n] != null) { buf += "," + mParameters[n].toString(mode_all_true); }
                }
            }
            buf += "," + mLinunit.toString(mode_all_true);
            if (mMetadata != null) { buf += "," + mMetadata.toString(mode_all_true); }
            if (authority != null) { buf += "," + authority.toString(mode_all_true); }
            buf += "]";
            return buf;
        }


        /// <summary>
        /// Builds the authority from the header on first demand when the header code is positive,
        /// and caches it; if that construction throws, null is returned and the build is tried
        /// again on the next call. A code of zero or less gives null.
        /// </summary>
        public override PeAuthority getAuth()
        {
            if (mAuthority != null) { return mAuthority; }
            else if (mHdr.getCode() > 0)
            {
                try {mAuthority = new PeAuthority(mHdr);}
                catch (PeProjectionException e)   {mAuthority = null;}
                return mAuthority;
            }
            return null;
        }

        /// <summary>
        /// Deletes any authority held and takes ownership of the new one; null clears it.
        /// </summary>
        public override void setAuth(PeAuthority authority)
        {
            if (mAuthority != null) { mAuthority.Delete(); }
            mAuthority = authority;
            return;
        }
        /// <summary>
        /// These getters hand out the held objects themselves, not copies, and Delete on this
        /// system deletes them.
        /// </summary>
        public PeGeogcs getGeogcs() { return mGeogcs; }
        public PeProjection getProjection() { return mProjection; }
        public PeParameter[] getParameters() { return mParameters; }
        public PeLinunit getUnit() { return mLinunit; }
        public override PeMetadata getMetadata() { return mMetadata; }
        /// <summary>
        /// Same ownership rule as setAuth: the old metadata is deleted and the new object is kept.
        /// </summary>
        public override void setMetadata(PeMetadata metadata) {
            if (mMetadata != null) { mMetadata.Delete(); }
            mMetadata = metadata;
            return;
        }

        /* ---------------------------------------------------------------------------------------*/

        public PeProjcs cloneAlterUnits(PeLinunit linunit, PeAngunit angunit)
        {
            // cloneAlterUnits returns a copy expressed in new units, or null on a
            // PeProjectionException; a null argument keeps the current unit of that kind. A unit
            // change rescales the stored parameter values and builds a new system through the
            // public constructor, so the name is checked again and the result carries no
            // authority, metadata or cached constants.
            int n, m;
            bool chg_linunit = false;
            bool chg_angunit = false;
            double u0, u1, parm;
            // Ratios of old to new unit factor; each stays 1.0 while its unit is unchanged.
            double i2d = 1.0;
            double i2l = 1.0;
            //
            string name, geogcs_name;
            PeAngunit cloned_angunit;
            PeLinunit cloned_linunit;
            PeGeogcs geogcs, new_geogcs;
            PeProjcs projcs = null;
            PeDatum datum;
            PePrimem primem;
            //
            PeProjection cloned_projection;
            PeParameter[] mod_parms;
            //
            int nlin = 2;
            // Slots 0 and 1 take the linear rescale; the ten slots in angdat take the angular one,
            // the same angular slots that the horizon methods and loadConstants convert.
            int[] lindat = { 0, 1 };

            int nang = 10;
            int[] angdat = { 2, 6, 8, 3, 9, 4, 10, 11, 7, 14 };

            try {
                if (linunit == null && angunit == null)
                { // just do a clone
                    // With no unit given this is a plain clone, which keeps authority and
                    // metadata.
                    projcs = (PeProjcs)clone();
                    return projcs;
                }

                // test for change in units
                u0 = mLinunit.getUnitFactor();
                // Example: an old factor of 1.0 and a new one of 0.3048 give i2l of about 3.2808,
                // so a slot 0 value of 100000 becomes about 328084. Factors equal under PE_EQ
                // leave chg_linunit false.
                u1 = (linunit == null) ? u0 : linunit.getUnitFactor();
                if (!PeMacros.PE_EQ(u0, u1)) { chg_linunit = true; i2l = u0 / u1; }

                u0 = mGeogcs.getUnit().getUnitFactor();
                u1 = (angunit == null) ? u0 : angunit.getUnitFactor();
                // The angular ratio works the same way, against the unit factor of the geographic
                // system.
                if (!PeMacros.PE_EQ(u0, u1)) { chg_angunit = true; i2d = u0 / u1; }

                if (chg_linunit || chg_angunit)
                { // clone with change in units
                    name = getName();
                    cloned_projection = (PeProjection)mProjection.clone();
                    // Every slot is cloned first, so slots outside the rescale lists carry over
                    // unchanged.
                    mod_parms = new PeParameter[mParameters.Length];
                    for (n = 0; n < mod_parms.Length; n++) { mod_parms[n] = (mParameters[n] == null) ? null : (PeParameter)mParameters[n].clone(); }

                    if (chg_angunit)
                    {
                        for (n = 0; n < nang; n++)
                        {
                            m = angdat[n];
                            // Reads the original value and writes the clone, so the source system
                            // is not modified; the clone exists whenever the original slot does.
                            if (mParameters[m] != null) { parm = mParameters[m].getValue() * i2d; mod_parms[m].setValue(parm); }
                        }
                        // The new geographic system keeps the old name and copies of the datum and
                        // prime meridian but takes the new angular unit; angunit is non-null here,
                        // because a null angunit sets both factors to the same value.
                        geogcs = mGeogcs;
                        geogcs_name = geogcs.getName();
                        datum = (PeDatum)geogcs.getDatum().clone();
                        primem = (PePrimem)geogcs.getPrimem().clone();
                        cloned_angunit = (PeAngunit)angunit.clone();
                        new_geogcs = new PeGeogcs(geogcs_name, datum, primem, cloned_angunit);
                    }
                    else { new_geogcs = (PeGeogcs)mGeogcs.clone(); }

                    if (chg_linunit)
                    {
                        for (n = 0; n < nlin; n++)
                        {
                            m = lindat[n];
                            if (mParameters[m] != null) { parm = mParameters[m].getValue() * i2l; mod_parms[m].setValue(parm); }
                        }
                        cloned_linunit = (PeLinunit)linunit.clone();
                        // The public constructor checks the arguments again; if it throws, the
                        // catch below returns null.
                        projcs = new PeProjcs(name, new_geogcs, cloned_projection, mod_parms, cloned_linunit);
                    }
                    else
                    {
                        cloned_linunit = (PeLinunit)mLinunit.clone();
                        projcs = new PeProjcs(name, new_geogcs, cloned_projection, mod_parms, cloned_linunit);
                    }
                }
                else { projcs = (PeProjcs)clone(); }
            }
            catch (PeProjectionException e) { projcs = null; }
            return projcs;
        }

        /* ---------------------------------------------------------------------------------------*/


        public PeHorizon[] horizonGcsGenerate()
        {
            // horizonGcsGenerate asks the projection's geographic horizon function for outline
            // polygons and returns them in this system's angular unit, or null when the projection
            // has no such function or the function returns null.
            PeGeogcs geogcs = getGeogcs();
            PeDatum datum = geogcs.getDatum();
            PeSpheroid spheroid = datum.getSpheroid();
            PeAngunit angunit = geogcs.getUnit();
            PeLinunit linunits = getUnit();

            PeParameter[] pm = new PeParameter[16];
            PeHorizon[] horizons_projected = null;
            PeHorizonFunction horizon_gcs;
            double u2m, d2r;
            // sph holds the semi-major axis and the squared eccentricity derived from the
            // flattening.
            double[] sph = new double[2];
            double[] pv = new double[16];

            //  get and convert projection constants
            geogcs = getGeogcs();
            datum = geogcs.getDatum();
            spheroid = datum.getSpheroid();
            angunit = geogcs.getUnit();
            linunits = getUnit();
            pm = getParameters();
            d2r = angunit.getUnitFactor();
            u2m = linunits.getUnitFactor();
            sph[0] = spheroid.getAxis();
            // f(2-f) is the squared eccentricity: a flattening of 1/298.257223563 gives about
            // 0.00669438.
            sph[1] = spheroid.getFlattening(); sph[1] = sph[1] * (2 - sph[1]);
            horizon_gcs = mProjection.getHorizonGcs();
            if (horizon_gcs == null) { return null; }


            // convert projection parms on the fly
            for (int i = 0; i < 16; i++)
            {
                // Empty slots read as 0.0 before scaling; pm must have at least 16 slots.
                pv[i] = (pm[i] != null) ? pm[i].getValue() : 0.0;
            }

            // Angular slots are multiplied by the angular unit factor and slots 0 and 1 by the
            // linear one, so the horizon function gets every value in the base units those factors
            // refer to.
            pv[2] *= d2r;
            pv[8] *= d2r;
            pv[9] *= d2r;
            pv[10] *= d2r;
            pv[6] *= d2r;
            pv[3] *= d2r;
            pv[4] *= d2r;
            pv[11] *= d2r;
            pv[7] *= d2r;

            pv[14] *= d2r;
            pv[0] *= u2m;
            pv[1] *= u2m;

            // Slot 15 is scaled as a length only when its parameter code is 100005; otherwise it
            // passes through unscaled.
            if (pm[15] != null && pm[15].getCode() == 100005)
            {
                pv[15] *= u2m;
            }

            // Defaults for empty slots: 1.0 for slot 5, and slot 4 copies slot 3. The copy comes
            // after the scaling, so slot 3's value is scaled once, not twice.
            if (pm[5] == null) { pv[5] = 1.0; }
            if (pm[4] == null) { pv[4] = pv[3]; }

            // sph and pv are the only inputs; pv is local, so the stored parameters keep their
            // values.
            horizons_projected = horizon_gcs.Invoke(sph, pv);

            // convert back to angular units on return from projection package
            if (horizons_projected != null)
            {
                // The horizon count is read from the first element's nump, so a non-null result
                // must have at least one element; each horizon's size gives how many coordinate
                // pairs to rescale.
                for (int n = 0; n < horizons_projected[0].nump; n++)
                {
                    for (int m = 0; m < horizons_projected[n].size; m++)
                    {
                        horizons_projected[n].coord[m, 0] /= d2r;
                        horizons_projected[n].coord[m, 1] /= d2r;
                    }
                }
            }

            return horizons_projected;
        }

        /// <summary>
        /// Same preparation as horizonGcsGenerate, but the projection's projected horizon function
        /// is called and the results are linear coordinates.
        /// </summary>
        public PeHorizon[] horizonPcsGenerate()
        {
            PeGeogcs geogcs = getGeogcs();
            PeDatum datum = geogcs.getDatum();
            PeSpheroid spheroid = datum.getSpheroid();
            PeAngunit angunit = geogcs.getUnit();
            PeLinunit linunits = getUnit();
            PeParameter[] pm = new PeParameter[16];
            PeHorizon[] horizons_projected = null;
            PeHorizonFunction horizon_pcs;
            double u2m, d2r;
            double[] sph = new double[2];
            double[] pv = new double[16];

            //  get and convert projection constants
            geogcs = getGeogcs();
            datum = geogcs.getDatum();
            spheroid = datum.getSpheroid();
            angunit = geogcs.getUnit();
            linunits = getUnit();
            pm = getParameters();
            d2r = angunit.getUnitFactor();
            u2m = linunits.getUnitFactor();
            sph[0] = spheroid.getAxis();
            sph[1] = spheroid.getFlattening(); sph[1] = sph[1] * (2 - sph[1]);
            horizon_pcs = mProjection.getHorizonPcs();
            if (horizon_pcs == null) { return null; }

            // convert projection parms on the fly
            for (int i = 0; i < 16; i++)
            {
                pv[i] = (pm[i] != null) ? pm[i].getValue() : 0.0;
            }

            pv[2] *= d2r;
            pv[8] *= d2r;
            pv[9] *= d2r;
            pv[10] *= d2r;
            pv[6] *= d2r;
            pv[3] *= d2r;
            pv[4] *= d2r;
            pv[11] *= d2r;
            pv[7] *= d2r;
            pv[14] *= d2r;

            pv[0] *= u2m;
            pv[1] *= u2m;

            if (pm[15] != null && pm[15].getCode() == 100005)
            {
                pv[15] *= u2m;
            }

            if (pm[5] == null) { pv[5] = 1.0; }
            if (pm[4] == null) { pv[4] = pv[3]; }

            horizons_projected = horizon_pcs(sph, pv);

            if (horizons_projected != null)
            {
                for (int n = 0; n < horizons_projected[0].nump; n++)
                {
                    for (int m = 0; m < horizons_projected[n].size; m++)
                    {
                        // Slots 0 and 1 are added back while still in base units, and then
                        // everything is divided by the linear factor. Example: a factor of 0.3048
                        // and a slot 0 value of 1000 make pv[0] 304.8, so a returned x of 0
                        // becomes 304.8 and then 1000 in this system's unit.
                        horizons_projected[n].coord[m, 0] += pv[0];
                        horizons_projected[n].coord[m, 1] += pv[1];
                        horizons_projected[n].coord[m, 0] /= u2m;
                        horizons_projected[n].coord[m, 1] /= u2m;
                    }
                }
            }
            return horizons_projected;
        }

        /// <summary>
        /// Same as horizonGcsGenerate, except that the projection's raster geographic horizon
        /// function is used.
        /// </summary>
        public PeHorizon[] horizonGcsRasterGenerate()
        {
            PeGeogcs geogcs = getGeogcs();
            PeDatum datum = geogcs.getDatum();
            PeSpheroid spheroid = datum.getSpheroid();
            PeAngunit angunit = geogcs.getUnit();
            PeLinunit linunits = getUnit();
            PeParameter[] pm = new PeParameter[16];
            PeHorizon[] horizons_projected = null;
            PeHorizonFunction horizon_gcs;
            double u2m, d2r;
            double[] sph = new double[2];
            double[] pv = new double[16];

            //  get and convert projection constants
            geogcs = getGeogcs();
            datum = geogcs.getDatum();
            spheroid = datum.getSpheroid();
            angunit = geogcs.getUnit();
            linunits = getUnit();
            pm = getParameters();
            d2r = angunit.getUnitFactor();
            u2m = linunits.getUnitFactor();
            sph[0] = spheroid.getAxis();
            sph[1] = spheroid.getFlattening(); sph[1] = sph[1] * (2 - sph[1]);

            horizon_gcs = mProjection.getHorizonGcsRaster();
            if (horizon_gcs == null) { return null; }

            // convert projection parms on the fly
            for (int i = 0; i < 16; i++)
            {
                pv[i] = (pm[i] != null) ? pm[i].getValue() : 0.0;
            }

            pv[2] *= d2r;
            pv[8] *= d2r;
            pv[9] *= d2r;
            pv[10] *= d2r;
            pv[6] *= d2r;
            pv[3] *= d2r;
            pv[4] *= d2r;
            pv[11] *= d2r;
            pv[7] *= d2r;
            pv[14] *= d2r;

            pv[0] *= u2m;
            pv[1] *= u2m;

            if (pm[15] != null && pm[15].getCode() == 100005)
            {
                pv[15] *= u2m;
            }

            if (pm[5] == null) { pv[5] = 1.0; }
            if (pm[4] == null) { pv[4] = pv[3]; }


            horizons_projected = horizon_gcs(sph, pv);

            // convert back to angular units on return from projection package
            if (horizons_projected != null)
            {
                for (int n = 0; n < horizons_projected[0].nump; n++)
                {
                    for (int m = 0; m < horizons_projected[n].size; m++)
                    {
                        horizons_projected[n].coord[m, 0] /= d2r;
                        horizons_projected[n].coord[m, 1] /= d2r;
                    }
                }
            }

            return horizons_projected;
        }

        /// <summary>
        /// Raster counterpart of horizonPcsGenerate; its results are only divided by the linear
        /// factor, and no offset from slots 0 and 1 is added.
        /// </summary>
        public PeHorizon[] horizonPcsRasterGenerate()
        {
            PeGeogcs geogcs = getGeogcs();
            PeDatum datum = geogcs.getDatum();
            PeSpheroid spheroid = datum.getSpheroid();
            PeAngunit angunit = geogcs.getUnit();
            PeLinunit linunits = getUnit();
            PeParameter[] pm = new PeParameter[16];
            PeHorizon[] horizons_projected = null;
            PeHorizonFunction horizon_pcs;
            double u2m, d2r;
            double[] sph = new double[2];
            double[] pv = new double[16];

            //  get and convert projection constants
            geogcs = getGeogcs();
            datum = geogcs.getDatum();
            spheroid = datum.getSpheroid();
            angunit = geogcs.getUnit();
            linunits = getUnit();
            pm = getParameters();
            d2r = angunit.getUnitFactor();
            u2m = linunits.getUnitFactor();
            sph[0] = spheroid.getAxis();
            sph[1] = spheroid.getFlattening(); sph[1] = sph[1] * (2 - sph[1]);
            horizon_pcs = mProjection.getHorizonPcsRaster();
            if (horizon_pcs == null) { return null; }
            // convert projection parms on the fly
            for (int i = 0; i < 16; i++)
            {

                pv[i] = (pm[i] != null) ? pm[i].getValue() : 0.0;
            }

            pv[2] *= d2r;
            pv[8] *= d2r;
            pv[9] *= d2r;
            pv[10] *= d2r;
            pv[6] *= d2r;
            pv[3] *= d2r;
            pv[4] *= d2r;
            pv[11] *= d2r;
            pv[7] *= d2r;
            pv[14] *= d2r;

            pv[0] *= u2m;
            pv[1] *= u2m;

            if (pm[15] != null && pm[15].getCode() == 100005)
            {
                pv[15] *= u2m;
            }

            if (pm[5] == null) { pv[5] = 1.0; }
            if (pm[4] == null) { pv[4] = pv[3]; }

            horizons_projected = horizon_pcs(sph, pv);

            // resolve linunits to meters on return from projection package
            if (horizons_projected != null)
            {
                for (int n = 0; n < horizons_projected[0].nump; n++)
                {
                    for (int m = 0; m < horizons_projected[n].size; m++)
                    {
                        horizons_projected[n].coord[m, 0] /= u2m;
                        horizons_projected[n].coord[m, 1] /= u2m;
                    }
                }
            }

            return horizons_projected;
        }
        /// <summary>
        /// Recomputes the cached constants from the current parameters. Returns true when they
        /// loaded or the projection needs none (status 1 or 2), and false when the constants
        /// function returned null (status -1). The cache does not follow later parameter changes,
        /// so run it again after them.
        /// </summary>
        public bool loadConstants()
        {
            bool status = false;
            // Earlier constants are released first, so a failed load leaves none cached.
            unloadConstants();

            PePCSConstFunction PCSconstfunc = mProjection.getPCSConstFunc();
            if (PCSconstfunc != null)
            {
                PeDatum datum = mGeogcs.getDatum();
                PeSpheroid spheroid = datum.getSpheroid();
                PeAngunit angunit = mGeogcs.getUnit();
                PeLinunit linunits = mLinunit;
                double d2r = angunit.getUnitFactor(),
         u2m = linunits.getUnitFactor();
                // Three entries are allocated but only the first two are set; the third stays 0.
                double[] sph = new double[3];
                sph[0] = spheroid.getAxis();
                sph[1] = spheroid.getFlattening(); sph[1] = sph[1] * (2 - sph[1]);

                // Sized from the parameter array rather than fixed at 16; empty slots keep the
                // array's default of 0.
                double[] pv = new double[mParameters.Length];
                for (int i = 0; i < pv.Length; i++) { if (mParameters[i] != null) { pv[i] = mParameters[i].getValue(); } }

                pv[6] *= d2r;
                pv[2] *= d2r;
                pv[3] *= d2r;
                pv[8] *= d2r;
                pv[4] *= d2r;
                pv[9] *= d2r;
                pv[10] *= d2r;
                pv[11] *= d2r;
                pv[7] *= d2r;
                pv[14] *= d2r;

                pv[0] *= u2m;
                pv[1] *= u2m;

                if (mParameters[15] != null && mParameters[15].getCode() == 100005)
                {
                    pv[15] *= u2m;
                }

                // Unlike in the horizon methods, slots 12 and 13 also default to 1 here.
                if (mParameters[5] == null) { pv[5] = 1; }
                if (mParameters[4] == null) { pv[4] = pv[3]; }
                if (mParameters[12] == null) { pv[12] = 1; }
                if (mParameters[13] == null) { pv[13] = 1; }

                mPCSconstants = PCSconstfunc(sph, pv);
                if (mPCSconstants != null) { mConstStatus = 1; status = true; }
                else { mConstStatus = -1; status = false; }
            }
            else { mConstStatus = 2; status = true; }
            return status;
        }

        /// <summary>
        /// Releases the cached constants and resets the status to 0, but only when constants were
        /// held; a status of -1 or 2 is left as it is.
        /// </summary>
        public void unloadConstants()
        {
            if (mPCSconstants != null) { mPCSconstants.Delete(); mPCSconstants = null; mConstStatus = 0; }
        }

        public int getConstStatus() { return mConstStatus; }	// record reverse mode availibility (ie. gcs to pcs)
        internal PeConstants getPCSConstants() { return mPCSconstants; }

        /// <summary>
        /// Reads the projcs construct that starts at token start and returns the index just past
        /// it, so a caller can carry on from there. Each child is collected into locals, and the
        /// fields are set only after the required geogcs, projection and unit are all found, so any
        /// exception leaves this object unchanged.
        /// </summary>
        internal int parse(PeTokenList tl, int start)
        {
            PeAuthority authority = null;
            PeMetadata metadata = null;
            PeGeogcs geogcs = null;
            PeProjection projection = null;
            PeLinunit linunit = null;
            PeParameter[] parameters;
            string name = null;
            int stoplevel, stoptoken, arg_count;
            int skipstop;

            if (start >= tl.getSize()) { throw new PeProjectionException("PeProjcs.parse()", 462, PeConvert.itoa(start)); }
            parameters = new PeParameter[16];
            for (int n = 0; n < 16; n++) { parameters[n] = null; }

            // find stop token
            stoplevel = tl.getLevel(start);

            // The construct ends at the first later token whose level is at or below the
            // keyword's. Example: a keyword at index 4 on level 1 with the next level-1 token at
            // index 30 gives stoptoken 30 and arg_count 26.
            for (arg_count = start + 1; arg_count < tl.getSize(); arg_count++)
            {
                if (tl.getLevel(arg_count) <= stoplevel) { break; }
            }
            stoptoken = arg_count;
            arg_count = (stoptoken - start);

            // needs at least name + one child
            if (arg_count < 2) { throw new PeProjectionException("PeProjcs.parse()", 459); }
            // The token at start must be the keyword itself.
            if (!PeString.equals(tl.getString(start), "projcs"))
            {
                throw new PeProjectionException("PeProjcs.parse()", 466, "projcs");
            }
            start++;

            // read name
            if (tl.getLevel(start) > (stoplevel + 1)) { throw new PeProjectionException("PeProjcs.parse()", 465); }
            // The name is the token right after the keyword, no deeper than one level below it.
            name = tl.getString(start);
            start++;

            // read projected arguments
            for (skipstop = start; skipstop < stoptoken; skipstop = arg_count)
            {
                // Each sub-parser returns the index past its own construct, which the loop takes
                // as the next skipstop.
                if (tl.getLevel(skipstop) < (stoplevel + 1)) { throw new PeProjectionException("PeProjcs.parse()", 460); }
                if (PeString.equals(tl.getString(skipstop), "authority"))
                {
                    // Authority, metadata, geogcs, projection and unit may each appear once; a
                    // second one throws.
                    if (authority != null) { throw new PeProjectionException("PeProjcs.parse()", 403); }
                    authority = new PeAuthority();
                    arg_count = authority.parse(tl, skipstop);
                }
                else if (PeString.equals(tl.getString(skipstop), "metadata"))
                {
                    if (metadata != null) { throw new PeProjectionException("PeProjcs.parse()", 472); }
                    metadata = new PeMetadata();
                    arg_count = metadata.parse(tl, skipstop);
                }
                else if (PeString.equals(tl.getString(skipstop), "geogcs"))
                {
                    if (geogcs != null) { throw new PeProjectionException("PeProjcs.parse()", 406); }
                    geogcs = new PeGeogcs();
                    arg_count = geogcs.parse(tl, skipstop);
                }
                else if (PeString.equals(tl.getString(skipstop), "projection"))
                {
                    if (projection != null) { throw new PeProjectionException("PeProjcs.parse()", 414); }
                    projection = new PeProjection();
                    arg_count = projection.parse(tl, skipstop);
                }
                else if (PeString.equals(tl.getString(skipstop), "unit") ||
                         PeString.equals(tl.getString(skipstop), "linunit"))
                {
                    // Both unit and linunit name the linear unit.
                    if (linunit != null) { throw new PeProjectionException("PeProjcs.parse()", 416); }
                    linunit = new PeLinunit();
                    arg_count = linunit.parse(tl, skipstop);
                }
                else if (PeString.equals(tl.getString(skipstop), "parameter"))
                {
                    PeParameter parameter = new PeParameter();
                    arg_count = parameter.parse(tl, skipstop);
                    string pname = parameter.getName();
                    // The parameter name must be in the parameter list, and its entry's type must
                    // have bit 2 set; the entry's index picks the slot, so input order does not
                    // matter.
                    PeParmListEntry pli = PeParmList.getEntry(pname);
                    if (pli == null) { throw new PeProjectionException("PeProjcs.parse()", 423); }
                    if ((pli.mType & 2) == 0) { throw new PeProjectionException("PeProjcs.parse()", 424); }
                    int parm_index = pli.mIndex;
                    // A second parameter that maps to a slot already filled throws.
                    if (parameters[parm_index] != null)
                    {
                        throw new PeProjectionException("PeProjcs.parse()", 411, pname);
                    }
                    parameters[parm_index] = parameter;
                }
                else
                { // assume this is wkt extention construct, skip over it
                    // Skips to the next token at or above this keyword's level, which drops the
                    // whole unknown construct.
                    for (arg_count = skipstop + 1; arg_count < stoptoken; arg_count++) { if (tl.getLevel(arg_count) <= tl.getLevel(skipstop)) { break; } }
                }
            }

            // check for minimum arguments
            if (geogcs == null) { throw new PeProjectionException("PeProjcs.parse()", 433); }
            if (projection == null) { throw new PeProjectionException("PeProjcs.parse()", 441); }
            if (linunit == null) { throw new PeProjectionException("PeProjcs.parse()", 446); }

            // install
            mHdr.setName(PeSynonym.lookup(name, PeProjcsSyns.getList()));
            // Status 2 marks an object read from text.
            mHdr.setStatus(2);
            mAuthority = authority;
            mMetadata = metadata;
            mGeogcs = geogcs;
            mProjection = projection;
            mLinunit = linunit;
            mParameters = parameters;
            return stoptoken;
        }
    }
}
