using System;

namespace ESRI.ArcGIS.PE
{
	
/// <summary>
/// The PeGeoxyzcs class is not currently used.  It is intended to be used for future
/// support of geocentric coordinate systems.  
/// </summary>
public class PeGeoxyzcs : PeObject
{
	private PeAuthority  mAuthority;
	private PeMetadata   mMetadata;
	private PeGeogcs     mGeogcs;
	private PeLinunit    mLinunit;

	internal void init()
	{
		mHdr			= new PeHeader(4);

		mAuthority = null;
		mMetadata  = null;
		mGeogcs    = null;
		mLinunit   = null;
	}

	/// <summary>
	/// This leaves all parts null; it is only for fromString and clone, which fill them.
	/// </summary>
	private PeGeoxyzcs() {init();}

	/// <summary>
	/// Create a PeGeoxyzcs object.
	/// </summary>
	/// <param name="name">name of the geocentric coordinate system object.</param>
	/// <param name="geogcs">object that describes the geographic coordinate system.</param>
	/// <param name="linunit">object that describes the linear units used by the geocentric coordinate system.</param> 
	public PeGeoxyzcs(string name,	PeGeogcs geogcs, 	PeLinunit linunit)
	{
		// name - optional, any case, max length = 79 char (optional quotes)
		// geogcs - required
		// linunit  - required

		if (name != null && name.Length >= 80) 
			{throw new PeProjectionException("PeGeoxyzcs()", 354, name);}
		if (geogcs == null) 
			{throw new PeProjectionException("PeGeoxyzcs()", 331);}
		if (linunit == null) 
			{throw new PeProjectionException("PeGeoxyzcs()", 323);}

		init();
		mHdr.setName(PeSynonym.lookup(name, PeGeoxyzcsSyns.getList()));
		mHdr.setStatus(1);
	
		mAuthority = null;
	
		mGeogcs = geogcs;
		mLinunit  = linunit;
	}


	/// <summary>
	/// Static factory method creates a new PeGeoxyzcs object from the specified arguments.
	/// </summary>
	/// <param name="name">the name of the geoxyzcs, 79 characters or less, no duplicate quotes.</param>
	/// <param name="geogcs">object that describes the geographic coordinate system.</param>
	/// <param name="linunit">object that describes the linear units used by the geocentric coordinate system.</param> 
	public static PeGeoxyzcs fromArgs(string name, PeGeogcs geogcs, PeLinunit linunit)
	{
		// This turns constructor failures into a null return.
		PeGeoxyzcs	xyzcs = null;
		// see constructor for details.

		try
			{xyzcs = new PeGeoxyzcs(name, geogcs, linunit);}
		catch (PeProjectionException)
			{xyzcs = null;} 

		return xyzcs;	
	}

	/// <summary>
	/// Static factory method to create a PeGeoxyzcs object from well
	/// known text string. This is useful when reading in text files or
	/// in interactive mode.
	/// </summary>
	/// <param name="str">text string describing the geoxyzcs.</param>
	public static PeGeoxyzcs fromString(string str)
	{		
		PeGeoxyzcs   xyzcs = null;
		int        ns;
		try
		{
			if (str == null)
				{throw new PeProjectionException("PeGeoxyzcs.fromString()", 456);}

			PeTokenList tl = new PeTokenList();

			ns = tl.parse(str, "geoxyzcs");		
			// A nonzero parse result returns null without throwing.
			if (ns == 0)
				{
				xyzcs = new PeGeoxyzcs();		
				xyzcs.parse(tl, 0);	
				tl.Delete();
				}
		}
		catch (PeProjectionException)
		{
			// Signal error by returning a NULL PeGeoxyzcs object
			xyzcs = null;		
		}
		return xyzcs;	
	}

	/// <summary>
	/// Create a deep copy clone of PeGeoxyzcs object, the variable on the left
	/// will be a PeGeoxyzcs object, not a PeObject.
	/// </summary>
	public override PeObject clone()
	{
		PeGeoxyzcs zone = new PeGeoxyzcs();

		zone.mHdr			= mHdr.clone();
		zone.mAuthority	= mAuthority == null ? null : (PeAuthority) mAuthority.clone();
		zone.mMetadata   = mMetadata == null ? null: (PeMetadata) mMetadata.clone();

		// This relies on geogcs and unit being non-null, as the constructor and parse require.
		zone.mGeogcs = (PeGeogcs) mGeogcs.clone();  
		zone.mLinunit  = (PeLinunit)  mLinunit.clone();  
		return zone;
	}

	/// <summary>
	/// Recursively deletes the object in the proper order and sets the object's members' pointer to null.
	/// Note: The user must still set the object variable to null.
	/// </summary>
	public override void Delete()
	{
		mHdr.Delete();
		mHdr		= null;

		if (mAuthority != null)
			mAuthority.Delete();
		mAuthority = null;

		if (mMetadata != null)
			mMetadata.Delete();
		mMetadata = null;
	
		if (mGeogcs != null)
			mGeogcs.Delete();
		mGeogcs = null;
	
		if (mLinunit != null)
			mLinunit.Delete();
		mLinunit  = null;
	}


	/// <summary>
	/// Check if any attribute of this geoxyzcs is different 
	/// from another PeObject (polymorphically). It does not compare the authority
	/// component.
	/// </summary>
	/// <param name="peobject">peobject to compare with.</param>
	/// <returns>true if object attributes are equal</returns>
	public override bool isEqual(PeObject peobject)
	{
		return (peobject != null && peobject is PeGeoxyzcs && 
			 isEqual((PeGeoxyzcs) peobject) 
			);	
	}

	/// <summary>
	/// Checks if any attribute of this geoxyzcs is different from another geoxyzcs
	/// object.
	/// </summary>
	/// <param name="geoxyzcs">geoxyzcs object to compare with.</param>
	/// <returns>true if object attributes are equal</returns>
	public bool isEqual(PeGeoxyzcs geoxyzcs)
	{
		// Authority and metadata are not compared, so objects differing only in those are equal.
		return (geoxyzcs != null && 
			PeString.equals(getName(), geoxyzcs.getName()) && 
			mGeogcs.isEqual(geoxyzcs.mGeogcs) &&
			mLinunit.isEqual(geoxyzcs.mLinunit)
			);
	}

	/// <summary>
	/// Gets the "well known text" string for this geoxyzcs object.  "Well known text"
	/// strings are the accepted cannonical data structure among GIS industry software/data
	/// exchange programs.
	/// </summary>
	public override string toString()
	{	
		return toString(0);
	}

	/// <summary>
	/// Gets "well known text" with the specified mode controlling the nesting levels of
	/// child objects.
	/// </summary>
	/// <param name="mode">mode setting for level of child object detail:
	/// PeDef.write_brief, 
	/// PeDef.write_with_auth, 
	/// PeDef.write_with_auth_and_same, 
	/// PeDef.write_big, 
	/// PeDef.write_big_with_auth, 
	/// PeDef.write_big_with_auth_and_same</param>
	public override string toString(int mode)
	{
		PeAuthority auth = null;
		int        mod = mode;
		// Bit 2 writes the authority and passes the mode on unchanged; bit 1 alone writes it but
		// clears the low two bits for the children. For example, mode 5 becomes 4 and mode 3 stays
		// 3.
		if ((mod & 2) != 0) {auth = getAuth();} 
		else if ((mod & 1) != 0) {auth = getAuth(); mod &= ~3;}
		// Output order is name, geogcs, unit, then optional metadata and authority. All child
		// objects are written in the adjusted mode.
		string  str =	"geoxyzcs".ToUpper() + "[" + "\"" + getName() + "\"" + "," +
						mGeogcs.toString(mod) + "," + mLinunit.toString(mod); 

		if (mMetadata != null)
			{str = str + "," + mMetadata.toString(mod);} 

		if (auth != null) 
			{str = str + "," + auth.toString(mod);}
		str += "]";
		return str;
	}

	/// <summary>
	/// Get the authority of this geoxyzcs
	/// </summary>
	public override ESRI.ArcGIS.PE.PeAuthority getAuth() 
	{
		if (mAuthority != null)
			{return mAuthority;}
		else if (mHdr.getCode() > 0)
		{
			// The authority is built lazily from the header code and cached. On failure it stays
			// null and is tried again on the next call.
			try
				{mAuthority = new PeAuthority(mHdr.getAuthName(), mHdr.getCode(), mHdr.getAuthVersion());}
			catch (PeProjectionException)
				{mAuthority = null;} 
			return mAuthority;
		}
		else
			{return null;} 
	}

	/// <summary>
	/// Set the authority of this object
	/// </summary>
	/// <param name="authority">authority object to create.</param>
	public override void setAuth(ESRI.ArcGIS.PE.PeAuthority authority)
	{
		if (mAuthority != null)
			{mAuthority.Delete();}
		// This object takes the given authority; Delete will delete it.
		mAuthority = authority;
	}

	/// <summary>
	/// Get the geogcs of this geoxyzcs
	/// </summary>
	public PeGeogcs getGeogcs() {return mGeogcs;}

	/// <summary>
	/// Get the linunit component of this geoxyzcs
	/// </summary>
	public PeLinunit getUnit() {return mLinunit;}

	/// <summary>
	/// Get the metadata component of this geoxyzcs
	/// </summary>
	public PeMetadata getMetadata() {return mMetadata;}

	/// <summary>
	/// Set the metadata of this geoxyzcs
	/// </summary>
	/// <param name="metadata">metadata object to create.</param>
	public void setMetadata(PeMetadata metadata)
	{
		// Any previous metadata is deleted first; the new one is owned from here on.
		if (mMetadata != null)
			{mMetadata.Delete();}
		mMetadata = metadata;
	}

	private int parse(PeTokenList tl, int start)
	{
		PeAuthority authority = null;
		PeMetadata metadata   = null;
		PeGeogcs   geogcs     = null;
		PeLinunit  linunit    = null;
		string     name       = null;

		int     level, p, endsec, bloksize;
		int     i = 0;

		// Check boundaries.
		if (start >= tl.getSize())
			{throw new PeProjectionException("PeGeoxyzcs.parse()", 462, PeConvert.itoa(start));}

		// This 'level' is the 'level' of the 'geoxyzcs'
		level = tl.getLevel(start); 	

		// 'endsec' is the first token, starting at start, with level <= level
		for (endsec = start+1; endsec < tl.getSize(); endsec++) 
		{
			if ((tl.getLevel(endsec) <= level)) 
				{break;}
		}
		// 'endsec' is at the end of this syntactic construct

		// 'bloksize' is the number of tokens consumed by this construct
		bloksize = endsec-start; 
		// At least the keyword and its name are needed.
		if (bloksize < 2) 
			{throw new PeProjectionException("PeGeoxyzcs.parse()", 459);}

		// Ensure that the 'geoxyzcs' nubmer of the first token is correct ('geoxyzcs')
		if (!PeString.equals(tl.getString(start), "geoxyzcs")) 
			{throw new PeProjectionException("PeGeoxyzcs.parse()", 466, "geoxyzcs");}

		start++;

		// Save the name of the 'geoxyzcs'.
		if ((tl.getLevel(start)) > (level+1)) 
			{throw new PeProjectionException("PeGeoxyzcs.parse()", 465);}

		name = tl.getString(start);
		start++;

		// Each branch must leave i past p or the loop never ends. Child parsers return the index
		// after their own block.
		for (p = start; p < endsec; p = i)
		{
			if ((tl.getLevel(p)) < (level+1))
				{throw new PeProjectionException("PeGeoxyzcs.parse()", 460);}

			if (PeString.equals(tl.getString(p), "authority"))
			{
				// A repeated authority, metadata, geogcs or unit key is rejected, not merged or
				// overwritten.
				if (authority != null)
					{throw new PeProjectionException("PeGeoxyzcs.parse()", 403);}	
				authority = new PeAuthority();
				i = authority.parse(tl, p);
			}
			else if (PeString.equals(tl.getString(p), "metadata"))
			{
				if (metadata != null)
					{throw new PeProjectionException("PeGeoxyzcs.parse()", 472);}	
				metadata = new PeMetadata();
				i = metadata.parse(tl, p);
			}
			else if (PeString.equals(tl.getString(p), "geogcs"))
			{
				if (geogcs != null)
					{throw new PeProjectionException("PeGeoxyzcs.parse()", 406);}	
				geogcs = new PeGeogcs();
				i = geogcs.parse(tl, p);
			}
			else if ( (PeString.equals(tl.getString(p), "linunit"))  ||	
				  (PeString.equals(tl.getString(p), "unit"))      )
			{ 
				if (linunit != null)
					{throw new PeProjectionException("PeGeoxyzcs.parse()", 409);}	
				linunit = new PeLinunit();
				i = linunit.parse(tl, p);
			}
			else
			{
				// Ignore unrecognized child keys,	
				for (i = p+1; i < endsec; i++)
				{
					// break when we reach a new key at the same or higher level
					if ((tl.getLevel(i) <= (tl.getLevel(p)))) {break;}
				} 
			}  
		} /* for each token at this level */

		// Ensure required nodes are defined.

		if (geogcs   == null) 
			{throw new PeProjectionException("PeGeoxyzcs.parse()", 433);}	
		if (linunit  == null) 
			{throw new PeProjectionException("PeGeoxyzcs.parse()", 438);}

		// The name is mapped through the synonym list. Status 2 marks a parsed object, and 1 marks
		// one built from arguments.
		mHdr.setName(PeSynonym.lookup(name, PeGeoxyzcsSyns.getList()));
		mHdr.setStatus(2);

		// assign - steal the pointers to the child tokens.
	
		mAuthority = authority;
		mMetadata   = metadata;
		mGeogcs   = geogcs;
		mLinunit    = linunit;

		// set return value - the index of the next token
		return endsec;
	}


}	
}
