/*
 * Vertical transformation method: a named object whose forward, inverse and constants delegates do
 * the actual work. Built by name, it takes its details from the PeVTMethList entry for that name;
 * the internal constructor takes the delegates directly instead. Parsing a VTMETHOD chunk keeps
 * only the name and an optional authority, and then PeVTMethList.fillVTMethod is called on the
 * result. The getters prefer delegates stored on the object and otherwise look them up in
 * PeVTMethList on each call.
 */
namespace ESRI.ArcGIS.PE
{
using System;




public class PeVTMethod : PeObject
//########################################################################
{
private PeAuthority mAuthority;
/// <summary>
/// These may be null, in which case getForward, getInverse and getVTConstFunc ask PeVTMethList
/// instead.
/// </summary>
private PeVTMethodFunction mForward;
private PeVTMethodFunction mInverse;
private PeVTConstFunction  mVTconstfunc;



private void init()
{
  mHdr = new PeHeader((int)PeDefs.PE_TYPE_VTMETHOD);

  mAuthority     = null;
  mForward       = null;
  mInverse       = null;
  mVTconstfunc      = null;
}

//constructors...
internal PeVTMethod()
{
  init();
}


public PeVTMethod(string name)
{
  // An unknown name throws before init runs, so a failed construction creates no header.
  PeVTMethListEntry entry = PeVTMethList.getEntry(name);

  if (entry == null)
  {
        throw new PeProjectionException("PeVTMethod()",
                                PeExceptionDefs.PE_ERR_NEW_INVALID_VTMETHOD_NAME);
  }

  init();
  mHdr.setName(PeSynonym.lookup(name, PeVTMethodSyns.getList()));
  mHdr.setStatus(1);



  PeVTMethList.fillVTMethod(this);
}


internal PeVTMethod(
                    string               name,
                  PeVTMethodFunction forward,
                  PeVTMethodFunction inverse,
                  PeVTConstFunction  vtConstfunc)
{
  // The constants function may be null, but forward and inverse may not, and names of 80 or more
  // characters are refused.
  if (name != null  &&  name.Length >= 80)
  {
        throw new PeProjectionException("PeVTMethod()",
                                       PeExceptionDefs.PE_ERR_NEW_INVALID_NUM_VALUES);
  }

  if (forward == null  ||  inverse == null)
  {
        throw new PeProjectionException("PeVTMethod()",
                                       PeExceptionDefs.PE_ERR_NEW_NULL_VTMETHOD);
  }

  init();
  mHdr.setName(PeSynonym.lookup(name, PeVTMethodSyns.getList()));
  mHdr.setStatus(1);

  mForward    = forward;
  mInverse    = inverse;
  mVTconstfunc   = vtConstfunc;
}


//from code... public implementation of the internal constructor
public static PeVTMethod fromArgs(string  name)
{
  PeVTMethod vtMethod = null;

  try
  {
    vtMethod = new PeVTMethod(name);
  }
  catch (PeProjectionException)
  {
    vtMethod = null;
  }

  return vtMethod;
}


//fromString() --
public static PeVTMethod fromString(string  str)
{
  PeVTMethod method = null;

  try
    {
    if (str == null)
    throw new PeProjectionException("PeVTMethod.fromString()",
                                   PeExceptionDefs.PE_ERR_WKT_NULL_STRING);

    PeTokenList tl = new PeTokenList();
    if (tl.parse(str, "vtmethod") == 0)
    {
      method = new PeVTMethod();
      method.parse(tl, 0);
      tl.Delete();
    }
    }
    catch (PeProjectionException)
    {
    method = null;
    }

  return method;
}


//clone() --
public override PeObject clone()
{

  PeVTMethod vtMethod = new PeVTMethod();

  // The copy shares the delegates, while header and authority are cloned.
  vtMethod.mForward    = mForward;
  vtMethod.mInverse    = mInverse;
  vtMethod.mVTconstfunc   = mVTconstfunc;

  vtMethod.mHdr        = mHdr.clone();

  vtMethod.mAuthority  = (mAuthority != null) ? (PeAuthority)mAuthority.clone() : null;

  return vtMethod;
}


//Delete() --
public override void Delete()
{
  mHdr.Delete();
  mHdr = null;

  if (mAuthority != null) mAuthority.Delete();
  mAuthority     = null;

  mForward       = null;
  mInverse       = null;
  mVTconstfunc      = null;
}


//isEqual() --
public override bool isEqual(PeObject peobj)
{
      if (peobj == null || !(peobj is PeVTMethod))
      {
          return false;
      }

  return isEqual((PeVTMethod)peobj);
}

//isEqual() --
public bool isEqual(PeVTMethod vtmethod)
{
  if (vtmethod == null) return false;

  // Only names decide equality; delegates and authority are ignored.
  if (!(PeString.equals(getName(), vtmethod.getName()))) return false;

  return true;
}


//ToString() --
public override string toString()
{
  return toString(0);
}

public override string toString(int mode)
{

  // As in PeSpheroid, PE_STR_AUTH_ALL passes the whole mode on to the authority. PE_STR_AUTH_TOP
  // alone writes this object's authority with both flags cleared. The output is the upper-case
  // keyword, the quoted name and the optional authority inside brackets.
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

    String temp;
    temp = "vtmethod".ToUpper() + "[\"" + getName() + "\"";

    if (mAuthority != null)
      {
        temp =  temp + "," + mAuthority.toString(tmask);
      }

      temp += "]";

    return temp;
}


public override PeAuthority getAuth()
{
  // Built from a positive header code on first need and cached in the field; a failed build
  // returns null.
  if (mAuthority != null) return mAuthority;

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
  // Deletes the old authority; the new one is stored as given, and Delete will delete it later.
  if (mAuthority != null) mAuthority.Delete();

  mAuthority = authority;
}


public int getDefaults(PeParameter[] parms)
{
  PeVTDefaultsFunction peVTDefaultsFunc;

  // The array must have exactly 16 slots, or -1 is returned. All slots are cleared before the
  // defaults function runs, so with no such function the result is 0 and every slot is null.
  if (parms == null || parms.Length != 16) return -1;


   for (int i=0; i< 16; i++)
  {
      parms[i] = null;
  }

  peVTDefaultsFunc = PeVTMethList.getDefaultsFunc(this);
  if (peVTDefaultsFunc == null) return 0;

  return peVTDefaultsFunc(parms);
}


//internal functions --
//############################

//pe_vtMethod_getForward() --
internal PeVTMethodFunction getForward()
{
  // A delegate stored on the object wins; otherwise the list lookup is repeated on every call.
  if (mForward != null) return mForward;

  return PeVTMethList.getForward(this);
}

//pe_vtMethod_getInverse() --
internal PeVTMethodFunction getInverse()
{
  if (mInverse != null) return mInverse;

  return PeVTMethList.getInverse(this);
}

internal PeVTConstFunction getVTConstFunc()
{
  if (mVTconstfunc != null) return mVTconstfunc;

  return PeVTMethList.getVTconstfunc(this);
}


//internal functions --
//############################
internal int parse(
    PeTokenList tl,
    int         start)
{
  PeAuthority authority   = null;
  string       name         = null;

  if (start >= tl.getSize())
        throw new PeProjectionException("PeVTMethod.parse()",
                                       PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_TOKEN_INDEX, PeConvert.itoa(start));


  int level, nend, end;
  int chunk_size;
  int count       = 0;

  level = tl.getLevel(start);

  for (nend = start+1;  nend < tl.getSize();  nend++)
  {
    if (tl.getLevel(nend) <= level){ break; }
  }

  end = nend;
  chunk_size = end - start;

  // Only keyword and name are required, so the smallest valid chunk is 2 tokens.
  if (chunk_size < 2 ){
    throw new PeProjectionException("PeVTMethod.parse()",
                                   PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_OBJECT_NAME);
  }

  if (!PeString.equals(tl.getString(start), "vtmethod")){
    throw new PeProjectionException("PeVTMethod.parse()",
                                   PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX, "vtmethod");
  }

  start++;  //skip the keyword...

  if (tl.getLevel(start) > level+1){
    throw new PeProjectionException("PeVTMethod.parse()",
                                    PeExceptionDefs.PE_ERR_WKT_SYNTAX_INVALID_SYNTAX);
  }

  name = tl.getString(start);
  start++;


  // Remaining children are walked as in the spheroid parser: one authority is parsed, a duplicate
  // throws, and anything else is skipped to the next token at its level or shallower.
  for (nend = start;  nend < end;  nend = count){
    if (tl.getLevel(nend) < level+1){
      throw new PeProjectionException("PeVTMethod.parse()",
                                     PeExceptionDefs.PE_ERR_WKT_SYNTAX_INSUFFICIENT_TOKENS);
    }

    if (PeString.equals(tl.getString(nend), "authority")){
      if (authority != null){
        throw new PeProjectionException("PeVTMethod.parse()",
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

  mHdr.setName(PeSynonym.lookup(name, PeVTMethodSyns.getList()));
  // Status 2 marks a parsed object, as opposed to 1 for one built from arguments.
  mHdr.setStatus(2);

  mAuthority     = authority;
  // Called only after the name from the text has been set in the header.
  PeVTMethList.fillVTMethod(this);

  return end;
}



}

//########################################################################

}
