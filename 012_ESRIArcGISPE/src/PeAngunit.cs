/*
 * Models an angular unit as a name and a positive conversion factor, with optional display, plural
 * and abbreviation strings, an optional authority, and static lookups of factors by numeric code.
 * Objects come from the public constructors, from fromArgs (which turns a thrown
 * PeProjectionException into null) or from fromString, which tokenizes text and passes the token
 * list to parse. Each of these paths resolves the name through the angular synonym list and passes
 * the factor through PeUnitValidate.validateAngunit before storing it. getAuth builds the
 * authority lazily from the header code and caches it, and toString uses it when writing the
 * bracketed text form.
 */
using System;

namespace ESRI.ArcGIS.PE
{
    public class PeAngunit : PeUnit
    {
        #region initializor

        /// <summary>
        /// Resets the header to the angular-unit type and clears authority, factor and refcode. The
        /// constructors call it only after their argument checks pass, so a rejected argument
        /// throws before any state is built.
        /// </summary>
        private void init()
        {
            this.mHdr = new PeHeader(PeDefs.PE_TYPE_ANGUNIT);
            this.mAuthority = null;
            this.mFactor = 0.0;
            this.mRefcode = 0;
        }
        /// <summary>
        /// Replaces the name with its entry from the angular synonym list when PeSynonym.lookup
        /// finds one; what lookup returns for an unknown or null name is decided there.
        /// </summary>
        private string fixName(string name)
        {
            name = PeSynonym.lookup(name, PeAngunitSyns.getList());
            return name;
        }

        #endregion // End of Initializor

        #region constructors
        /// <summary>
        /// Leaves an unnamed unit with factor 0.0; fromString and clone fill the fields afterwards.
        /// </summary>
        internal PeAngunit()
        {
            init();
        }
        public PeAngunit(string name, double factor)
        {
            string newname;
            // A name whose length equals PE_NAME_MAX is already rejected; a null name passes this
            // check and goes on to fixName.
            if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
            {
                throw new PeProjectionException("PeAngunit()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
            }
            // Zero and negative factors are rejected before any field is set; NaN compares false
            // here and passes on to validateAngunit.
            if (factor <= 0.0)
            {
                throw new PeProjectionException("PeAngunit()", PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR, PeConvert.dtoa(factor));
            }
            newname = fixName(name);
            // validateAngunit may return a different factor for the resolved name, so the synonym
            // lookup must run first; the returned value, not the argument, is stored.
            factor = PeUnitValidate.validateAngunit(factor, newname);
            // init must run before setName because it replaces mHdr; calling it earlier would
            // change nothing, since a throw above leaves no object.
            init();
            mHdr.setName(newname);
            // Status is set to the literal 1 here, while parse stores PE_STATUS_USER.
            mHdr.setStatus(1);
            // mDisplay is not assigned in this constructor and stays null, so toString with
            // PE_STR_AUTH_ALL writes it as an empty quoted string.
            mPlural = null;
            mAbbr = null;
            mAuthority = null;
            mFactor = factor;
        }
        public PeAngunit(string name, string display, string plural, string abbr, double factor)
        {
            string newname;
            if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
            {
                throw new PeProjectionException("PeAngunit()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
            }
            if (factor <= 0.0)
            {
                throw new PeProjectionException("PeAngunit()", PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR, PeConvert.dtoa(factor));
            }
            newname = fixName(name);
            factor = PeUnitValidate.validateAngunit(factor, newname);
            init();
            mHdr.setName(newname);
            mHdr.setStatus(1);
            // display, plural and abbr are stored as given, null included, without length or
            // synonym checks.
            mDisplay = display;
            mPlural = plural;
            mAbbr = abbr;
            mAuthority = null;
            mFactor = factor;
        }
        #endregion

        #region Standard methods
        /// <summary>
        /// Returns null instead of throwing when construction raises a PeProjectionException, such
        /// as a too-long name or a non-positive factor; other exception types still propagate.
        /// </summary>
        public static PeAngunit fromArgs(
            string name,
            double factor
            )
        {
            PeAngunit angunit = null;
            try
            {
                angunit = new PeAngunit(name, factor);
            }
            catch (PeProjectionException ) { angunit = null; }
            return angunit;

        }
        public static PeAngunit fromArgs(
            string name,
            string display,
            string plural,
            string abbr,
            double factor)
        {
            PeAngunit angunit = null;
            try
            {
                angunit = new PeAngunit(name, display, plural, abbr, factor);

            }
            catch (PeProjectionException ) { angunit = null; }
            return angunit;

        }
        /// <summary>
        /// Tries the keyword "angunit" first and only retries the same text as "unit" when that
        /// parse does not return 0; if both fail the result is null. A null string throws inside
        /// the try and also ends as null, as does any syntax error raised by parse.
        /// </summary>
        public static PeAngunit fromString(string str)
        {
            PeAngunit angunit = null;
            try
            {
                if (str == null)
                {
                    throw new PeProjectionException("PeAngunit.fromString()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX);
                }
                PeTokenList tl = new PeTokenList();
                if (tl.parse(str, "angunit") == 0 || tl.parse(str, "unit") == 0)
                {
                    angunit = new PeAngunit();
                    // The index that parse returns is ignored, so tokens after the first unit
                    // object are not examined here.
                    angunit.parse(tl, 0);
                    tl.Delete();
                }
            }
            catch (PeProjectionException ) { angunit = null; }
            return angunit;
        }

        #endregion;

        #region Required methods from base class

        /// <summary>
        /// Builds an empty unit through the internal constructor and copies the strings and factor.
        /// The header and authority are cloned, so Delete on the copy leaves this object's header
        /// and authority intact; mRefcode keeps the 0 set by init.
        /// </summary>
        public override PeObject clone()
        {
            PeAngunit angunit = new PeAngunit();
            angunit.mDisplay = mDisplay;
            angunit.mPlural = mPlural;
            angunit.mAbbr = mAbbr;
            angunit.mFactor = mFactor;
            angunit.mHdr = mHdr.clone();
            angunit.mAuthority = mAuthority == null ? null : (PeAuthority)mAuthority.clone();
            return angunit;
        }
        /// <summary>
        /// Releases the header and any authority and nulls the references; the object must not be
        /// used afterwards, since getAuth dereferences mHdr.
        /// </summary>
        public override void Delete()
        {
            mDisplay = null;
            mPlural = null;
            mAbbr = null;
            mHdr.Delete();
            mHdr = null;

            if (mAuthority != null)
                mAuthority.Delete();
            mAuthority = null;
        }
        /// <summary>
        /// Only another PeAngunit can be equal here; a plain PeUnit with the same name and factor
        /// gives false, though isEqual(PeUnit) below would accept it.
        /// </summary>
        public override Boolean isEqual(PeObject peobj)
        {
            return ( (peobj != null) && (peobj is PeAngunit) && isEqual((PeAngunit)peobj));
        }
        /// <summary>
        /// Compares names with PeString.equals and factors with PeMacros.PE_EQ, reading the other
        /// factor through getUnitFactor so that any PeUnit can be compared.
        /// </summary>
        public override bool isEqual(PeUnit unit)
        {
            return ((unit != null) &&
                   (PeString.equals(getName(), unit.getName())) &&
                   (PeMacros.PE_EQ(mFactor, unit.getUnitFactor())));
        }
        public bool isEqual(PeAngunit angunit)
        {
            return ((angunit != null) &&
                   (PeString.equals(getName(), angunit.getName())) &&
                   (PeMacros.PE_EQ(mFactor, angunit.mFactor)));
        }

        public override string toString()
        {
            return toString(PeDefs.PE_STR_OPTS_NONE);
        }

        /// <summary>
        /// With PE_STR_AUTH_TOP the authority is written using the caller's mode unchanged. With
        /// only PE_STR_AUTH_ALL, both authority flags are cleared from the mode passed to the
        /// authority. The original mode still decides whether display, plural and abbreviation are
        /// written, so with both flags set they appear and the authority gets the full mode.
        /// </summary>
        public override string toString(
            int mode
            )
        {
            PeAuthority auth = null;
            int new_mode = mode;
            if ((new_mode & PeDefs.PE_STR_AUTH_TOP) != 0)
                auth = getAuth();
            else if ((new_mode & PeDefs.PE_STR_AUTH_ALL) != 0)
            {
                auth = getAuth();
                new_mode &= ~(PeDefs.PE_STR_AUTH_TOP | PeDefs.PE_STR_AUTH_ALL);
            }

            // The keyword is PE_NAME_UNIT in upper case rather than an angular-specific name, so
            // the output starts like a PeUnit's; null strings concatenate as empty text.
            string str = (PeDefs.PE_NAME_UNIT).ToUpper() + "[\"" + getName() + "\"," + PeConvert.dtoa(mFactor);
            if ((mode & PeDefs.PE_STR_AUTH_ALL) != 0)
            {
                str += ",\"";
                str += mDisplay;
                str += "\"";
                str += ",\"";
                str += mPlural;
                str += "\"";
                str += ",\"";
                str += mAbbr;
                str += "\"";
            }
            if (auth != null)
            {
                str += "," + auth.toString(new_mode);
            }
            str += "]";
            return str;
        }
        /// <summary>
        /// Returns the cached authority if present; otherwise builds one from the header when its
        /// code is positive and caches it. If construction throws, null is stored and returned, so
        /// later calls try again; a code of 0 or less returns null and stores nothing.
        /// </summary>
        public override PeAuthority getAuth()
        {
            // if the authority exists, return it 
            if (mAuthority != null)
                return mAuthority;

            if (mHdr.getCode() > 0)
            {
                try
                {
                    mAuthority = new PeAuthority(mHdr);
                }
                catch (PeProjectionException ) { mAuthority = null; }
                return mAuthority;
            }
            return null;

        }
        /// <summary>
        /// Deletes the previously held authority before storing the new reference, so the unit owns
        /// the argument from then on; passing null just drops the current authority.
        /// </summary>
        public override void setAuth(PeAuthority authority)
        {
            if (mAuthority != null)
                mAuthority.Delete();
            mAuthority = authority;
        }

        #endregion

        #region Parse

        /// <summary>
        /// Reads one unit object starting at token index start and returns the index just past it,
        /// so that an enclosing parser can continue from there. The object spans every following
        /// token whose level is deeper than the keyword's. For example, with the keyword at index 0
        /// and level 0, indices 1 to 5 at level 1 or deeper, and index 6 at level 0, last is 6 and
        /// count is 6.
        /// </summary>
        internal int parse(PeTokenList tl, int start)
        {
            PeAuthority authority = null;
            string name = null;
            string display = null;
            string plural = null;
            string abbr = null;
            double factor = 0.0;
            int status;
            int i, last, count;
            int next = 0;
            if (start >= tl.getSize())
            {
                throw new PeProjectionException("PeAngunit.parse()",
                                                PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX,
                                                PeConvert.itoa(start));
            }

            status = tl.getLevel(start);

            for (i = start + 1; i < tl.getSize(); i++)
            {
                if (tl.getLevel(i) <= status)
                    break;
            }
            last = i;
            count = last - start;
            // At least the keyword, the name and the factor are required.
            if (count < 3)
            {
                throw new PeProjectionException("PeAngunit.parse()",
                                                PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
            }


            // Both keywords are accepted; toString writes the plain unit keyword, so its output
            // can be read back here.
            if (!(PeString.equals(tl.getString(start), "angunit")) &&
                !(PeString.equals(tl.getString(start), "unit")))
            {
                throw new PeProjectionException("PeAngunit.parse()",
                                                PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME,
                                                "unit");
            }
            ++start;

            /* attribute must be at correct level */
            if (tl.getLevel(start) > status + 1)
            {
                throw new PeProjectionException("PeAngunit.parse()",
                                                PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_LEVEL);
            }

            /* attribute 1, name */
            name = tl.getString(start);
            ++start;

            /* attribute 2, factor */
            factor = PeConvert.atod(tl.getString(start));
            // Only zero and negative values fail here; a NaN from atod compares false and reaches
            // validateAngunit.
            if (factor <= 0.0)
            {
                throw new PeProjectionException("PeAngunit.parse()",
                                                422,
                                                PeConvert.dtoa(factor));
            }
            ++start;

            // Walks the optional attributes after the factor; each branch sets next to the index
            // of the following attribute, so nested objects are stepped over as a whole.
            for (i = start; i < last; i = next)
            {
                if (PeString.equals(tl.getString(i), "authority"))
                {
                    /* authority */
                    if (authority != null)
                        throw new PeProjectionException("PeAngunit.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);
                    // A second AUTHORITY in the same unit is rejected above; the authority's own
                    // parse returns the index after its tokens.
                    authority = new PeAuthority();
                    next = authority.parse(tl, i);
                }
                else
                {
                    bool simple = false;
                    /* if next element has deeper level (more nested), it
                     * this is a fixed attribute, otherwise, use
                     * data sequentially
                     */
                    if ((i + 1 < last) && (tl.getLevel(i + 1) > tl.getLevel(i)))
                        simple = true;

                    // When simple is true, the token opens a nested object, which is skipped
                    // together with all its deeper tokens. Otherwise the flat token fills display,
                    // then plural, then abbr; any further flat token overwrites abbr, so the last
                    // one wins.
                    if (!simple)
                    {
                        /* attribute 3, display */
                        if (display == null)
                        {
                            display = tl.getString(i);
                        }
                        /* attribute 4, plural */
                        else if (plural == null)
                        {
                            plural = tl.getString(i);
                        }
                        /* attribute 5, abbreviation */
                        else
                        {
                            abbr = tl.getString(i);
                        }
                        next = i + 1;
                    }
                    else
                    {
                        /* skip */
                        next = i + 1;
                        /* skip this attribute */
                        for (; next < last; next++)
                            if (tl.getLevel(next) <= tl.getLevel(i))
                                break;
                    }
                } // End of if (authority check); else portion
            } // End of for loop

            // Synonym substitution and validation run only after every token has been read, and no
            // field is assigned before this point, so a syntax error leaves the object unchanged.
            name = fixName(name);
            factor = PeUnitValidate.validateAngunit(factor, name);

            mHdr.setName(name);
            // Parsed units get PE_STATUS_USER rather than the status 1 used by the constructors.
            mHdr.setStatus(PeDefs.PE_STATUS_USER);
            mAuthority = authority;
            mDisplay = display;
            mPlural = plural;
            mAbbr = abbr;
            mFactor = factor;

            return last;
        }
        #endregion


        #region Angular Unit Code, Angular Conversion Factor.
        /// <summary>
        /// Linear search that returns the first entry with the code, or null; any later entries
        /// repeating that code are never reached.
        /// </summary>
        private static PeUnitTblEntry find_entry(
          PeUnitTblEntry[] tbl,
          int code
          )
        {
            for (int i = 0; i < tbl.Length; i++)
            {
                if (tbl[i].code == code)
                    return tbl[i];
            }
            return null;
        }
        /* =========================================================
         */
        public static double getAngunitFactorFromCode(
            int angunit_code
            )
        {
            // Unknown codes give NaN rather than an exception, so callers must test with
            // double.IsNaN; an == comparison with NaN is always false.
            PeUnitTblEntry entry = find_entry(PeAngunitTbl.list, angunit_code);
            if (entry == null)
                return Double.NaN;
            else
                return (entry.value);
        }
        /* =========================================================
         */
        public static double getAngunitConversionFactorFromCodes(
            int from_angunit_code,
            int to_angunit_code
            )
        {
            // Divides the source factor by the target factor. With table values 2.0 and 0.5 the
            // result is 4.0, so 3 source units times 4.0 gives 12 target units when both factors
            // are relative to the same base. A missing code on either side gives NaN.
            PeUnitTblEntry from_entry = find_entry(PeAngunitTbl.list, from_angunit_code);
            PeUnitTblEntry to_entry = find_entry(PeAngunitTbl.list, to_angunit_code);
            if ((from_entry == null) || (to_entry == null))
                return Double.NaN;
            else
                return (from_entry.value / to_entry.value);
        }
        /* =========================================================
         */
        public static  double getAngunitConversionFactor(
            PeAngunit from_angunit,
            PeAngunit to_angunit
            )
        {
            // Takes the same ratio as the code-based version, from the objects' stored factors; a
            // null argument gives NaN.
            if ((from_angunit == null) || (to_angunit == null))
                return Double.NaN;
            else
                return ((from_angunit.getUnitFactor()) /
                       (to_angunit.getUnitFactor()));
        }
        #endregion

    }
}
