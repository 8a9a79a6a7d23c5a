using System;

namespace ESRI.ArcGIS.PE
{
	/// <summary>
	/// PeAreaunit object definition.
	/// </summary>
	public class PeAreaunit : PeObject
	{
		private string	mDisplay;
		private string	mPlural;
		private string	mAbbr;
		private PeAuthority	mAuthority;
		private double	mFactor;
		/// <summary>
		/// The refcode is changed only through setRefcode; init sets it to 0 and parse leaves it
		/// alone.
		/// </summary>
		private int     mRefcode;

		private void init()
		{
			mHdr = new PeHeader(PeDefs.PE_TYPE_AREAUNIT);
			mAuthority = null;
			// A factor of 0 marks an object not yet filled by a constructor or by parse, both of
			// which reject factors that are not positive.
			mFactor = 0.0;
			mRefcode = 0;
		}

		// <summary>Replace a name by its current form using the synonyms list.</summary>
		//
		// Using synonyms list ensures that older definitions can still be used in
		// the code.  Synonyms need not be restricted to the entire name, they may
		// also contain "partial" name synonyms.

		private string fixName(string name)
		{
			// Names are mapped through the synonym list, so the stored name can differ from the
			// one passed in. Equality and toString use the mapped name.
			name = PeSynonym.lookup(name, PeAreaunitSyns.getList());
			return name;
		}

		// <summary>(Internal) Constructor.</summary>

		internal PeAreaunit()
		{
			init();
		}

		// <summary>Build a PeAreaunit object from public information.</summary>
		//
		// This method checks the arguments for you.

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="name">Areaunit name</param>
		/// <param name="factor">Unit factor</param>
		/// <remarks>
		///  This method creates a PeAreaunit object. The parameters are:
		/// <list type="">
		/// <item>
		/// Name - A name defined in the PeAreaunitTbl.cs. There is no default name for this item.
		/// </item>
		/// <item>
		/// Factor - A valid area factor. There is no default factor for this item.
		/// </item>
		/// </list>
		/// </remarks>
		public PeAreaunit(string name, double factor)
		{
			// The name may be null; only its length is limited. The factor must be strictly
			// positive.
			if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
			{
				throw new PeProjectionException("PeAreaunit()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
			}
			if (factor <= 0.0)
			{
				throw new PeProjectionException("PeAreaunit()", PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR,
																PeConvert.dtoa(factor));
			}

			init();
			mHdr.setName(fixName(name));
			mHdr.setStatus(PeDefs.PE_STATUS_USER);
			mPlural = null;
			mAbbr = null;
			mAuthority = null;
			mFactor = factor;
			mRefcode = 0;
		}

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="name">Areaunit name</param>
		/// <param name="display">Areaunit display name</param>
		/// <param name="plural">Areaunit plural</param>
		/// <param name="abbr">Areaunit alpha abbreviation</param>
		/// <param name="factor">Unit factor</param>
		/// <remarks>
		/// This constructor allows everything to be set at build time; display, plural and abbreviation
		/// can be passed in. These Strings can be null or zero length String, which means they are
		/// treated as being the same as the name. Any components passed are used to build a PeAreaunit object.
		/// These parameters are:
		/// <list type="">
		/// <item>
		/// Name - A name defined in the PeAreaunitTbl.cs. There is no default name for this item.
		/// </item>
		/// <item>
		/// Display - A display name String for the PeAreaunit object. It may be null or zero length
		/// and so the PeAreaunit name will be used as the display string.
		/// </item>
		/// <item>
		/// Plural - A plural form for the PeAreaunit name String object. It may be null or zero length
		/// and so the PeAreaunit name will be used as the plural string.
		/// </item>
		/// <item>
		/// Abbr - An alpha abbreviation for the PeAreaunit object. It may be null or zero length
		/// and so the PeAreaunit name will be used as the abbreviation string.
		/// </item>
		/// <item>
		/// Factor - A valid areaunit factor. There is no default factor for this item.
		/// </item>
		/// </list></remarks>
		public PeAreaunit(string name, string display, string plural, string abbr, double factor)
		{
			if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
			{
				throw new PeProjectionException("PeAreaunit()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);
			}
			if (factor <= 0.0)
			{
				throw new PeProjectionException("PeAreaunit()", PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR,
																PeConvert.dtoa(factor));
			}

			init();
			mHdr.setName(fixName(name));
			mHdr.setStatus(PeDefs.PE_STATUS_USER);
			mDisplay = display;
			mPlural = plural;
			mAbbr = abbr;
			mAuthority = null;
			mFactor = factor;
			mRefcode = 0;
		}

		/// <summary>
		///  Factory method.
		/// </summary>
		/// <param name="name">Areaunit name</param>
		/// <param name="factor">Unit factor</param>
		/// <returns>Returns a reference to a newly created PeAreaunit object or null.</returns>
		/// <remarks>
		/// This method Create a PeAreaunit object.
		/// </remarks>
		public static PeAreaunit fromArgs(
			 string 	name,
			 double		factor)
		{
			PeAreaunit areaunit = null;

			try
			{
				// Constructor exceptions become a null result.
				areaunit = new PeAreaunit(name, factor);
			}
			catch (PeProjectionException)
			{
				areaunit = null;
			}
			return areaunit;
		}

		/// <summary>
		/// Factory method
		/// </summary>
		/// <param name="name">Areaunit name</param>
		/// <param name="display">Areaunit display name</param>
		/// <param name="plural">Areaunit plural</param>
		/// <param name="abbr">Areaunit alpha abbreviation</param>
		/// <param name="factor">Unit factor</param>
		/// <returns></returns>
		public static PeAreaunit fromArgs(
			 string	name,
			 string	display,
			 string	plural,
			 string	abbr,
			 double	factor)
		{
			PeAreaunit areaunit = null;

			try
			{
				areaunit = new PeAreaunit(name, display, plural, abbr, factor);
			}
			catch (PeProjectionException)
			{
				areaunit = null;
			}
			return areaunit;
		}

		// <summary>(Public) Build a PeAreaunit object from a string representation
		// of the object.</summary>

		/// <summary>
		///  Factory method (public)
		/// </summary>
		/// <param name="str">Object description</param>
		/// <returns></returns>
		/// <remarks>Create a a PeAreaunit object from a string representation of the object,
		///  if the string description is correct.  Refer to the CONTENTS document in this
		///  directory for more information on string descriptions.  If the string is not
		///  valid for this object it returns a null reference.</remarks>
		public static PeAreaunit fromString(
			 string		str)
		{
			PeAreaunit areaunit = null;

			try
			{
				// Null input, a token list that fails to parse, and any parse exception all give
				// null.
				if (str == null)
				{
					throw new PeProjectionException("PeAreaunit.fromString()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX);
				}
				PeTokenList tl = new PeTokenList();
				if (tl.parse(str, PeDefs.PE_NAME_AREAUNIT) == 0)
				{
					areaunit = new PeAreaunit();
					areaunit.parse(tl, 0);
					tl.Delete();
				}
			}
			catch (PeProjectionException)
			{
				areaunit = null;
			}
			return areaunit;
		}

		/// <summary>
		///   Make a copy of this object as an instance of PeObject.
		/// </summary>
		/// <returns>A reference to the newly allocated object.</returns>
		public override PeObject clone()
		{
			PeAreaunit u    = new PeAreaunit();
			u.mDisplay      = mDisplay;
			u.mPlural       = mPlural;
			u.mAbbr         = mAbbr;
			u.mFactor       = mFactor;
			u.mRefcode      = mRefcode;
			u.mHdr          = mHdr.clone();
			// The authority is cloned too, so the copy owns its own instance.
			u.mAuthority    = (mAuthority==null)? null: (PeAuthority) mAuthority.clone();
			return u;
		}

		/// <summary>
		/// Free the memory.
		/// </summary>
		public override void Delete()
		{
			mDisplay = null;
			mPlural = null;
			mAbbr = null;
			// The owned authority is cleared along with the header.
			mHdr.Delete();
			mHdr = null;
			if (mAuthority != null)
			{
				mAuthority.Delete();
			}
			mAuthority = null;
		}

		/* ------- inherited methods --------- */

		/// <summary>
		///  Test another PeAreaunit object for equivalence.
		/// </summary>
		/// <param name="peobj">A PeObject to compare to thisobject</param>
		/// <returns></returns>
		/// <remarks>Specifically tests if the two objects should "behave" the same way.  This is
		///  primarily used when parsing projections to check to see if the parsed objects are
		///  those that are expected.  Name and unit factor are tested.</remarks>
		public override bool isEqual(PeObject peobj)
		{
			if (peobj != null && peobj is PeAreaunit && isEqual((PeAreaunit)peobj))
			{
				return true;
			}
			return false;
		}

		/// <summary>
		///  Test another PeAreaunit object for equivalence.
		/// </summary>
		/// <param name="areaunit">A PeAreaunit to compare to thisobject</param>
		/// <returns></returns>
		/// <remarks>Specifically tests if the two objects should "behave" the same way.  This is
		///  primarily used when parsing projections to check to see if the parsed objects are
		///  those that are expected.  Name and unit factor are tested.</remarks>
		public bool isEqual(PeAreaunit areaunit)
		{
			// Name and factor decide equality, with the factor compared within PE_EQ's tolerance.
			// Display names, refcode and authority are ignored.
			return (areaunit != null &&
			 PeString.equals(getName(), areaunit.getName()) &&
			 PeMacros.PE_EQ(mFactor, areaunit.mFactor));
		}

		/// <summary>
		///   Returns a string representation of the object.
		/// </summary>
		/// <returns></returns>
		public override string toString()
		{
			return toString(0);
		}

		/// <summary>
		///   Returns a string representation of the object using the specified mode flag.
		/// </summary>
		/// <param name="mode">String mode</param>
		/// <returns></returns>
		public override string toString(int mode)
		{
			PeAuthority	authority = null;
			int			m = mode;
			string        retStr;

			// The plain authority flag passes the mode on unchanged. The parameter flag also
			// fetches the authority, but strips both authority bits from the mode handed to it.
			if ((m & PeDefs.PE_STR_AUTH_TOP) != 0)
			{
				//	FIRST_PRECEDENCE
				authority = getAuth();
			}
			else if ((m & PeDefs.PE_STR_AUTH_ALL) != 0)
			{
				//	SECOND_PRECEDENCE
				authority = getAuth();
				m &= ~(PeDefs.PE_STR_AUTH_TOP | PeDefs.PE_STR_AUTH_ALL);
			}

			// Example in full mode: name "U", display "d", plural "p" and abbr "a" give the
			// upper-cased keyword followed by ["U",factor text,"d","p","a"]. A null field prints
			// as empty quotes, since C# concatenation treats null as empty.
			retStr = PeDefs.PE_NAME_AREAUNIT.ToUpper() + "[\"" + getName() + "\"," + PeConvert.dtoa(mFactor);

			if ((mode & PeDefs.PE_STR_AUTH_ALL) != 0)
			{
				retStr += ",\"";
				retStr += mDisplay;
				retStr += "\"";
				retStr += ",\"";
				retStr += mPlural;
				retStr += "\"";
				retStr += ",\"";
				retStr += mAbbr;
				retStr += "\"";
			}

			if (authority != null)
			{
				retStr += ("," + authority.toString(m));
			}

			retStr += "]";
			return retStr;
		}

		/// <summary>
		///  Get the PeAuthority object for this object from the derived authority set.
		/// </summary>
		/// <returns></returns>
		public override PeAuthority getAuth()
		{
			// An explicitly set authority wins. Otherwise one is built from the header when its
			// code is positive, and cached. A failed build leaves null, so the next call tries
			// again. Callers receive the stored instance, not a copy.
			if (mAuthority != null)
			{
				return mAuthority;
			}
			if (mHdr.getCode() > 0)
			{
				try
				{
					mAuthority = new PeAuthority(mHdr);
				}
				catch (PeProjectionException)
				{
					mAuthority = null;
				}
				return mAuthority;
			}
			return null;
		}

		/// <summary>
		///  Set the PeAuthority for this object
		/// </summary>
		/// <param name="authority">Reference to PeAuthority object</param>
		public override void setAuth(PeAuthority authority)
		{
			// The previous authority is cleared with Delete before being replaced, so anyone still
			// holding it sees a cleared object. The new one is held, not copied.
			if (mAuthority != null)
			{
				mAuthority.Delete();
			}
			mAuthority = authority;
		}


		/// <summary>
		///   Return the conversion factor of this areaunit
		/// </summary>
		/// <returns></returns>
		public double getUnitFactor()
		{
			return mFactor;
		}

		/// <summary>
		///   Return the display name
		/// </summary>
		/// <returns></returns>
		public string getDisplay()
		{
			return mDisplay;
		}

		/// <summary>
		///   Return the plural name
		/// </summary>
		/// <returns></returns>
		public string getPlural()
		{
			return mPlural;
		}

		/// <summary>
		///   Return the alpha abbreviation
		/// </summary>
		/// <returns></returns>
		public string getAbbr()
		{
			return mAbbr;
		}

		/* ------- other methods ------------- */

		/// <summary>
		///   Internal function used to setup an areaunit object.
		/// </summary>
		/// <param name="tl"></param>
		/// <param name="start"></param>
		/// <returns></returns>
		internal int parse(PeTokenList tl, int start)
		{
			PeAuthority 	authority = null;
			string		name		= null;
			string		display	= null;
			string		plural	= null;
			string		abbr		= null;
			double		factor = 0.0;

			int          endtok;
			int          level;
			int			index, ntokens;
			int		next;

			if (start >= tl.getSize())
			{
				throw new PeProjectionException("PeAreaunit.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX, PeConvert.itoa(start));
			}
			/*  save starting level */
			level = tl.getLevel(start);

			/*  calculate the last legal token */
			for (next = start+1; next < tl.getSize(); next++)
			{
				if (tl.getLevel(next) <= level)
				{
					break;
				}
			}

			endtok = next;
			ntokens = endtok - start;

			if (ntokens < 3)
			{
				throw new PeProjectionException("PeAreaunit.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
			}

			if (!PeString.equals(tl.getString(start), PeDefs.PE_NAME_AREAUNIT))
			{
				throw new PeProjectionException("PeAreaunit.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME,
												PeDefs.PE_NAME_AREAUNIT);
			}
			start++;

			// The name must be a direct child of the keyword; deeper nesting is rejected.
			if (tl.getLevel(start) > level+1)
			{
				throw new PeProjectionException("PeAreaunit.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_LEVEL);
			}

			/* name */
			name = tl.getString(start);
			start++;

			/* factor */
			factor = PeConvert.atod(tl.getString(start));
			// The constructors' positive-factor rule applies here too, reported as a format error.
			if (factor <= 0)
			{
				throw new PeProjectionException("PeAreaunit.parse()", PeExceptionDefs.PE_ERR_WKT_INVALID_UNIT_FACTOR, PeConvert.dtoa(factor));
			}
			start++;

			for (index = start; index < endtok;)
			{
				if (PeString.equals(tl.getString(index), PeDefs.PE_NAME_AUTHORITY))
				{
					// Only one nested authority is allowed; a second throws EXIST.
					if (authority != null)
					{
						throw new PeProjectionException("PeAreaunit.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);
					}
					authority = new PeAuthority();
					next = authority.parse(tl, index);
				}
				else
				{
					bool has_subelem = false;
					/*
					 * Check for optional display, plural and abbr tokens.
					 */
					if (((index+1) < endtok) && (tl.getLevel(index+1) > tl.getLevel(index)))
					{
						has_subelem = true;
					}

					// Leaf tokens fill display, plural and abbreviation in that order; any further
					// leaf overwrites the abbreviation.
					if (!has_subelem)
					{
						if(display==null)
						display = tl.getString(index);
						else if(plural==null)
						plural = tl.getString(index);
						else
						abbr = tl.getString(index);

						next  = index + 1;
					}
					else
					{
						// Any other element with children is skipped whole, up to the next token
						// at its own level or higher.
						next = index+1;
						for (; next < endtok; next++)
						{
							if (tl.getLevel(next) <= tl.getLevel(index))
							{
								break;
							}
						}
					}
				}
				index = next;
			}

			// The parsed name goes through the synonym list like constructor names.
			mHdr.setName(fixName(name));
			mHdr.setStatus(PeDefs.PE_STATUS_NEW);
			mAuthority = authority;
			mDisplay = display;
			mPlural = plural;
			mAbbr = abbr;
			mFactor = factor;

			return endtok;
		}

		// <summary>Internal helper to find an initialized PeAreaunit structure.</summary>
		//
		// Search through an array of unit definitions for a definition whose
		// code matches the specified code.

		private static PeUnitTblEntry find_entry(PeUnitTblEntry[] tbl, int code)
		{
			// This is a linear scan where the first entry with a matching code wins; it returns
			// null when none matches.
			for (int i = 0; i < tbl.Length; i++)
			{
				if (tbl[i].code == code)
				{
					return tbl[i];
				}
			}
			return null;
		}

		// <summary>Get areaunit factor from code.</summary>
		public static double getAreaunitFactorFromCode(int areaunit_code)
		{
			PeUnitTblEntry entry  = find_entry(PeAreaunitTbl.list, areaunit_code);
			if (entry == null)
			{
				// Unknown codes give NaN rather than an exception.
				return double.NaN;
			}
			else
			{
				return entry.value;
			}
		}

		// <summary>Get the conversion factor from one areaunit to another by code.</summary>
		public static double getAreaunitConversionFactorFromCodes
					(int from_areaunit_code, int to_areaunit_code)
		{
			PeUnitTblEntry from_entry = find_entry(PeAreaunitTbl.list, from_areaunit_code);
			PeUnitTblEntry to_entry = find_entry(PeAreaunitTbl.list, to_areaunit_code);
			if (from_entry == null  ||  to_entry == null)
			{
				return double.NaN;
			}
			else
			{
				// The result is the ratio of the two table values, so factors 4.0 and 2.0 give
				// 2.0. It is NaN if either code is unknown.
				return from_entry.value / to_entry.value;
			}
		}

		// <summary>Get the conversion factor from one areaunit to another.</summary>
		public static double getAreaunitConversionFactor(PeAreaunit from_areaunit, PeAreaunit to_areaunit)
		{
			if (from_areaunit == null  ||  to_areaunit == null)
			{
				return double.NaN;
			}
			else
			{
				// This is the same ratio taken from the objects' own factors; a null argument
				// gives NaN.
				return from_areaunit.getUnitFactor() / to_areaunit.getUnitFactor();
			}
		}

		// <summary>For Internal Use Only.  Sets refcode and other parameters provided.</summary>
		// These are the only items in a areaunit structure that can be modified after
		// it has been created.

		/// <summary>
		///  For Internal Use Only.  Sets refcode and other parameters provided.
		/// </summary>
		/// <param name="refcode">PCS refcode</param>
		/// <param name="display">Display name</param>
		/// <param name="plural">Plural name</param>
		/// <param name="abbr">Alpha abbreviation name</param>
		public void setRefcode(int refcode, string display, string plural, string abbr)
		{
			// The refcode is always replaced. A null string leaves its field as it was, so a name
			// cannot be cleared here.
			mRefcode = refcode;
			if (display != null)
				mDisplay = display;
			if (plural != null)
				mPlural = plural;
			if (abbr != null)
				mAbbr = abbr;
		}

		/// <summary>For Internal Use Only.  Returns any set refcode.</summary>
		/// <returns>The PCS refcode</returns>
		public int getRefcode()
		{
			return mRefcode;
		}

	} // PeAreaunit
}
