/*
 * Holds a named geographic extent with an accuracy value, an area code and an optional authority,
 * built either from checked arguments or by parsing a tokenized "metadata" string. The public
 * constructor validates its inputs and sets header status 1, while fromString tokenizes text and
 * hands the token list to parse, which sets status 2. The static factories catch
 * PeProjectionException and return null instead. toString writes fields in the same order parse
 * reads them, and getAuth builds and caches an authority from the header code.
 */
using System;

namespace ESRI.ArcGIS.PE
{
  #region public class PeMetadata : PeObject
  public class PeMetadata : PeObject
  {
    #region private instance variables

    private PeAuthority mAuthority;
    private PeGCSExtent mExtent;
    private double mAccuracy;
    private int mAreacode;

    #endregion

    #region private helper methods

    private void init()
    {
      // Both constructors run init, so the header exists before any other member touches it.
      mHdr = new PeHeader(16777216);

      mAuthority = null;
      mExtent = null;
      mAccuracy = 0;
      mAreacode = 0;
    }


    #endregion /* private helper methods */

    #region constructors

    internal PeMetadata()
    {
      init();
    }

    public PeMetadata(String name, PeGCSExtent extent, double accuracy, int areacode)
    {
      // A null name passes this check and goes straight to setName; 80 or more characters is
      // rejected.
      if (name != null && name.Length >= 80)
        throw new PeProjectionException("PeMetadata()", 354, name);

      if (extent == null)
        throw new PeProjectionException("PeMetadata()", 353);

      if (accuracy < 0)
        throw new PeProjectionException("PeMetadata()", 352);

      // init runs only after every check passes, so a rejected call builds no header.
      init();

      mHdr.setName(name);
      mHdr.setStatus(1);
      mAuthority = null;
      mExtent = extent;
      mAccuracy = accuracy;
      mAreacode = areacode;
    }

    #endregion /* constructors */

    #region static entry points

    /// <summary>
    /// Any constructor failure, for example accuracy -1, yields null here rather than an exception.
    /// </summary>
    public static PeMetadata fromArgs(String name, PeGCSExtent extent, double accuracy, int areacode)
    {
      ESRI.ArcGIS.PE.PeMetadata mobj = null;

      try
      {
        mobj = new PeMetadata(name, extent, accuracy, areacode);
      }
      catch (PeProjectionException)
      {
        mobj = null;
      }

      return mobj;
    }

    public static PeMetadata fromString(String str)
    {
      ESRI.ArcGIS.PE.PeMetadata mobj = null;

      try
      {
        if (str == null)
          throw new PeProjectionException("PeMetadata.fromString()", 456);

        PeTokenList tl = new PeTokenList();
        // A nonzero result from the token list leaves mobj null; the token list is released only
        // on the success path.
        if (tl.parse(str, "metadata") == 0)
        {
          mobj = new PeMetadata();
          mobj.parse(tl, 0);
          tl.Delete();
        }
      }
      catch (PeProjectionException)
      {
        mobj = null;
      }

      return mobj;
    }

    #endregion /* static entry points */


    #region public virtual methods

    public override PeObject clone()
    {
      // The copy gets its own extent, header and authority, replacing the header that init
      // created.
      PeMetadata metadata = new PeMetadata();

      metadata.mExtent = new PeGCSExtent(mExtent);

      metadata.mAccuracy = mAccuracy;
      metadata.mAreacode = mAreacode;

      metadata.mHdr = mHdr.clone();

      metadata.mAuthority = (mAuthority == null) ? null : (PeAuthority)mAuthority.clone();

      return metadata;
    }


    /// <summary>
    /// The header and any authority are released; the extent is only dropped.
    /// </summary>
    public override void Delete()
    {
      mHdr.Delete();

      if (mAuthority != null)
        mAuthority.Delete();
      mAuthority = null;

      mExtent = null;
    }


    public override bool isEqual(PeObject peobj)
    {
      if (peobj == null)
        return false;
      else
        return (peobj is PeMetadata) ? isEqual((PeMetadata)peobj) : false;
    }
    /// <summary>
    /// Accuracy is compared through PE_EQ rather than ==, and the authority takes no part in
    /// equality.
    /// </summary>
    public bool isEqual(PeMetadata metadata)
    {
      return (metadata == null) ? false : (PeString.equals(getName(), metadata.getName()) &&
                                           mExtent.isEqual(metadata.mExtent) &&
                                           PeMacros.PE_EQ(mAccuracy, metadata.mAccuracy) &&
                                           mAreacode == metadata.mAreacode);
    }


    public override String toString()
    {
      return toString(0);
    }

    public override String toString(int mode)
    {
      PeAuthority auth = null;

      // Bit 2 prints the authority and passes the mode on unchanged; bit 1 alone prints it with
      // the low two bits cleared, so mode 1 gives the authority mode 0, mode 3 keeps 3, and mode 0
      // prints no authority.
      int m = mode;
      if ((m & 2) != 0)
      {
        auth = getAuth();
      }
      else if ((m & 1) != 0)
      {
        auth = getAuth();
        m &= ~3;
      }

      // Order matches parse: name, left longitude, south latitude, right longitude, north
      // latitude, prime meridian, factor, accuracy, area code.
      String str =
                 "metadata".ToUpper() + "[\"" + getName() + "\"," +
                 PeConvert.dtoa(mExtent.getLLon()) + "," +
                 PeConvert.dtoa(mExtent.getSLat()) + "," +
                 PeConvert.dtoa(mExtent.getRLon()) + "," +
                 PeConvert.dtoa(mExtent.getNLat()) + "," +
                 PeConvert.dtoa(mExtent.getPrimem()) + "," +
                 PeConvert.dtoa(mExtent.getFactor()) + "," +
                 PeConvert.dtoa(mAccuracy) + "," + mAreacode;

      if (auth != null)
        str += "," + auth.toString(m);

      str += "]";

      return str;
    }

    #endregion /* public virtual methods */

    #region public pure-virtual methods

    public override PeAuthority getAuth()
    {
      if (mAuthority != null)
        return mAuthority;

      // A header code above zero is needed to build an authority; if construction throws, the
      // field stays null and a later call tries again.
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


    public override void setAuth(PeAuthority authority)
    {
      // The previous authority is deleted and the caller's object is stored as given.
      if (mAuthority != null)
        mAuthority.Delete();     

      mAuthority = authority;
    }

    #endregion /* public pure-virtual methods */

    #region public gets and sets

    public PeGCSExtent getGCSExtent()
    {
      return mExtent;
    }

    public double getAccuracy()
    {
      return mAccuracy;
    }

    public int getAreacode()
    {
      return mAreacode;
    }

    #endregion /* public gets and sets */

    #region internal methods

    /// <summary>
    /// Reads a metadata node whose keyword is at index start and returns the index of the first
    /// token at the same or a shallower level, which is one past this node.
    /// </summary>
    internal int parse(PeTokenList tl, int start)
    {
      PeAuthority pea = null;
      PeGCSExtent extent = new PeGCSExtent();
      String tmps = null;
      // Default kept when no accuracy token follows the factor.
      double accuracy = 999.0;
      int areacode = 0;

      int level, end, last, length;

      if (start >= tl.getSize())
        throw new PeProjectionException("PeMetadata.parse()", 462, PeConvert.itoa(start));

      level = tl.getLevel(start);

      int i = start + 1;
      for (; i < tl.getSize(); i++)
      {
        if (tl.getLevel(i) <= level)
          break;
      }
      end = i;

      length = end - start;
      // A span of fewer than 10 tokens, keyword included, is rejected.
      if (length < 10)
        throw new PeProjectionException("PeMetadata.parse()", 459);

      if (!PeString.equals(tl.getString(start), "metadata"))
        throw new PeProjectionException("PeMetadata.parse()", 466, "metadata");
      start++;

      // The name must sit exactly one level below the keyword.
      if (tl.getLevel(start) > level + 1)
        throw new PeProjectionException("PeMetadata.parse()", 465);

      tmps = tl.getString(start);
      start++;

      // Each extent value must be at least one level deeper than the keyword.
      if (tl.getLevel(start) < level + 1)
        throw new PeProjectionException("PeMetadata.parse()", 460);

      extent.setLLon(PeConvert.atod(tl.getString(start)));
      start++;

      if (tl.getLevel(start) < level + 1)
        throw new PeProjectionException("PeMetadata.parse()", 460);

      extent.setSLat(PeConvert.atod(tl.getString(start)));
      start++;

      if (tl.getLevel(start) < level + 1)
        throw new PeProjectionException("PeMetadata.parse()", 460);

      extent.setRLon(PeConvert.atod(tl.getString(start)));
      start++;

      if (tl.getLevel(start) < level + 1)
        throw new PeProjectionException("PeMetadata.parse()", 460);

      extent.setNLat(PeConvert.atod(tl.getString(start)));
      start++;

      if (tl.getLevel(start) < level + 1)
        throw new PeProjectionException("PeMetadata.parse()", 460);

      extent.setPrimem(PeConvert.atod(tl.getString(start)));
      start++;

      if (tl.getLevel(start) < level + 1)
        throw new PeProjectionException("PeMetadata.parse()", 460);

      // The factor goes through validateAngunit before it is stored.
      extent.setFactor(PeUnitValidate.validateAngunit(PeConvert.atod(tl.getString(start)), null));

      // Accuracy, and then the area code, are read only while tokens remain inside the span.
      if ((start + 1 < end) && (tl.getLevel(start) == level + 1))
      {
        start++;
        accuracy = PeConvert.atod(tl.getString(start));
      }

      if ((start + 1 < end) && (tl.getLevel(start) == level + 1))
      {
        start++;
        areacode = PeConvert.atoi(tl.getString(start));
      }

      start++;
      // The remaining children are scanned. One authority is parsed, and a second one throws. Any
      // other child is skipped along with its subtree: a level-2 token with level-3 children jumps
      // to the next token at level 2 or shallower.
      for (i = start; i < end; i = last)
      {
        if (tl.getLevel(i) < level + 1)
        {
          throw new PeProjectionException("PeMetadata.parse()", 460);
        }
        else if (PeString.equals(tl.getString(i), "authority"))
        {
          if (pea != null)
            throw new PeProjectionException("PeMetadata.parse()", 403);

          pea = new PeAuthority();

          last = pea.parse(tl, i);
        }
        else
        {
          int j = i + 1;
          for (; j < end; j++)
          {
            if (tl.getLevel(j) <= tl.getLevel(i))
              break;
          }

          last = j;
        }
      }

      // Fields are written only after the whole node parses, so a throw leaves the object's
      // previous state in place.
      mHdr.setName(tmps);
      mHdr.setStatus(2);
      mAuthority = pea;

      mExtent = extent;
      mAccuracy = accuracy;
      mAreacode = areacode;

      // Callers resume scanning the token list from this index.
      return end;
    }

    #endregion /* internal methods */
  }
  #endregion
}
