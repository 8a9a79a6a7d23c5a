/*
 * Spheroid object holding a semimajor axis, a flattening and an optional authority. It is built
 * either from range-checked arguments, which gives status 1, or by parsing a SPHEROID chunk from a
 * PeTokenList, which gives status 2. Both routes pass the name through the spheroid synonym list.
 * The text form carries the inverse flattening, so parse converts it to a flattening and toString
 * writes back its reciprocal. The public factories turn every PeProjectionException into a null
 * result.
 */
namespace ESRI.ArcGIS.PE
{
using System;


public class PeSpheroid : PeObject
{
/// <summary>
/// Owned by this object: Delete and setAuth delete it, and getAuth may create it lazily from the
/// header code.
/// </summary>
private PeAuthority mAuthority;


//semimajor axis --
private double mAxis;

//flattening --
private double mFlattening;

private void init()
{
  mHdr = new PeHeader((int)PeDefs.PE_TYPE_SPHEROID);
  mAuthority  = null;
  mAxis       = 0;
  mFlattening = 0;
}

//constructors...
internal PeSpheroid()
{
  init();
}

public PeSpheroid(
                 string name,
                 double axis,
                 double flattening)
  {
  // Names of 80 characters or more are refused, as are a negative axis and a flattening outside
  // [0, 1]; a flattening of 0 means a sphere.
  if (name != null && name.Length >= 80)
  {
      throw new PeProjectionException("PeSpheroid()",
                                     PeExceptionDefs.PE_ERR_NEW_INVALID_NUM_VALUES,
                                     name);
  }

  if (axis < 0)
  {
      throw new PeProjectionException("PeSpheroid()",
                                     PeExceptionDefs.PE_ERR_NEW_INVALID_SPHEROID_AXIS,
                                     PeConvert.dtoa(axis));
  }

  if (flattening < 0 || flattening > 1)
  {
      throw new PeProjectionException("PeSpheroid()",
                                     PeExceptionDefs.PE_ERR_NEW_INVALID_SPHEROID_FLATTENING,
                                     PeConvert.dtoa(flattening));
  }

  init();
  mHdr.setName(PeSynonym.lookup(name, PeSpheroidSyns.getList()));
  mHdr.setStatus(1);
  mAuthority = null;
  mAxis      = axis;
  mFlattening  = flattening;
}


//from code... public implementation of the internal constructor
public static PeSpheroid fromArgs(
                 string name,
                 double axis,
                 double flattening)
{
  PeSpheroid spheroid = null;

  try
  {
    spheroid = new PeSpheroid(name, axis, flattening);
  }
  catch (PeProjectionException)
  {
    spheroid = null;
  }

  return spheroid;
}



//fromString() --
public static PeSpheroid fromString(string str)
{
  PeSpheroid spheroid = null;

  try
    {
    if (str == null)
    throw new PeProjectionException("PeSpheroid.fromString()",
                                   PeExceptionDefs.PE_ERR_WKT_NULL_STRING);

    PeTokenList tl = new PeTokenList();
    // A non-zero result from the tokenizer leaves spheroid null, so bad text yields null just as a
    // thrown exception does.
    if (tl.parse(str, "spheroid") == 0)
    {
      spheroid = new PeSpheroid();
      spheroid.parse(tl, 0);
      tl.Delete();
    }
    }
    catch (PeProjectionException)
    {
    spheroid = null;
    }

  return spheroid;
}


//clone() --
public override PeObject clone()
{
  PeSpheroid spheroid = new PeSpheroid();

  spheroid.mAxis      = mAxis;
  spheroid.mFlattening= mFlattening;

  spheroid.mHdr       = mHdr.clone();

  // Header and authority are cloned so the copy can be deleted on its own; axis and flattening are
  // plain values.
  spheroid.mAuthority = (mAuthority != null) ? (PeAuthority)mAuthority.clone() : null;

  return spheroid;
}


//Delete() --
public override void Delete()
{
  mHdr.Delete();
  mHdr = null;

  if (mAuthority != null) mAuthority.Delete();
  mAuthority = null;
}


//isEqual() --
public override bool isEqual(PeObject peobj)
{
      if (peobj == null || !(peobj is PeSpheroid))
      {
          return false;
      }

  return isEqual((PeSpheroid)peobj);
}

//isEqual() --
public bool isEqual(PeSpheroid spheroid)
{
  // Equality looks at name, axis and flattening only; authorities are not compared.
  if (spheroid == null) return false;

  if (!(PeString.equals(getName(), spheroid.getName()))) return false;
  if (!(PeMacros.PE_EQ(mAxis, spheroid.mAxis)))              return false;
  if (!(PeMacros.PE_EQ(mFlattening, spheroid.mFlattening)))  return false;

  return true;
}


//toString() --
public override string toString()
{
  return toString(0);
}

public override string toString(int mode)
{

  // This local hides the field, so only getAuth can change the field here. With PE_STR_AUTH_ALL
  // the whole mode is passed on to the authority. With only PE_STR_AUTH_TOP, this object writes
  // its authority but clears both flags first, so deeper authorities are not written.
  PeAuthority mAuthority = null;

  int tmask = mode;

  if((tmask & (int)PeDefs.PE_STR_AUTH_ALL) != 0)
    {
      mAuthority  = getAuth();
    }
  else if((tmask & (int)PeDefs.PE_STR_AUTH_TOP) != 0)
    {
      mAuthority  = getAuth();
      tmask      &= ~((int)PeDefs.PE_STR_AUTH_TOP | (int)PeDefs.PE_STR_AUTH_ALL);
    }

    double eccentricity;
    // The value written is 1/flattening, or 0 for a sphere; for example, a flattening of
    // 1/298.257223563 is written as 298.257223563.
    eccentricity = (mFlattening != 0) ? 1/mFlattening : 0;

    String temp = "spheroid".ToUpper() + "[\"" + getName() + "\"," + 
          PeConvert.dtoa(mAxis) + "," +
          PeConvert.dtoa(eccentricity);

    if (mAuthority != null)
      {
        temp += "," + mAuthority.toString(tmask);
      }

      temp += "]";

    return temp;
}


public override PeAuthority getAuth()
{
  if (mAuthority != null) return mAuthority;


  //also check if we can get code...
  if (mHdr.getCode() > 0)
  {

    // With no stored authority but a positive header code, an authority is built from the header
    // and cached in the field, so later calls and toString reuse it. A failed build returns null.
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
  // The old authority is deleted and the given one is stored as is, so this object's Delete will
  // later delete it.
  if (mAuthority != null) mAuthority.Delete();

  mAuthority = authority;
}


//get methods --
public double getAxis()
{
  return mAxis;
}

public double getFlattening()
{
  return mFlattening;
}


//parse() --
internal int parse(
    PeTokenList tl,
    int         start)
{
  PeAuthority authority   = null;

  string      name        = null;

  double      axis           = 0;
  double      flattening     = 0;

  if (start >= tl.getSize())
        throw new PeProjectionException("PeSpheroid.parse()",
                                       PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX, PeConvert.itoa(start));


  int level, nend, end;
  int chunk_size;
  int count       = 0;

  // end is the first token after start whose level is not deeper than the keyword's. Tokens start
  // through end−1 form this object's chunk, and end is returned so the caller can continue from
  // there.
  level = tl.getLevel(start);

  for (nend = start+1;  nend < tl.getSize();  nend++)
  {
    if (tl.getLevel(nend) <= level){ break; }
  }

  end = nend;
  chunk_size = end - start;

  // At least four tokens are required: keyword, name, axis and inverse flattening.
  if (chunk_size < 2+1+1 ){
    throw new PeProjectionException("PeSpheroid.parse()",
                                   PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME);
  }

  if (!PeString.equals(tl.getString(start), "spheroid")){
    throw new PeProjectionException("PeSpheroid.parse()",
                                   PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX, "spheroid");
  }

  start++;  //skip the keyword...

  if (tl.getLevel(start) > level+1){
    throw new PeProjectionException("PeSpheroid.parse()",
                                    PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX);
  }

  name = tl.getString(start);
  start++;

  axis = PeConvert.atod(tl.getString(start));
  if (axis < 0) {
     throw new PeProjectionException("PeSpheroid()",
                                     PeExceptionDefs.PE_ERR_NEW_INVALID_SPHEROID_AXIS,
                                     PeConvert.dtoa(axis));
  }

  start++;

  flattening = PeConvert.atod(tl.getString(start));
  // The text holds the inverse flattening, which must be 0 (a sphere) or at least 1; for example,
  // 298.257223563 becomes a flattening of about 0.00335.
  if (flattening != 0 && flattening < 1) {
      throw new PeProjectionException("PeSpheroid()",
                                      PeExceptionDefs.PE_ERR_NEW_INVALID_SPHEROID_FLATTENING,
                                     PeConvert.dtoa(flattening));
  }

  if (!PeMacros.PE_ZERO(flattening)) {
    flattening = 1/flattening;
  }

  start++;

  // Trailing children are scanned in turn. One authority is parsed and its returned index
  // continues the scan, and a second authority throws. Any other child is skipped by moving to the
  // next token at its own level or shallower.
  for (nend = start;  nend < end;  nend = count){
    if (tl.getLevel(nend) < level+1){
      throw new PeProjectionException("PeSpheroid()",
                                     PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
    }

    if (PeString.equals(tl.getString(nend), "authority")){
      if (authority != null){
        throw new PeProjectionException("PeSpheroid()",
                                       PeExceptionDefs.PE_ERR_WKT_DUPLICATE_AUTHORITY);
      }
      authority = new PeAuthority();
      count = authority.parse(tl, nend);
    }
    else{
      for (count = nend+1;  count < end;  count++){
        if (tl.getLevel(count) <= tl.getLevel(nend)){ break; }
      }
    }
  }

  // Fields are set only after the whole chunk has parsed, so a throw leaves this object as init
  // left it.
  mHdr.setName(PeSynonym.lookup(name, PeSpheroidSyns.getList()));
  mHdr.setStatus(2);
  mAuthority     = authority;
  mAxis          = axis;
  mFlattening    = flattening;

  return end;
}


}

//########################################################################

}
