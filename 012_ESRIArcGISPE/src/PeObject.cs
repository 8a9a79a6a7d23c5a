/*
 * Base type for the projection engine objects. Each subclass keeps its name, type, id, status and
 * code in the shared PeHeader held in mHdr, and the get/set members here forward to it. Subclasses
 * supply copying, deletion, equality, authority handling and text output. The two static factories
 * turn a text string into the matching subclass by calling that subclass's own fromString.
 * fromString picks the subclass from the leading keyword, while fromStringByType picks it from a
 * type constant and falls back to keyword matching. Both return null for null or empty input and
 * for input that no branch accepts.
 */
namespace ESRI.ArcGIS.PE
{
public abstract class PeObject
{

/// <summary>
/// Set by each subclass's init. PeSpheroid and PeVTMethod set it to null in Delete, so calling any
/// of the header accessors below after Delete throws a NullReferenceException.
/// </summary>
protected PeHeader mHdr;


public abstract void Delete();

public abstract PeObject clone();


//get/set functions
public string getName()
{
        return mHdr.getName();
}

public int getType()
{
        return mHdr.getType();
}

public int getID()
{
        return mHdr.getID();
}

//getStatus and setStatus --
public int getStatus()
{
      return mHdr.getStatus();
}
public void setStatus(int status)
{
      mHdr.setStatus(status);
}

//get/setCode --
public virtual int getCode()
{
  // Virtual, so an override may take the code from elsewhere; the base reads it from the header.
  return mHdr.getCode();
}
/// <summary>
/// Passes code, authority name and authority version to the header together; it is virtual like
/// getCode.
/// </summary>
public virtual void setCode(int code, string authName,
                              string authVersion)
{
  mHdr.setCode(code,authName, authVersion);
}

//need for subclasses --
public abstract void setAuth(PeAuthority authority);
public abstract PeAuthority getAuth();

public abstract bool isEqual(PeObject peobj);

public abstract string toString();
/// <summary>
/// mode is a bit mask of PeDefs.PE_STR_OPTS_NONE* flags, which decide whether an authority is
/// written.
/// </summary>
public abstract string toString(int mode);

//fromString() --
public static PeObject fromString(string str)
{
  // Null and empty input return null before any keyword is tested, so callers check for null
  // rather than catching an exception.
  if (str == null || str.Length == 0) 
    return null;

  // Keywords are tried one after another with PeString.equalsLen2, and the first that matches
  // decides which subclass parses the whole string. That subclass's fromString does the real
  // parsing and validation, and the spheroid and vtmethod parsers return null instead of throwing
  // on bad text.
  if (PeString.equalsLen2(str, "geogcs"))
  {
    return PeGeogcs.fromString(str);
  }
  else if (PeString.equalsLen2(str, "projcs"))
    {
       return PeProjcs.fromString(str);
    }
    else if (PeString.equalsLen2(str, "vertcs"))
    {
       return PeVertcs.fromString(str);
    }
    else if (PeString.equalsLen2(str, "geoxyzcs"))
    {
       return PeGeoxyzcs.fromString(str);
    }
    else if (PeString.equalsLen2(str, "hvcoordsys"))
    {
       return PeHVCoordsys.fromString(str);
    }
    else if (PeString.equalsLen2(str, "datum"))
    {
       return PeDatum.fromString(str);
    }
    else if (PeString.equalsLen2(str, "vdatum"))
    {
       return PeVDatum.fromString(str);
    }
    else if (PeString.equalsLen2(str, "geogtran"))
    {
       return PeGeogtran.fromString(str);
    }
    else if (PeString.equalsLen2(str, "verttran"))
    {
       return PeVerttran.fromString(str);
    }
    else if (PeString.equalsLen2(str, "angunit"))
    {
       return PeAngunit.fromString(str);
    }
    else if (PeString.equalsLen2(str, "linunit"))
    {
       return PeLinunit.fromString(str);
    }
    else if (PeString.equalsLen2(str, "unit"))
    {
       return PeUnit.fromString(str);
    }
    else if (PeString.equalsLen2(str, "areaunit"))
    {
       return PeAreaunit.fromString(str);
    }
    else if (PeString.equalsLen2(str, "primem"))
    {
       return PePrimem.fromString(str);
    }
    else if (PeString.equalsLen2(str, "spheroid"))
    {
       return PeSpheroid.fromString(str);
    }
    else if (PeString.equalsLen2(str, "method"))
    {
       return PeMethod.fromString(str);
    }
    else if (PeString.equalsLen2(str, "htmethod"))
    {
       return PeHTMethod.fromString(str);
    }
    else if (PeString.equalsLen2(str, "vtmethod"))
    {
       return PeVTMethod.fromString(str);
    }
    else if (PeString.equalsLen2(str, "projection"))
    {
       return PeProjection.fromString(str);
    }
    else if (PeString.equalsLen2(str, "parameter"))
    {
       return PeParameter.fromString(str);
    }
    else if (PeString.equalsLen2(str, "array"))
    {
       return PeArray.fromString(str);
    }
    else if (PeString.equalsLen2(str, "adjhcs"))
    {
       return PeAdjhcs.fromString(str);
    }
    else if (PeString.equalsLen2(str, "authority"))
    {
       return PeAuthority.fromString(str);
    }
    else if (PeString.equalsLen2(str, "metadata"))
    {
       return PeMetadata.fromString(str);
    }
    else
    {
       // Text whose keyword matches none of the listed types yields null.
       return null;
    }
}


//fromStringByType() --
public static PeObject fromStringByType(int type, string str) 
{
  if (str == null || str.Length == 0) 
    return null;

  // A known type constant goes straight to that subclass's parser without checking the keyword, so
  // it is left to that parser to reject a string whose keyword disagrees with the type.
  switch (type)
  {
      //PE_PRJ_GEOGCS --
      case (int)PeDefs.PE_TYPE_GEOGCS:
      return PeGeogcs.fromString(str);

      //PE_PRJ_PROJCS --
      case (int)PeDefs.PE_TYPE_PROJCS:
      return PeProjcs.fromString(str);

      //PE_PRJ_VERTCS --
      case (int)PeDefs.PE_TYPE_VERTCS:
      return PeVertcs.fromString(str);

      //PE_PRJ_GEOXYZCS --
      case (int)PeDefs.PE_TYPE_GEOXYZCS:
      return PeGeoxyzcs.fromString(str);

      //PE_PRJ_ADJCS --
      case (int)PeDefs.PE_TYPE_HVCOORDSYS:
      return PeHVCoordsys.fromString(str);

      //PE_PRJ_DATUM --
      case (int)PeDefs.PE_TYPE_DATUM:
      return PeDatum.fromString(str);

      //PE_PRJ_VDATUM --
      case (int)PeDefs.PE_TYPE_VDATUM:
      return PeVDatum.fromString(str);

      //PE_PRJ_GEOGTRAN --
      case (int)PeDefs.PE_TYPE_GEOGTRAN:
      return PeGeogtran.fromString(str);

      //PE_PRJ_VERTTRAN --
      case (int)PeDefs.PE_TYPE_VERTTRAN:
      return PeVerttran.fromString(str);

      //PE_PRJ_UNIT --
      case (int)PeDefs.PE_TYPE_UNIT:
      return PeUnit.fromString(str);

      //PE_PRJ_ANGUNIT --
      case (int)PeDefs.PE_TYPE_ANGUNIT:
      return PeAngunit.fromString(str);

      //PE_PRJ_LINUNIT --
      case (int)PeDefs.PE_TYPE_LINUNIT:
      return PeLinunit.fromString(str);

      //PE_PRJ_AREAUNIT --
      case (int)PeDefs.PE_TYPE_AREAUNIT:
      return PeAreaunit.fromString(str);

      //PE_PRJ_PRIMEM --
      case (int)PeDefs.PE_TYPE_PRIMEM:
      return PePrimem.fromString(str);

      //PE_PRJ_SPHEROID --
      case (int)PeDefs.PE_TYPE_SPHEROID:
      return PeSpheroid.fromString(str);

      //PE_PRJ_METHOD --
      case (int)PeDefs.PE_TYPE_METHOD:
      return PeMethod.fromString(str);

      //PE_PRJ_HTMETHOD --
      case (int)PeDefs.PE_TYPE_HTMETHOD:
      return PeHTMethod.fromString(str);

      //PE_PRJ_VTMETHOD --
      case (int)PeDefs.PE_TYPE_VTMETHOD:
      return PeVTMethod.fromString(str);

      //PE_PRJ_PROJECTION --
      case (int)PeDefs.PE_TYPE_PROJECTION:
      return PeProjection.fromString(str);

      //PE_PRJ_PARAMETER --
      case (int)PeDefs.PE_TYPE_PARAMETER:
      return PeParameter.fromString(str);

      //PE_PRJ_ARRAY --
      case (int)PeDefs.PE_TYPE_ARRAY:
      return PeArray.fromString(str);

      //PE_PRJ_ADJHCS --
      case (int)PeDefs.PE_TYPE_ADJHCS:
      return PeAdjhcs.fromString(str);

      //PE_PRJ_AUTHORITY --
      case (int)PeDefs.PE_TYPE_AUTHORITY:
      return PeAuthority.fromString(str);

      //PE_PRJ_METADATA --
      case (int)PeDefs.PE_TYPE_METADATA:
      return PeMetadata.fromString(str);

      //default --
      default:
      // An unrecognised type constant is not an error; the string is dispatched by its keyword
      // instead, as fromString does.
      return fromString(str);
  }
}
}

}
