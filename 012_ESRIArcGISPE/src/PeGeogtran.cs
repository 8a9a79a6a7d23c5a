using System;

namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// This class stores a geogtran.
    /// </summary>
    public class PeGeogtran : PeObject
    {
        private PeAuthority mAuthority;
        private PeMetadata mMetadata;
        private PeGeogcs mGeogcs1;
        private PeGeogcs mGeogcs2;
        private PeMethod mMethod;
        private PeParameter[] mParameters;
        /// <summary>
        /// Filled by loadConstants and freed by unloadConstants and Delete. clone never copies it,
        /// so a copy starts with nothing loaded.
        /// </summary>
        private PeConstants mGTconstants;
        /// <summary>
        /// Load state reported by getConstStatus: 0 not loaded, 1 loaded, -1 load failed, 2 method
        /// needs no constants.
        /// </summary>
        private int mConstStatus;

        /// <summary>
        /// Resets every field to its empty state. Both constructors call it first, so a built
        /// object and a parsed object start from the same defaults.
        /// </summary>
        private void init()
        {
            mHdr = new PeHeader(128);
            mAuthority = null;  mMetadata = null;
            mGeogcs1 = null;    mGeogcs2 = null;
            mMethod = null;     mParameters = null;
            mGTconstants = null;
            mConstStatus = 0;
        }
        /// <summary>
        /// Creates an empty object. fromString and clone use it and then fill in every component
        /// themselves.
        /// </summary>
        internal PeGeogtran()
        {
            init();
        }

        /// <summary>
        /// Constucts a geographic coordinate transformation from its components.
        /// </summary>
        /// <param name="name">A geographic coordinate transformation name.</param>
        /// <param name="geogcs1">A geographic coordinate system.</param>
        /// <param name="geogcs2">A geographic coordinate system.</param>
        /// <param name="method">A geographic transformation method.</param>
        /// <param name="parameters">An array of parameters.</param>
        public PeGeogtran(string name, PeGeogcs geogcs1, PeGeogcs geogcs2, PeMethod method, PeParameter[] parameters)
        {
            // The checks run in this order, so a long name is reported before any null component.
            // Names of 80 or more characters are rejected; a null name passes here and goes to the
            // synonym lookup.
            if (name != null && name.Length >= 80) {
                throw new PeProjectionException("PeGeogtran()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
            } else if (geogcs1 == null) {
                throw new PeProjectionException("PeGeogtran()", PeExceptionDefs.PE_ERR_NEW_NULL_GEOGCS1);
            } else if (geogcs2 == null) {
                throw new PeProjectionException("PeGeogtran()", PeExceptionDefs.PE_ERR_NEW_NULL_GEOGCS2);
            } else if (method == null) {
                throw new PeProjectionException("PeGeogtran()", PeExceptionDefs.PE_ERR_NEW_NULL_METHOD);
            } else if (parameters == null) {
                throw new PeProjectionException("PeGeogtran()", PeExceptionDefs.PE_ERR_NEW_NULL_PARAMETERS);
            } else {
                // init replaces the header, so the name and status must be set after it, not
                // before.
                init();
                // The stored name is what the synonym lookup returns for the argument, so getName
                // can differ from the name passed in.
                mHdr.setName(PeSynonym.lookup(name, PeGeogtranSyns.getList()));
                // Status 1 marks an object built from arguments; parse sets 2.
                mHdr.setStatus(1);
                mAuthority = null;
                mGeogcs1 = geogcs1;
                mGeogcs2 = geogcs2;
                mMethod = method;
                // A full 16-slot array is stored as is, not copied; a shorter one is copied into 16
                // slots, which every reader of the parameters expects. Delete frees the entries.
                if (parameters.Length != PeDefs.PE_PARM_MAX) {
                    PeParameter[] slots = new PeParameter[PeDefs.PE_PARM_MAX];
                    Array.Copy(parameters, slots, Math.Min(parameters.Length, slots.Length));
                    parameters = slots;
                }
                mParameters = parameters;
                mGTconstants = null;
            }
        }

        /// <summary>
        /// Constucts a geographic coordinate transformation from its components.
        /// This method returns null if an error occurs.
        /// </summary>
        /// <param name="name">A geographic coordinate transformation name.</param>
        /// <param name="geogcs1">A geographic coordinate system.</param>
        /// <param name="geogcs2">A geographic coordinate system.</param>
        /// <param name="method">A geographic transformation method.</param>
        /// <param name="parameters">An array of parameters.</param>
        /// <returns>A new geogtran, or null.</returns>
        public static PeGeogtran fromArgs(string name, PeGeogcs geogcs1, PeGeogcs geogcs2, PeMethod method, PeParameter[] parameters)
        {
            PeGeogtran geogtran = null;
            try {
                // Only PeProjectionException becomes null; any other exception still reaches the
                // caller.
                geogtran = new PeGeogtran(name, geogcs1, geogcs2, method, parameters);
            }
            catch (PeProjectionException) {
                geogtran = null;
            }
            return geogtran;
        }

        /// <summary>
        /// Constructs a geogtran from a string. If an error occurs,
        /// this method returns null.
        /// </summary>
        /// <param name="str">A string containing a geogtran record.</param>
        /// <returns>A new geogtran, or null.</returns>
        public static PeGeogtran fromString(string str)
        {
            PeGeogtran geogtran = null;
            try {
                if (str == null) {
                    throw new PeProjectionException("PeGeogtran.fromString()", PeExceptionDefs.PE_ERR_WKT_NULL_STRING);
                }
                else {
                    PeTokenList tl = new PeTokenList();
                    // A nonzero result from the token parser leaves the result null without
                    // raising an exception.
                    if (tl.parse(str, "geogtran") == 0) {
                        geogtran = new PeGeogtran();
                        // parse throws on a bad structure, and the catch below then discards the
                        // partly built object.
                        geogtran.parse(tl, 0);
                        tl.Delete();
                    }
                }
            } catch (PeProjectionException) {
                geogtran = null;
            }
            return geogtran;
        }

        /// <summary>
        /// Gets a deep copy of this object.
        /// </summary>
        /// <returns>An exact copy of this object.</returns>
        public override PeObject clone()
        {
            PeGeogtran newobj = new PeGeogtran();

            // The header made by the empty constructor is replaced at once by a copy of this one.
            newobj.mHdr = mHdr.clone();
            newobj.mAuthority = mAuthority == null ? null : (PeAuthority)mAuthority.clone();
            newobj.mMetadata = mMetadata == null ? null : (PeMetadata)mMetadata.clone();
            newobj.mGeogcs1 = (PeGeogcs)mGeogcs1.clone();
            newobj.mGeogcs2 = (PeGeogcs)mGeogcs2.clone();
            newobj.mMethod = (PeMethod)mMethod.clone();
            // The copy always gets a 16-slot array filled slot for slot, with empty slots kept
            // null.
            newobj.mParameters = new PeParameter[16];
            // Grid constants are not copied, so the copy reports status 0 until loadConstants is
            // called on it.
            newobj.mGTconstants = null;

            for (int i = 0; i < 16; i++) {
                if (mParameters[i] == null) {
                    newobj.mParameters[i] = null;
                }
                else {
                    newobj.mParameters[i] = (PeParameter)mParameters[i].clone();
                }
            }
            return newobj;
        }

        /// <summary>
        /// Frees the storage allocated in this object.
        /// </summary>
        public override void Delete()
        {
            // Every owned component is freed and its reference cleared, so after this the getters
            // return null.
            // A system handed to several owners is deleted by each of them; only the first call has work to do.
            if (mHdr == null) return;
            mHdr.Delete();
            mHdr = null;
            if (mAuthority != null) {
                mAuthority.Delete();
            }
            mAuthority = null;
            if (mMetadata != null) {
                mMetadata.Delete();
            }
            mMetadata = null;
            if (mGeogcs1 != null) {
                mGeogcs1.Delete();
            }
            mGeogcs1 = null;
            if (mGeogcs2 != null) {
                mGeogcs2.Delete();
            }
            mGeogcs2 = null;
            if (mMethod != null) {
                mMethod.Delete();
            }
            mMethod = null;
            if (mGTconstants != null) {
                mGTconstants.Delete();
            }
            mGTconstants = null;

            if (mParameters != null) {
                for (int i = 0; i < 16; i++) {
                    if (mParameters[i] != null) {
                        mParameters[i].Delete();
                        mParameters[i] = null;
                    }
                }
            }
            mParameters = null;
        }

        /// <available>7.1</available>
        /// <summary>
        /// Compares this object with another object for equality.
        /// </summary>
        /// <param name="peobj">A pe object, or null.</param>
        /// <returns>True if this object contains values equal to another pe object.</returns>
        public override bool isEqual(PeObject peobj)
        {
            // The type test makes a non-geogtran compare unequal instead of failing the cast.
            return (peobj != null) && (peobj is PeGeogtran) && this.isEqual((PeGeogtran)peobj);
        }

        /// <available>7.1</available>
        /// <summary>
        /// Compares this geogtran with another geogtran for equality.
        /// </summary>
        /// <param name="geogtran">A geogtran, or null.</param>
        /// <returns>True if this geogtran contains values equal to another geogtran.</returns>
        public bool isEqual(PeGeogtran geogtran)
        {
            if (geogtran != null) {
                // Parameters are compared slot by slot over 16 slots. A slot that is empty on one
                // side and filled on the other makes the two unequal. Authority and metadata are
                // not compared.
                if (((mParameters != null) && (geogtran.mParameters == null)) ||
                    ((mParameters == null) && (geogtran.mParameters != null))) {
                    return false;
                } else if (mParameters != null) {
                    for (int i = 0; i < 16; i++) {
                        if (((mParameters[i] == null) && (geogtran.mParameters[i] != null)) ||
                             (mParameters[i] != null) && (geogtran.mParameters[i] == null)) {
                            return false;
                        } else if ((mParameters[i] != null) && !mParameters[i].isEqual(geogtran.mParameters[i])) {
                            return false;
                        }
                    }
                }
                // Names are compared after synonym lookup, since both objects store the looked-up
                // name.
                return
                    (PeString.equals(this.getName(), geogtran.getName())) &&
                    (this.mGeogcs1.isEqual(geogtran.mGeogcs1)) &&
                    (this.mGeogcs2.isEqual(geogtran.mGeogcs2)) &&
                    (this.mMethod.isEqual(geogtran.mMethod));
            } else {
                return false;
            }
        }

        /// <summary>
        /// Gets a WKT description of this object.
        /// </summary>
        /// <returns>A string containing the WKT.</returns>
        public override string toString()
        {
            return this.toString(0);
        }

        /// <summary>
        /// Gets a WKT description of this object, with options.
        /// </summary>
        /// <param name="mode">Bit mask for options.</param>
        /// <returns>A string containing the WKT.</returns>
        public override string toString(int mode)
        {
            PeAuthority authtemp = null;
            int tmode = mode;

            // The bit with value 2 adds the authority and passes the mode unchanged to the
            // components. The bit with value 1 alone adds the authority only at this level and
            // clears both bits for the components. For example, mode 1 gives tmode 0, mode 5 gives
            // tmode 4, and mode 3 stays 3.
            if ((tmode & 2) != 0) {
                authtemp = getAuth();
            }
            else if ((tmode & 1) != 0) {
                authtemp = getAuth();
                tmode &= ~3;
            }

            // The output order is name, first geogcs, second geogcs, method, filled parameters in
            // slot order, metadata, then authority. Empty slots are skipped, so slot positions are
            // not visible in the text.
            string buf = "geogtran".ToUpper() + "[\"" + this.getName() + "\"," +
                this.mGeogcs1.toString(tmode) + "," + this.mGeogcs2.toString(tmode) + "," + this.mMethod.toString(tmode);
            if (mParameters != null) {
                for (int i = 0; i < 16; i++) {
                    if (mParameters[i] != null) {
                        buf = buf + "," + mParameters[i].toString(tmode);
                    }
                }
            }
            if (mMetadata != null) {
                buf = buf + "," + this.mMetadata.toString(tmode);
            }
            if (authtemp != null) {
                buf = buf + "," + authtemp.toString(tmode);
            }
            buf += ("]");
            return buf;
        }

        /// <summary>
        /// Gets the authority.
        /// </summary>
        /// <returns>A pe authority object, or null.</returns>
        public override PeAuthority getAuth()
        {
            // An authority built from the header code is cached, so later calls return the same
            // object and Delete frees it.
            if (mAuthority != null) {
                return mAuthority;
            }
            else if (mHdr.getCode() > 0) {
                try {
                    mAuthority = new PeAuthority(mHdr);
                }
                catch (PeProjectionException) {
                    mAuthority = null;
                }
                return mAuthority;
            }
            else {
                return null;
            }
        }

        /// <summary>
        /// Sets the authority.
        /// </summary>
        /// <param name="authority">An authority, or null to clear the current authority.</param>
        public override void setAuth(PeAuthority authority)
        {
            // The previous authority is freed, so callers must not keep using it after replacing
            // it.
            if (mAuthority != null) {
                mAuthority.Delete();
            }
            mAuthority = authority;
        }

        /// <summary>
        /// Gets a geogcs.
        /// </summary>
        /// <returns>A geogcs.</returns>
        public PeGeogcs getGeogcs1() { return mGeogcs1; }

        /// <summary>
        /// Gets a geogcs.
        /// </summary>
        /// <returns>A geogcs.</returns>
        public PeGeogcs getGeogcs2() { return mGeogcs2; }

        /// <summary>
        /// Gets a method.
        /// </summary>
        /// <returns>A method.</returns>
        public PeMethod getMethod() { return mMethod; }

        /// <summary>
        /// Gets an array of parameters.
        /// </summary>
        /// <returns>An array of parameters.</returns>
        public PeParameter[] getParameters() { return mParameters; }

        /// <summary>
        /// Gets the metadata.
        /// </summary>
        /// <returns>A pe metadata object, or null.</returns>
        public PeMetadata getMetadata()
        {
            return mMetadata;
        }

        /// <summary>
        /// Sets the metadata.
        /// </summary>
        /// <param name="metadata">A metadata object; null leaves the current metadata unchanged.</param>
        public void setMetadata(PeMetadata metadata)
        {
            // Null is ignored rather than clearing the metadata. Replaced metadata is freed.
            if (metadata != null) {
                if (mMetadata != null) {
                    mMetadata.Delete();
                }
                mMetadata = metadata;
            }
        }

        /// <summary>
        /// Loads the grid constants from a datum grid file.
        /// </summary>
        /// <returns>True if the grid constants are loaded.</returns>
        public bool loadConstants()
        {
            bool rc = false;

            // Earlier constants are freed first, so a failed load leaves nothing cached rather
            // than old constants.
            this.unloadConstants();

            PeGTConstFunction gtconstfunc = this.mMethod.getGTConstFunc();
            // A method with no constants function needs no grid; this reports status 2 and returns
            // true.
            if (gtconstfunc != null) {
                // The grid file name is the name of the parameter held in slot 15.
                string filename = this.mParameters[15].getName();
                this.mGTconstants = gtconstfunc(filename);
                if (this.mGTconstants != null) {
                    this.mConstStatus = 1;
                    rc = true;
                }
                else {
                    this.mConstStatus = -1;
                    rc = false;
                }
            }
            else {
                this.mConstStatus = 2;
                rc = true;
            }
            return rc;
        }

        /// <summary>
        /// Unloads any cached datum grid constants.
        /// </summary>
        public void unloadConstants()
        {
            // The status is reset only when constants were held, so a -1 or 2 status survives an
            // unload.
            if (this.mGTconstants != null) {
                this.mGTconstants.Delete();
                this.mGTconstants = null;
                this.mConstStatus = 0;
            }
        }

        /// <summary>
        /// Gets the status of the loaded grid constants.
        /// </summary>
        /// <returns>0 if constants are not loaded.
        /// 1 if the constants are loaded.
        /// -1 if there was an error loading the constants.
        /// 2 if the constants are not needed.</returns>
        public int getConstStatus() { return mConstStatus; }

        /// <summary>
        /// INTERNAL USE ONLY
        /// </summary>
        internal PeConstants getGTConstants() { return mGTconstants; }

        /// <summary>
        /// INTERNAL USE ONLY
        /// </summary>
        internal int parse(PeTokenList tl, int start)
        {
            // Components are collected in locals and stored only after every check passes, so a
            // throw leaves this object's fields unchanged.
            PeAuthority temp_auth = null;
            PeMetadata temp_meta = null;
            PeGeogcs geogcs1 = null;
            PeGeogcs geogcs2 = null;
            PeMethod method = null;
            PeParameter[] parameters;

            string _name = null;
            int i;
            if (start >= tl.getSize()) {
                throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX, PeConvert.itoa(start));
            }
            parameters = new PeParameter[16];
            for (int k = 0; k < 16; k++) {
                parameters[k] = null;
            }
            // The object spans from start up to the first later token at its own level or
            // shallower. For tokens at levels 0,1,1,2,0 and start 0, e becomes 4.
            int lvl = tl.getLevel(start);
            for (i = start + 1; i < tl.getSize(); i++) {
                if (tl.getLevel(i) <= lvl) {
                    break;
                }
            }
            int e = i;
            int size = e - start;
            // At least the type keyword and the name token are required.
            if (size < 2) {
                throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
            }
            String s = tl.getString(start);
            if (!PeString.equals(s, "geogtran")) {
                throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_TYPE_NOT_FOUND, "geogtran");
            }
            start++;
            // The name must sit exactly one level below the keyword.
            if (tl.getLevel(start) > lvl + 1) {
                throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_NAME_NOT_FOUND);
            }
            _name = tl.getString(start);
            start++;
            // Each branch sets next_i just past the child it consumed, so the loop always advances
            // toward e.
            for (i = start; i < e; ) {
                int next_i;
                if (tl.getLevel(i) < (lvl + 1)) {
                    throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_LEVEL);
                }
                if (PeString.equals(tl.getString(i), "authority")) {
                    if (temp_auth != null) {
                        throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);
                    }
                    temp_auth = new PeAuthority();
                    next_i = temp_auth.parse(tl, i);
                }
                else if (PeString.equals(tl.getString(i), "metadata")) {
                    if (temp_meta != null) {
                        throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_METADATA);
                    }
                    temp_meta = new PeMetadata();
                    next_i = temp_meta.parse(tl, i);
                }
                else if (PeString.equals(tl.getString(i), "geogcs")) {
                    // The first geogcs becomes geogcs1 and the second geogcs2; their order in the
                    // text fixes the direction. A third geogcs is rejected.
                    if (geogcs1 != null && geogcs2 != null) {
                        throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_GEOGCS);
                    }
                    else {
                        if (geogcs1 == null) {
                            geogcs1 = new PeGeogcs();
                            next_i = geogcs1.parse(tl, i);
                        } else {
                            geogcs2 = new PeGeogcs();
                            next_i = geogcs2.parse(tl, i);
                        }
                    }
                }
                else if (PeString.equals(tl.getString(i), "method")) {
                    if (method != null) {
                        throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_METHOD);
                    }
                    method = new PeMethod();
                    next_i = method.parse(tl, i);
                }
                else if (PeString.equals(tl.getString(i), "parameter")) {
                    PeParameter parm = new PeParameter();
                    next_i = parm.parse(tl, i);
                    string str = parm.getName();
                    // A parameter must be known to PeParmList and have bit 128 set in its type.
                    // Its slot comes from the entry's index, so its position in the text does not
                    // matter, and each slot can be filled only once.
                    PeParmListEntry entry = PeParmList.getEntry(str);
                    if (entry == null) {
                        throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_INVALID_PARAMETER);
                    }
                    if ((entry.mType & 128) == 0) {
                        throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_INVALID_PARAMETER_FOR_OBJECT);
                    }
                    else {
                        int iindex = entry.mIndex;
                        if (parameters[iindex] == null) {
                            parameters[iindex] = parm;
                        }
                        else {
                            throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_PARAMETER, str);
                        }
                    }
                }
                else {
                    // Unknown keywords are skipped together with every token nested under them.
                    for (next_i = i + 1; next_i < e; next_i++) {
                        if (tl.getLevel(next_i) <= tl.getLevel(i)) {
                            break;
                        }
                    }
                }
                i = next_i;
            }
            // Authority, metadata and parameters are optional; both geogcs and the method are
            // required.
            if (geogcs1 == null) {
                throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_MISSING_GEOGCS1);
            }
            if (geogcs2 == null) {
                throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_MISSING_GEOGCS2);
            } else if (method == null) {
                throw new PeProjectionException("PeGeogtran.parse()", PeExceptionDefs.PE_ERR_WKT_MISSING_METHOD);
            }

            mHdr.setName(PeSynonym.lookup(_name, PeGeogtranSyns.getList()));
            // Status 2 marks an object read from text.
            mHdr.setStatus(2);
            mAuthority = temp_auth;
            mMetadata = temp_meta;
            mGeogcs1 = geogcs1;
            mGeogcs2 = geogcs2;
            mMethod = method;
            mParameters = parameters;
            // Returns the index one past this object's last token, so an enclosing parser can
            // continue from there.
            return (e);
        }
    }
}
