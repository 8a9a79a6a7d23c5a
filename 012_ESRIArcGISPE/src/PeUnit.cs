/*
 * Models a general unit of measure as a name and a positive conversion factor, with optional
 * display, plural and abbreviation strings and an optional authority. Instances come from the
 * public constructors, from fromArgs (which turns a PeProjectionException into null) or from
 * fromString, which tokenizes text and passes the tokens to parse. Each path resolves the name
 * through the linear and then the angular synonym lists and passes the factor through
 * PeUnitValidate.validateAny before storing it. getAuth derives and caches an authority from the
 * header code, and toString writes the bracketed text form. The protected fields are shared with
 * the angular subclass.
 */
using System;
namespace ESRI.ArcGIS.PE
{

    public class PeUnit : PeObject
    {
        protected string mDisplay;
        /**< name for display */
        protected string mPlural;
        /**< plural form, optional, eg feet, metres */
        protected string mAbbr;
        /**< official abbreviation, optional */
        protected PeAuthority mAuthority;
        /// <summary>
        /// Every public constructor and parse check that the factor is positive before validateAny
        /// runs; the internal empty constructor leaves it at 0.0.
        /// </summary>
        protected double mFactor;
        /**< conversion factor */
        protected int mRefcode;

        #region Initializor
        /* ============================================================
		 * Initialize private material.
		 */
        private void init()
        {
            // The header is typed as a generic unit, not an angular one. Authority, factor and
            // refcode are reset, so an empty unit compares and prints with factor 0.0.
            mHdr = new PeHeader(PeDefs.PE_TYPE_UNIT);
            mAuthority = null;
            mFactor = 0.0;
            mRefcode = 0;
        }
        /* ============================================================
		 * Substitute synonym.
		 */
        private string fixName(string name)
        {
            // The linear list is applied first and its result is then looked up in the angular
            // list. A linear synonym whose replacement also appears in the angular list therefore
            // ends with the angular replacement.
            name = PeSynonym.lookup(name, PeLinunitSyns.getList());
            name = PeSynonym.lookup(name, PeAngunitSyns.getList());
            return name;
        }

        #endregion // initializor

        #region Constructors
        /* ============================================================
		 * Create an empty unit.
		 */
        internal PeUnit()
        {
            // Leaves the name unset and the factor at 0.0; fromString and clone fill the fields
            // afterwards.
            init();
        }

        /* ============================================================
		 * Create a unit from given string, no display name, plural name or abbreviation..
		 * The constructor may correct the case of the name, and may reject the name
		 * if it is known to conflict.
		 * @param name full name of the unit
		 * @param factor conversion factor of this unit to metres
		 * must be >0.0
		 */
        public PeUnit(string name, double factor)
        {
            string newname;
            // A null name passes this check and goes on to fixName.
            if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
            {
                throw new PeProjectionException(
                   "PeUnit()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
            }

            // NaN compares false against 0.0 and is not stopped here; it is left to validateAny.
            if (factor <= 0.0)
            {
                throw new PeProjectionException(
                    "PeUnit()", PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR, PeConvert.dtoa(factor));
            }
            newname = fixName(name);
            // validateAny may replace the factor for the resolved name, which is why the synonym
            // lookup comes first; the returned value is the one stored.
            factor = PeUnitValidate.validateAny(factor, newname);
            // init runs after validation, so a rejected argument throws before any state exists.
            // It must come before setName because it replaces mHdr.
            init();
            mHdr.setName(newname);
            mHdr.setStatus(1);
            // mDisplay is not set here and stays null, so toString with PE_STR_AUTH_ALL writes it
            // as empty quotes.
            mPlural = null;
            mAbbr = null;
            mAuthority = null;
            mFactor = factor;
            mRefcode = 0;
        }

        /* ============================================================
		 * Create a unit from a given string, comprised of full name, conversion factor,
		 * display name, plural name and abbreviation.
		 * The constructor may correct the case of the name, and may reject the name
		 * if it is known to conflict.
		 * @param name full name of the unit
		 * @param factor conversion factor of this unit to metres
		 * must be >0.0
		 * @display name for display
		 * @plural plural form, optional, eg feet, metres
		 * @abbr official abbreviation, optional
		 */
        public PeUnit(string name, string display, string plural, string abbr, double factor)
        {
            string newname;
            if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
            {
                throw new PeProjectionException(
                   "PeUnit()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
            }

            if (factor <= 0.0)
            {
                throw new PeProjectionException(
                    "PeUnit()", PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR, PeConvert.dtoa(factor));
            }
            newname = fixName(name);
            factor = PeUnitValidate.validateAny(factor, newname);
            init();
            mHdr.setName(newname);
            mHdr.setStatus(1);
            // The three optional strings are stored exactly as given, null included, with no
            // length or synonym checks.
            mDisplay = display;
            mPlural = plural;
            mAbbr = abbr;
            mAuthority = null;
            mFactor = factor;
            mRefcode = 0;
        }


        #endregion // constructors

        #region Standard Methods

        /* =========================================================
		 * NULL is returned if given arguments are invalid.
		 */
        public static PeUnit fromArgs(
            string name,
            double factor
            )
        {
            // Only PeProjectionException is caught; any other exception type raised during
            // construction still propagates to the caller.
            PeUnit unit = null;
            try
            {
                unit = new PeUnit(name, factor);
            }
            catch (PeProjectionException ) { unit = null; }
            return unit;
        }
        /* =========================================================
		 * Here display may be given to the user so a unit may be presented
		 * as "kilometres" and the full official name of "Kilometer (Metre=2)".
		 */
        public static PeUnit fromArgs(
            string name,
            string display,
            string plural,
            string abbr,
            double factor)
        {
            PeUnit unit = null;
            try
            {
                unit = new PeUnit(name, display, plural, abbr, factor);
            }
            catch (PeProjectionException ) { unit = null; }
            return unit;
        }
        /* =========================================================
         */
        public static PeUnit fromString(String str)
        {
            // Accepts only the unit keyword. A null string, a tokenizer result other than 0, or a
            // syntax error from parse each give null. The index that parse returns is ignored, so
            // tokens after the first unit are not checked.
            PeUnit unit = null;
            try
            {
                if (str == null)
                {
                    throw new PeProjectionException("PeUnit.fromString()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX);
                }
                PeTokenList tl = new PeTokenList();
                if (tl.parse(str, "unit") == 0)
                {
                    unit = new PeUnit();
                    unit.parse(tl, 0);
                    tl.Delete();
                }
            }
            catch (PeProjectionException ) { unit = null; }
            return unit;
        }

        #endregion

        #region Required Methods

        /* =========================================================
         */
        public override PeObject clone()
        {
            // Starts from the internal constructor and copies the strings and factor. The header
            // and authority are cloned, so Delete on either object leaves the other's header and
            // authority intact. The result is always a plain PeUnit, whatever the runtime type of
            // this object.
            PeUnit unit = new PeUnit();

            unit.mDisplay = mDisplay;
            unit.mPlural = mPlural;
            unit.mAbbr = mAbbr;
            unit.mFactor = mFactor;
            mRefcode = 0;

            unit.mHdr = (PeHeader)mHdr.clone();
            unit.mAuthority = mAuthority == null ? null : (PeAuthority)mAuthority.clone();
            return unit;
        }
        /* ========================================================
         */
        public override void Delete()
        {
            // After this the header reference is null, so the object must not be used again;
            // getAuth dereferences mHdr directly.
            mDisplay = null;
            mPlural = null;
            mAbbr = null;
            mHdr.Delete();
            mHdr = null;
            if (mAuthority != null)
                mAuthority.Delete();
            mAuthority = null;
        }

        /* =========================================================
         * Returns True if objects represent the same values
         */
        public override bool isEqual(PeObject peobj)
        {
            // Any PeUnit, including a PeAngunit, passes the type test. A plain unit therefore
            // compares equal to an angular unit with the same name and factor from this side,
            // while PeAngunit's own override rejects a plain unit.
            return ((peobj != null)
                     && (peobj is PeUnit)
                     && isEqual((PeUnit)peobj));
        }
        public virtual bool isEqual(PeUnit unit)
        {
            // Names go through PeString.equals and factors through PeMacros.PE_EQ; display,
            // plural, abbreviation and authority are not compared.
            return ((unit != null) &&
                    (PeString.equals(getName(), unit.getName())) &&
                    (PeMacros.PE_EQ(mFactor, unit.mFactor)));
        }


        public override string toString()
        {
            return toString(PeDefs.PE_STR_OPTS_NONE);
        }

        /// <summary>
        /// With PE_STR_AUTH_TOP the authority is written using the caller's mode. With only
        /// PE_STR_AUTH_ALL, both authority flags are removed from the mode passed to the authority.
        /// The optional strings are added whenever the original mode has PE_STR_AUTH_ALL, so with
        /// both flags set they appear and the authority still gets the full mode.
        /// </summary>
        public override string toString(int mode)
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

            // The keyword is PE_NAME_UNIT in upper case, followed by the quoted name and the
            // factor as formatted by PeConvert.dtoa; null strings concatenate as empty text.
            string str = PeDefs.PE_NAME_UNIT.ToUpper() + "[\"" + getName() + "\"," + PeConvert.dtoa(mFactor);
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
        /// A cached authority is returned as it is. Otherwise one is built from the header when its
        /// code is above 0 and stored. A failed build stores and returns null, so the next call
        /// tries again; a code of 0 or less returns null and stores nothing.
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
        /// The old authority is deleted before the reference is replaced, so the unit owns the
        /// argument from then on; null simply drops the old authority.
        /// </summary>
        public override void setAuth(PeAuthority authority)
        {
            if (mAuthority != null) mAuthority.Delete();
            mAuthority = authority;
        }
        #endregion //end of Required Methods

        #region Read access
        public string getDisplay()
        {
            return mDisplay;
        }
        public string getPlural()
        {
            return mPlural;
        }
        public string getAbbr()
        {
            return mAbbr;
        }
        /// <summary>
        /// Returns the stored factor, which is 0.0 for an empty unit made by the internal
        /// constructor.
        /// </summary>
        public double getUnitFactor()
        {
            return mFactor;
        } // End of access
        #endregion


        /// <summary>
        /// Parses one unit object at token index start and returns the index just past its last
        /// token, for the caller to continue from. The object ends at the first later token whose
        /// level is not deeper than the keyword's. For example, with the keyword at level 1 at
        /// index 4, tokens 5 to 8 at level 2 or more and token 9 at level 1, last is 9 and count is
        /// 5.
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
                throw new PeProjectionException("PeUnit.parse()",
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
            // Keyword, name and factor are the minimum three tokens.
            if (count < 3)
            {
                throw new PeProjectionException("PeUnit.parse()",
                                                PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
            }


            // Only the exact PeDefs.PE_NAME_UNIT keyword is accepted here.
            if (!(PeString.equals(tl.getString(start), PeDefs.PE_NAME_UNIT)))
            {
                throw new PeProjectionException("PeUnit.parse()",
                                                PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME,
                                                PeDefs.PE_NAME_UNIT);
            }
            ++start;

            /* attribute must be at correct level */
            if (tl.getLevel(start) > status + 1)
            {
                throw new PeProjectionException("PeUnit.parse()",
                                                PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_LEVEL);
            }

            /* attribute 1, name */
            name = tl.getString(start);
            ++start;

            /* attribute 2, factor */
            factor = PeConvert.atod(tl.getString(start));
            // The factor is checked before the optional attributes are read, so a bad factor stops
            // parsing early; validateAny runs later with the resolved name.
            if (factor <= 0.0)
            {
                throw new PeProjectionException("PeUnit.parse()",
                                                422,
                                                PeConvert.dtoa(factor));
            }
            ++start;

            // Each branch sets next. The authority's own parse returns the index after its tokens,
            // a flat token advances by one, and a token that opens a nested object is skipped
            // together with all its deeper tokens.
            for (i = start; i < last; i = next)
            {
                if (PeString.equals(tl.getString(i), PeDefs.PE_NAME_AUTHORITY))
                {
                    /* authority */
                    if (authority != null)
                        throw new PeProjectionException("PeUnit.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);
                    // Only one AUTHORITY is allowed; a second one raises
                    // PE_ERR_WKT_DUPLICATE_AUTHORITY above.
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

                    // Flat tokens fill display, then plural, then abbr; any further flat token
                    // overwrites abbr, so the last one is kept.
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

            // Name and factor are finalized only after every token has been read, and no field is
            // assigned before this point, so a syntax error leaves the object as it was.
            name = fixName(name);
            factor = PeUnitValidate.validateAny(factor, name);

            mHdr.setName(name);
            // Parsed units are marked PE_STATUS_USER, while the constructors set the literal
            // status 1.
            mHdr.setStatus(PeDefs.PE_STATUS_USER);
            mAuthority = authority;
            mDisplay = display;
            mPlural = plural;
            mAbbr = abbr;
            mFactor = factor;

            // Returns last, the exclusive end of this object, rather than start, which has only
            // advanced past the name and factor.
            return last;
        }



    } // End of public class
} // End of namespace
