namespace ESRI.ArcGIS.PE
{

using System;

/* PeLinunit.cs
 * PeLinunit class
 */

public class PeLinunit : PeUnit
{
	//---- Constructor/Destructors ------------------------------------

void init()
{
	/* initialize & adopt the header */
	mHdr = new PeHeader(PeDefs.PE_TYPE_LINUNIT);
	
	/* initialize other attributes */
	mAuthority = (PeAuthority) null;
	// A zero factor marks an object not yet set up; the public constructors and parse() accept
	// only positive factors.
	mFactor = (double) 0.0;
	mRefcode = 0;
}

String fixName(String name)
{
	// Names are mapped through the synonym list, so equal units compare by one canonical name.
	name = PeSynonym.lookup(name, PeLinunitSyns.getList());
	return name;
}

/* internal PeLinunit()
 * sets up a default PeLinunit object
 */
internal PeLinunit()
{
	init();
}

/* PeLinunit(name, factor)
 * Create a PeLinunit object from given parameters.
 */
public PeLinunit(
	String name, 
	double factor)
{
	// Names of 80 characters or more are rejected.
	if ((name != null) && (name.Length >= 80))
		throw new PeProjectionException(
			"PeLinunit()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG,
			name);
	if (factor <= 0.0)
		throw new PeProjectionException(
			"PeLinunit()", PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR,
			PeConvert.dtoa(factor));

	// The name is canonicalized before validation, so validateLinunit sees the canonical name. The
	// factor it returns is the one stored.
	String temp_name = fixName(name);
	factor = PeUnitValidate.validateLinunit(factor, temp_name);
	// init() resets every field, so it must run before the assignments below.
	init();

	mHdr.setName(temp_name);
	mHdr.setStatus(PeDefs.PE_STATUS_NEW);

	mPlural = null;
	mAbbr = null;
	mAuthority = (PeAuthority) null;
	mFactor = factor;
	mRefcode = 0;
}

public PeLinunit(
	String name, 
	String display, 
	String plural, 
	String abbr,
	double factor)
{
	if ((name != null) && (name.Length >= 80))
		throw new PeProjectionException(
			"PeLinunit()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG,
			name);
	if (factor <= 0.0)
		throw new PeProjectionException(
			"PeLinunit()", PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR,
			PeConvert.dtoa(factor));

	String temp_name = fixName(name);
	factor = PeUnitValidate.validateLinunit(factor, temp_name);

	init();

	mHdr.setName(temp_name);
	mHdr.setStatus(PeDefs.PE_STATUS_NEW);

	mDisplay = display;
	mPlural = plural;
	mAbbr = abbr;
	mAuthority = (PeAuthority) null;
	mFactor = factor;
	mRefcode = 0;
}


/* PeLinunit fromArgs(name, factor)
 * create a PeLinunit object & return NULL on error
 */
public static PeLinunit fromArgs(
	String name, 
	double factor)
{
	PeLinunit linunit = null;
	// Only PeProjectionException becomes null; any other exception still propagates.
	try { linunit = new PeLinunit(name, factor); }
	catch (PeProjectionException) { linunit = null; }
	return linunit;
}

/* PeLinunit fromArgs(name, display, plural, abbr, factor)
 * create a PeLinunit object & return NULL on error
 */
public static PeLinunit fromArgs(
	String name, 
	String display, 
	String plural, 
	String abbr,
	double factor)
{
	PeLinunit linunit = null;
	try { linunit = new PeLinunit(name, display,
						plural,abbr,factor);
	}
	catch (PeProjectionException) { linunit = null; }
	return linunit;
}

/* PeLinunit fromString(str)
 * create a PeLinunit object from a string & return NULL on error
 */
public static PeLinunit fromString(
	String str)
{
	PeLinunit linunit = null;
	try
	{
		if (str == null)
			throw new PeProjectionException(
				"PeLinunit.fromString()", PeExceptionDefs.PE_ERR_WKT_NULL_STRING);
		PeTokenList tl = new PeTokenList();
		// The second parse runs only when the first does not return 0. If neither does, null is
		// returned.
		if (tl.parse(str, "linunit") == 0 ||
			tl.parse(str, "unit") == 0) // Allow UNIT also
		{
			linunit = new PeLinunit();
			// A malformed definition throws from parse(), and the catch below turns the result
			// into null.
			linunit.parse(tl, 0);
			tl.Delete();
		}
	}
	catch (PeProjectionException) { linunit = null; }
	
	return linunit;
}


//---- METHODS ----------------------------------------------------------

/* Object ADT methods */

/* PeLinunit clone()
 * create an exact copy of the PeLinunit object
 */
 public override PeObject clone()
	{
		PeLinunit new_lu = new PeLinunit();

		new_lu.mDisplay = mDisplay;
		new_lu.mPlural = mPlural;
		new_lu.mAbbr = mAbbr;
		new_lu.mFactor = mFactor;
		new_lu.mRefcode = mRefcode;
		new_lu.mHdr = mHdr.clone();
		// The authority is cloned as well, so the copy and the original never share one.
		new_lu.mAuthority = mAuthority == null ? mAuthority :
				(PeAuthority) mAuthority.clone();
		return (PeObject)new_lu;
	}


/* Delete() method
 * destroys the object
 */
public override void Delete()
{
	mDisplay = null;
	mPlural = null;
	mAbbr = null;
	// After Delete() the header is null and the object cannot be used again.
	mHdr.Delete();
	mHdr = null;
	if (mAuthority != null)
		mAuthority.Delete();
	mAuthority = null;
}


/* bool isEqual(peobj)
 * returns TRUE if our object is identical to an 'other' object
 */
public override bool isEqual(PeObject peobj)
{
	return peobj != null && peobj is PeLinunit &&
		isEqual((PeLinunit) peobj);
}


/* bool isEqual(PeUnit unit)
 * returns TRUE if our object is identical to an 'other' unit
 */
public override bool isEqual(PeUnit unit)
{
	// Only name and factor decide equality; display, plural, abbreviation and authority are
	// ignored. Factors match within PE_EQ tolerance.
	if (unit != null && 
		PeString.equals(getName(), unit.getName()) &&
		PeMacros.PE_EQ(mFactor,unit.getUnitFactor()))
		return true;
	return false;
}

/* bool isEqual(PeLinunit)
 * returns TRUE if our object is identical to an 'other' linunit
 */
public bool isEqual(PeLinunit linunit)
{
	if (linunit != null && 
		PeString.equals(getName(), linunit.getName()) &&
		PeMacros.PE_EQ(mFactor,linunit.mFactor) )
		return true;
	return false;
}


/* String toString()
 * dumps out the object as a string
 */
public override String toString()
{
	return toString(0);
}


public override String toString(int mode)
{
	PeAuthority auth = null;
	int new_mode = mode;
		
	/* resolve the mode */
	if ((new_mode & PeDefs.PE_STR_OPTS_NONE) != 0)
		auth = getAuth();
	else if ((new_mode & PeDefs.PE_STR_AUTH_TOP) != 0)
	{
		// Code mode drops the verbose and code flags before the authority is printed.
		auth = getAuth();
		new_mode &= ~(PeDefs.PE_STR_OPTS_NONE|
					  PeDefs.PE_STR_AUTH_TOP);
	}

	/* build the string */
	String s = "unit".ToUpper() + "[\"" + 
		getName() + "\"," + PeConvert.dtoa(mFactor);
	// This tests the caller's mode, not new_mode. A null display, plural or abbreviation prints as
	// empty quotes.
	if ((mode & PeDefs.PE_STR_OPTS_NONE) != 0)
	{
		s += ",\"";
		s += mDisplay;
		s += "\"";
		s += ",\"";
		s += mPlural;
		s += "\"";
		s += ",\"";
		s += mAbbr;
		s += "\"";
	}
	if (auth != null)
		s += "," + auth.toString(new_mode);
	s += "]";
	return s;
}


/* Unit ADT methods */

/* PeAuthority getAuth()
 * return an object's authority
 * returns NULL if no authority
 */
public override PeAuthority getAuth()
{
	// The authority is built once from a positive header code and cached. If building fails,
	// nothing is cached and the next call tries again.
	if (mAuthority != null)
		return mAuthority;
	/* may have header info */
	if (mHdr.getCode() > 0)
	{
		try
		{
			mAuthority = new PeAuthority(mHdr);
		} catch (PeProjectionException)
		{
			mAuthority = null;
		}
		return mAuthority;
	}
	return null;
}


/* setAuth(authority)
 * sets an object's authority
 */
public override void setAuth(PeAuthority authority)
{
	// object delete only
	if (mAuthority != null)
		mAuthority.Delete();
	// The object takes ownership of 'authority'; the previous one has already been deleted.
	mAuthority = authority;
}


/* parses a linunit from a token list
 */
internal int parse(
	PeTokenList tl,
	int start)
{
PeAuthority auth = null;
String name = null;
String display = null;
String plural = null;
String abbr = null;
double value = 0.0;

	int level;
	int next;
	int count;
	int i, ii;
	
	/* get count & level */
	if (start >= tl.getSize())
		throw new PeProjectionException(
								"PeLinunit.parse()",
		PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX,PeConvert.itoa(start));

	// get level of the linunit item
	level = tl.getLevel(start);
	
	/* find next item with same or lower level */
	for (ii = start+1; ii < tl.getSize(); ++ii)
		if (tl.getLevel(ii) <= level)
			break;
	// 'next' is the index of the first token outside this item, or the list size.
	next = ii;
	
	/* test for at least three entries */
	count = next - start;
	// An item needs at least its keyword, name and value.
	if (count < 3)
		throw new PeProjectionException(
			"PeLinunit.parse()",
			PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
	
	/* LINUNIT ID */
	if (!PeString.equals(tl.getString(start),"linunit") &&
		!PeString.equals(tl.getString(start),"unit"))
		throw new PeProjectionException(
			"PeLinunit.parse()",
			PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME,"unit");
	
	/* NAME */
	++start;
	// The name must sit directly under the keyword.
	if (tl.getLevel(start) > level+1)
		throw new PeProjectionException(
			"PeLinunit.parse()",
			PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_LEVEL);
	name = tl.getString(start);

	/* VALUE */
	++start;
	value = PeConvert.atod(tl.getString(start));
	// A factor of zero or less is rejected before validation.
	if (value <= 0.0)
		throw new PeProjectionException(
			"PeLinunit.parse()",
			PeExceptionDefs.PE_ERR_NEW_INVALID_UNIT_FACTOR,
			PeConvert.dtoa(value));

    ++start; // we are now done with the required fields
             // we can have one or more of the following fields
             // display, plural, and abbr if they are in that order
             // we look at the next level of the token list so we 
             // can skip any level 1 fields

	/* POSSIBLE INDIVIDUAL FIELDS & SUBFIELDS */
	for (i = start; i < next; i = ii)
	{
		// A second authority is an error; auth.parse returns the index just past it.
		if (PeString.equals(tl.getString(i), "authority"))
		{
			if (auth != null)
				throw new PeProjectionException(
					"PeLinunit.parse()",
					PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);
				
			auth = new PeAuthority();
			ii = auth.parse(tl, i);
		}
// Optional fields
		else
		{ 
			bool havea_child = false;
			// check for the 'next level' existence
			// to indicate that this field is a list

			/* check next item to see if level is greater */
			if (i+1 < next && tl.getLevel(i+1) > tl.getLevel(i))
				havea_child = true;

			// Plain tokens fill display, then plural, then abbreviation; any further ones
			// overwrite the abbreviation.
			if (havea_child == false)
			{
				if (display == null)
					display = tl.getString(i);
				else if (plural == null)
					plural = tl.getString(i);
				else
					abbr = tl.getString(i);
				ii = i+1;
			}
			else
			{
				/* skip this field and its subfields */
				ii = i+1;
				// A token with deeper tokens under it is a list and is skipped together with all
				// its children.
				while (ii < next && tl.getLevel(ii) > tl.getLevel(i))
					++ii;
			}
		}
	}

	/* Apply final touches */
	name = fixName(name);
	// Same canonicalization and validation as the constructors.
	value = PeUnitValidate.validateLinunit(value, name);

	/* set the object attributes */
	mHdr.setName(name);
	// Parsed units are marked partly set up, constructed ones fully.
	mHdr.setStatus(PeDefs.PE_STATUS_STRING);
	mAuthority = auth;
	mDisplay = display;
	mPlural = plural;
	mAbbr = abbr;
	mFactor = value;
	
	/* next token list index is in 'next' */
	return next;
}


/* utility functions */

/* PeUnitTblEntry find_entry(tbl, code)
 * searches a PeUnitTblEntry array for a specific code &
 * returns it or NULL
 */
static PeUnitTblEntry
find_entry(PeUnitTblEntry[] tbl, int code)
{
	int i;
	// This is a linear search; the first entry with the code wins.
	for (i = 0; i < tbl.Length; ++i)
		if (tbl[i].code == code)
			return tbl[i];
	return null;
}

/* Double getLinunitFactorFromCode(linunit_code)
 * returns the factor for this code
 */
 public static double
getLinunitFactorFromCode(int linunit_code)
{
PeUnitTblEntry entry;

	entry = find_entry(PeLinunitTbl.list,linunit_code);
	if (entry == null)
		return double.NaN;
	return entry.value;
}

/* double getLinunitConversionFactorFromCodes(from_linunit_code,to_linunit_code)
 * returns the linunit conversion factor from the codes of the linunit table
 */
 public static double
getLinunitConversionFactorFromCodes(
		int from_linunit_code, int to_linunit_code)
{
PeUnitTblEntry entry1,entry2;

	entry1 = find_entry(PeLinunitTbl.list,from_linunit_code);
	entry2 = find_entry(PeLinunitTbl.list,to_linunit_code);
	if (entry1 == null || entry2 == null)
		return double.NaN;
	// Multiply a distance in the 'from' unit by this to get the 'to' unit. For example, factors
	// 0.3048 and 1.0 give 0.3048.
	return entry1.value/entry2.value;
}

/* Double getLinunitConversionFactor(from_linunit,to_linunit)
   returns the 'from' distance conversion factor for 'from_linunit'
   & 'to_linunit' by comparing the factor attribute of each
 */
 public static double
getLinunitConversionFactor(
		PeLinunit from_linunit,
		PeLinunit to_linunit)
{
	// Either argument being null gives NaN.
	if (from_linunit == null || to_linunit == null)
		return double.NaN;
		
	return from_linunit.getUnitFactor()/to_linunit.getUnitFactor();
}

/* setRefcode(refcode, display, plural, abbr)
   Sets the reference code and any of the display, plural
   & abbreviation names that are not null.
 */
public void setRefcode(
	int refcode,
	String display,
	String plural,
	String abbr)
{
	mRefcode = refcode;
	// Null arguments keep the current values; the refcode is always replaced.
	if (display != null)
		mDisplay = display;
	if (plural != null)
		mPlural = plural;
	if (abbr != null)
		mAbbr = abbr;
}

/* int getRefcode()
   Returns the reference code set by setRefcode.
 */
public int getRefcode()
{
	return mRefcode;
}

} // End PeLinunit
}
