using System;

namespace ESRI.ArcGIS.PE
{
  /// <summary>
  /// This is the Object that handles all aspects of an ArcGIS horizontal
  /// and vertical coordinate system.
  /// </summary>
  public class PeHVCoordsys : PeObject
  {
    #region Fields   
    private PeAuthority mAuthority;
    private PeMetadata mMetadata;
    private PeCoordsys mCoordsys;
    private PeVertcs mVertcs;
    #endregion

    #region Private Methods
    /// <summary>
    /// Every constructor runs this before touching mHdr, because it creates the header that setName
    /// and setStatus write to. Any fields set earlier would be reset to null.
    /// </summary>
    internal void init()
    {
      mHdr = new PeHeader(16); 
      mAuthority = null;
      mMetadata = null;
      mCoordsys = null;
      mVertcs = null;
    }
    /// <summary>
    /// Used only by fromString and clone. Both fill the members themselves, so this constructor
    /// skips the rule that at least one system must be non-null.
    /// </summary>
    private PeHVCoordsys() 
    {
      init();
    }
    #endregion

    #region Constructors

    /// <summary>
    /// Construct a <see cref="PeHVCoordsys"/> with given <see cref="PeCoordsys"/> and 
    /// given <see cref="PeVertcs"/> 
    /// </summary>
    /// <param name="coordsys"> the horizontal geographic/projected coordinate system</param>
    /// <param name="vertcs">the vertical coordinate system</param>
    /// <exception cref="PeProjectionException">both coordsys and vertcs are null</exception>
    public PeHVCoordsys(PeCoordsys coordsys, PeVertcs vertcs)
    {
      // at least one of coordsys or vertcs has to be not null
      if (coordsys == null && vertcs == null)
        throw new PeProjectionException("PeHVCoordsys()", PeExceptionDefs.PE_ERR_NEW_NULL_PARAMETERS);

      // This must come before setStatus, since init is what creates mHdr.
      init();
      mHdr.setStatus(PeDefs.PE_STATUS_NEW);
      mCoordsys = coordsys;
      mVertcs = vertcs;
    }
    /// <summary>
    /// Construct a <see cref="PeHVCoordsys"/> with given name, <see cref="PeCoordsys"/> and 
    /// given <see cref="PeVertcs"/> 
    /// </summary>
    /// <param name="name">a textual name (which may instead be the empty string or null) no longer than 79 bytes</param>
    /// <param name="coordsys"> the horizontal coordinate system</param>
    /// <param name="vertcs">the vertical coordinate system</param>
    /// <exception cref="PeProjectionException">both coordsys and vertcs are null</exception>
    /// <exception cref="PeProjectionException">the name is too long</exception>
    public PeHVCoordsys(string name, PeCoordsys coordsys, PeVertcs vertcs)
    {
      // A null name skips the length check. A name whose Length equals PE_MAX_CRD_NAME_LEN already
      // throws, so the longest accepted name is one character shorter than the limit.
      if (name != null && name.Length >= PeDefs.PE_NAME_MAX)
        throw new PeProjectionException("PeHVCoordsys()", PeExceptionDefs.PE_ERR_NEW_NAME_TOO_LONG, name);

      // at least one of coordsys or vertcs has to be not null
      if (coordsys == null && vertcs == null)
        throw new PeProjectionException("PeHVCoordsys()", PeExceptionDefs.PE_ERR_NEW_NULL_PARAMETERS);

      init();
      // The stored name is the synonym-table result, so getName may differ from the argument.
      mHdr.setName(PeSynonym.lookup(name, PeHVCoordsysSyns.getList()));
      mHdr.setStatus(PeDefs.PE_STATUS_NEW);
      // The given objects are stored, not copied, so Delete on this object also deletes them.
      mCoordsys = coordsys;
      mVertcs = vertcs;
    }

    /// <summary> 
    /// Create a PeHVCoordsys directly from <see cref="PeCoordsys"/> and <see cref="PeVertcs"/>.
    /// Useful in sorting and comparing.  At least one of the parameters must not be null.
    /// Generally the object is created by passing a string or token list
    /// to the PeCoordsys constructor.
    /// </summary>
    /// <param name="coordsys">:the horizontal geographic/projected coordinate system</param>
    /// <param name="vertcs">the vertical coordinate system</param>
    /// <returns>no exceptions, returns null if any errors</returns>
    public static PeHVCoordsys fromArgs(PeCoordsys coordsys, PeVertcs vertcs)
    {
      // Only PeProjectionException becomes a null result. Any other exception from the constructor
      // still propagates.
      PeHVCoordsys hv;
      try
      {
        hv = new PeHVCoordsys(coordsys, vertcs);
      }
      catch (PeProjectionException)
      {
        hv = null;
      }
      return hv;
    }

    /// <summary>
    /// Create a PeHVCoordsys directly from name, <see cref="PeCoordsys"/> and <see cref="PeVertcs"/>.
    /// Useful in sorting and comparing.  At least one of the coordinate systems must not be null.
    /// Generally the object is created by passing a string or token list
    /// to the PeCoordsys constructor.
    /// </summary>
    /// <param name="name">:a textual name no longer than 79 bytes</param>
    /// <param name="coordsys">:the horizontal geographic/projected coordinate system</param>
    /// <param name="vertcs">:the vertical coordinate system</param>
    /// <returns>no exceptions, returns null if any errors</returns>
    public static PeHVCoordsys fromArgs(string name, PeCoordsys coordsys, PeVertcs vertcs)
    {
      PeHVCoordsys hv;
      try
      {
        hv = new PeHVCoordsys(name, coordsys, vertcs);
      }
      catch (PeProjectionException)
      {
        hv = null;
      }
      return hv;
    }

    /// <summary> 
    /// Create a <see cref="PeHVCoordsys"/> by parsing a WKT-like hvcoordsys string.
    /// </summary>
    /// <param name="str">a WKT-like string (may be a simple string or contain full hvcoordsys text)</param>
    /// <returns>no exceptions, returns null if any errors</returns>
    public static PeHVCoordsys fromString(string str)
    {
      PeHVCoordsys hv = null;
      try
      {
        // Thrown only so the catch below turns a null input into a null result.
        if (str == null)
          throw new PeProjectionException("PeHVCoordsys.fromString()", 456);

        if (PeString.equalsLen2(str, "hvcoordsys"))
        {
          // full hvcoordsys, do a formal parse
          PeTokenList tl = new PeTokenList();
          // If tokenizing fails, hv stays null and null is returned without an exception.
          if (tl.parse(str, "hvcoordsys") == PeExceptionDefs.PE_ERR_NO_ERROR)
          {
            hv = new PeHVCoordsys();
            // parse throws PeProjectionException on a malformed list. The catch below then turns
            // it into a null result.
            hv.parse(tl, 0);

            tl.Delete();

          }
        }
        else
        {
          // construct from name only
          PeCoordsys coordsys = null;
          PeVertcs vertcs = null;

          // find PROJCS or geogcs
          int indexStr;
          // PROJCS is searched before GEOGCS because a projected definition contains its own
          // GEOGCS. Searching in the other order would turn every projected system into a
          // geographic one.
          if ((indexStr = PeString.IndexOf(str, "projcs")) >= 0)
          {
            // The sub-parser receives everything from the keyword to the end of the string,
            // including any VERTCS text that follows.
            string s2 = str.Substring(indexStr);
            coordsys = PeProjcs.fromString(s2);
          }
          else if ((indexStr = PeString.IndexOf(str, "geogcs")) >= 0)
          {
            string s2 = str.Substring(indexStr);
            coordsys = PeGeogcs.fromString(s2);
          }

          // find vertcs
          if ((indexStr = PeString.IndexOf(str, "vertcs")) >= 0)
          {
            string s3 = str.Substring(indexStr);
            vertcs = PeVertcs.fromString(s3);
          }

          // Returns null without an exception when neither keyword is present or both sub-parsers
          // failed.
          if (coordsys == null && vertcs == null)
            return null;

          hv = new PeHVCoordsys(coordsys, vertcs);
          // This replaces the NEW status set by the constructor, so string-built objects are
          // always marked FROM_STRING.
          hv.mHdr.setStatus(PeDefs.PE_STATUS_STRING);
        }
      }
      catch (PeProjectionException)
      {
        hv = null;
      }
      return hv;
    }

    /// <summary>
    /// Create a duplicate copy of the PeHVCoordsys.
    /// </summary>
    public override PeObject clone()
    {
      // Every owned child is cloned as well, so Delete on one copy leaves the other usable.
      PeHVCoordsys hv = new PeHVCoordsys();

      hv.mHdr = mHdr.clone();
      hv.mAuthority = (mAuthority == null) ? null : (PeAuthority)mAuthority.clone();
      hv.mMetadata = (mMetadata == null) ? null : (PeMetadata)mMetadata.clone();
      hv.mCoordsys = (mCoordsys == null) ? null : (PeCoordsys)mCoordsys.clone();
      hv.mVertcs = (mVertcs == null) ? null : (PeVertcs)mVertcs.clone();

      return hv;
    }

    /// <summary> 
    /// Frees up all of the memory used by this object and its memorydevice.
    /// </summary>
    public override void Delete()
    {
      // Deletes every owned child, including objects passed to the constructor, setAuth or
      // setMetadata. The object cannot be used afterwards because mHdr is null.
      mHdr.Delete(); mHdr = null;
      if (mAuthority != null)
        mAuthority.Delete();
      mAuthority = null;
      if (mMetadata != null)
        mMetadata.Delete();
      mMetadata = null;
      if (mCoordsys != null)
        mCoordsys.Delete();
      mCoordsys = null;
      if (mVertcs != null)
        mVertcs.Delete();
      mVertcs = null;
    }

    /// <summary>
    ///isEqual
    /// </summary>
    /// <param name="obj">to compare</param>
    /// <returns>compares two objects and returns an indication of whether they are the same</returns>
    public override bool isEqual(PeObject obj)
    {
      // check for null
      if (obj == null)
        return false;

      // check to see that we are an equal class
      if (obj is PeHVCoordsys)
        return this.isEqual((PeHVCoordsys)obj);

      return false;
    }
    /// <summary> 
    /// isEqual
    /// Compares to objects and returns an indication of whether they are the same
    /// Checks all essential values for equality, some functions require that
    /// the two objects match completely so they use isEqual to make sure.
    /// </summary>
    /// <param name="hvcoordsys">objects to compare</param>
    /// <returns>true if this object is functionally equal to the specified object.</returns>
    public bool isEqual(PeHVCoordsys hvcoordsys)
    {
      // Only the horizontal and vertical systems are compared. Name, authority and metadata do not
      // affect equality.
      if (hvcoordsys != null)
      {
        // Checking null-ness first guarantees that the isEqual calls below are reached only when
        // both sides hold a value.
        if (mCoordsys != null && hvcoordsys.mCoordsys == null ||
            mCoordsys == null && hvcoordsys.mCoordsys != null)
          return false;

        if (mVertcs != null && hvcoordsys.mVertcs == null ||
            mVertcs == null && hvcoordsys.mVertcs != null)
          return false;

        if(mCoordsys != null && 
          !mCoordsys.isEqual(hvcoordsys.mCoordsys))
          return false;

        if (mVertcs != null &&
          !mVertcs.isEqual(hvcoordsys.mVertcs))
          return false;

        return true;
      }
      return false;
    }
    /// <summary> 
    /// toString
    ///Creates a string form of the PE object, roughly ready to write out as WKT.
    /// </summary>
    /// <returns>string equivalent of the <see cref="PeCoordsys"/> and <see cref="PeVertcs"/>
    ///without authority codes.</returns>
    public override string toString()
    {
      return toString(0);
    }
    /// <summary> 
    /// toString
    ///Creates a string form of the PE object, roughly ready to write out as
    /// WKT.
    /// </summary>
    /// <param name="mode">mode
    ///If mode is 0, no authority code, e.g. EPSG or ESRI codes, are written
    ///If mode is 1, any authority code is written if one exists for the
    ///item.  <see cref="PeDefs.PE_STR_AUTH_ALL"/> is used
    ///(and <see cref="PeDefs.PE_STR_AUTH_TOP"/> not used)
    ///It is always acceptable to pass 0.
    ///</param>
    /// <returns>string equivalent of the <see cref="PeCoordsys"/> 
    ///and <see cref="PeVertcs"/>.
    ///If authority code is to be generated, the property <see cref="PeDefs.PE_STR_AUTH_ALL"/> is included
    ///</returns>
    public override string toString(int mode)
    {
      string str;
      string s;
      PeAuthority authority = null;

      str = "";
      // An unnamed object prints its children joined by a comma, with no HVCOORDSYS wrapper and no
      // metadata or authority.
      if (getName() == null)
      {
        if (mCoordsys != null)
        {
          str += mCoordsys.toString(mode);
        }
        if (mVertcs != null)
        {
          if (str.Length > 0)
          {
            str += ",";
          }
          str += mVertcs.toString(mode);
        }
      }
      else
      {
        /* Create a temporary string that has the opening text
           in it.  We add each section if possible, and then
           finally add the closing text.
          */
        // process mode flag so authority code is only included once
        int key = mode;
        // AUTHORITY_ONLY stays set in key, so the children also print authority-only text.
        if ((key & PeDefs.PE_STR_AUTH_TOP) != 0)
        {
          authority = getAuth();
        }
        else if ((key & PeDefs.PE_STR_AUTH_ALL) != 0)
        {
          authority = getAuth();
          // The code flag is cleared for the children so the authority appears only once, at this
          // outer level. Example: mode = AUTHORITY_CODE gives key = 0 for the children, and one
          // AUTHORITY entry is written at the end.
          key &= ~(PeDefs.PE_STR_AUTH_ALL | PeDefs.PE_STR_AUTH_TOP);
        }
        s = PeDefs.PE_NAME_HVCOORDSYS.ToUpper();
        // Output order is name, coordsys, vertcs, metadata, authority. The parser accepts these
        // entries in any order.
        str = s + "[\"" + getName() + "\"";

        if (mCoordsys != null)
          str += "," + mCoordsys.toString(key);

        if (mVertcs != null)
          str += "," + mVertcs.toString(key);

        if (mMetadata != null)
          str += "," + mMetadata.toString(key);

        if (authority != null)
          str += "," + authority.toString(key);

        str += "]";
      }
      return str;
    }
    /// <summary> 
    /// getAuth
    ///Gets the authority item from the name, if it is has one.
    ///If it does not have one, returns null  (which indicates
    ///that no authority exists.)
    /// </summary>
    /// <returns>An authority item, which is stored with this object. </returns>
    public override PeAuthority getAuth()
    {
      // Built lazily from the header code and cached. A code of zero or less gives null. A failed
      // construction stays null, so it is retried on the next call.
      if (mAuthority != null)
        return mAuthority;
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
    /// Sets the authority item associated with the PE
    ///object.</summary>
    /// <param name="authority">An authority object, which this routine
    ///stores as given, replacing and deleting any previous authority.</param>
    public override void setAuth(PeAuthority authority)
    {
      // Takes ownership of the given object and deletes the one it replaces.
      if (mAuthority != null)
        mAuthority.Delete();
      mAuthority = authority;
    }

    /// <summary>
    /// Gets the PeCoordsys associated with this object
    /// </summary>
    /// <returns></returns>
    public PeCoordsys getCoordsys()
    {
      return mCoordsys;
    }
    /// <summary>
    /// Gets the PeVertcs associated with this object
    /// </summary>
    /// <returns></returns>
    public PeVertcs getVertcs()
    {
      return mVertcs;
    }
    /// <summary>
    /// Gets the PeMetadata associated with this object.
    /// </summary>
    /// <returns></returns>
    public PeMetadata getMetadata()
    {
      return mMetadata;
    }
    /// <summary>
    /// Sets the given <see cref="PeMetadata"/> to this object. The supplied PeMetadata object is stored as given.
    /// </summary>
    /// <param name="metadata">PeMetadata</param>
    public void setMetadata(PeMetadata metadata)
    {
      // Takes ownership of the given object and deletes the one it replaces.
      if(mMetadata != null)
        mMetadata.Delete();
      mMetadata = metadata;
    }

    #endregion

    #region Internal Methods
    // parse a hvcoordsys
    private int parse(PeTokenList tl, int start) 
    {
      // Results are collected in locals and copied to the members only after all checks pass, so a
      // throw midway leaves this object as it was.
      PeAuthority authority = null;
      PeMetadata metadata = null;
      PeCoordsys coordsys = null;
      PeVertcs vertcs = null;
      string name = null;
      int level, end;    // levels and ranges
      int next;
      int n;

      // do some range checking and extract range of hvcoordsys, check levels
      if (start >= tl.getSize())
        throw new PeProjectionException("PeHVCoordsys.parse()",
            PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX, PeConvert.itoa(start));

      // Tokens deeper than this level belong to this entry. end becomes the first later index at
      // or above this level, or the list size.
      level = tl.getLevel(start);

      // find end
      int i;
      for (i = start + 1; i < tl.getSize(); i++)
        if (tl.getLevel(i) <= level)
          break;

      end = i;

      // check to make sure range not too small
      n = end - start;
      // Fewer than two tokens means the keyword has no name after it.
      if (n < 2)
        throw new PeProjectionException("PeHVCoordsys.parse()",
          PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);

      // check token name
      if (!PeString.equals(tl.getString(start), PeDefs.PE_NAME_HVCOORDSYS) &&
           !PeString.equals(tl.getString(start), "compd_cs"))
      {
        // Reached when the keyword is neither HVCOORDSYS nor the WKT COMPD_CS keyword. Both
        // spellings are accepted.
        throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS, PeDefs.PE_NAME_HVCOORDSYS);
      }

      // we will obtain name and use synonym table to get ESRI name
      start++;

      // next entry must be name and not space
      if (tl.getLevel(start) > (level + 1))
        throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME);

      // The name must sit one level down. A deeper token would be a nested entry, not a name.
      name = tl.getString(start);

      start++;

      // handle third and following entries
      int j;
      // Each sub-parse returns the index just past its own range, and the loop continues from
      // there.
      for (j = start; j < end; j = next)
      {
        // every entry must be on at least a level one
        if (tl.getLevel(j) < (level + 1))
          throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_LEVEL);

        if (PeString.equals(tl.getString(j), PeDefs.PE_NAME_AUTHORITY))
        {
          if (authority != null)
            throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);

          authority = new PeAuthority();
          next = authority.parse(tl, j);
          continue;
        }
        else if (PeString.equals(tl.getString(j), PeDefs.PE_NAME_METADATA))
        {
          if (metadata != null)
            throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_METADATA);

          metadata = new PeMetadata();
          next = metadata.parse(tl, j);
          continue;
        }
        else if (PeString.equals(tl.getString(j), PeDefs.PE_NAME_PROJCS))
        {
          // PROJCS and GEOGCS share one slot, so one of each also throws MULTIPLE_COORDSYS.
          if (coordsys != null)
            throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_COORDSYS);

          coordsys = new PeProjcs();
          next = ((PeProjcs)coordsys).parse(tl, j);
          continue;
        }
        else if (PeString.equals(tl.getString(j), PeDefs.PE_NAME_GEOGCS))
        {
          if (coordsys != null)
            throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_COORDSYS);

          coordsys = new PeGeogcs();
          next = ((PeGeogcs)coordsys).parse(tl, j);
          continue;
        }
        else if (PeString.equals(tl.getString(j), PeDefs.PE_NAME_VERTCS))
        {
          if (vertcs != null)
            throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_DUPLICATE_VERTCS);

          vertcs = new PeVertcs();
          next = vertcs.parse(tl, j);
          continue;
        }

        // Unrecognised entries are skipped together with all of their nested tokens.
        for (next = j + 1; next < end; next++)
          if (tl.getLevel(next) <= tl.getLevel(j))
            break;
      }

      if (coordsys == null && vertcs == null)
        throw new PeProjectionException("PeHVCoordsys.parse()", PeExceptionDefs.PE_ERR_WKT_MISSING_COORDSYS);

      // we did not check validity, but set the status accordingly
      mHdr.setName(PeSynonym.lookup(name, PeHVCoordsysSyns.getList()));
      // Validity is not checked here. The status only records that the object came from text.
      mHdr.setStatus(PeDefs.PE_STATUS_STRING);

      // set object members
      mAuthority = authority;
      mMetadata = metadata;
      mCoordsys = coordsys;
      mVertcs = vertcs;

      // Returning end lets a caller parsing a larger list continue after this entry.
      return end;
    }
   #endregion
  }
}
