/*
 * Builds a horizontal or vertical datum from text by handing it to PeVDatum or PeDatum. isEqual
 * compares two datums only when both are the same one of those two kinds, so mixed kinds or a null
 * argument give false.
 */
using System;

namespace ESRI.ArcGIS.PE
{

public abstract class PeHVDatum : PeObject
{

  public static PeHVDatum fromString(String str)
  {
    PeHVDatum _hvdatum = null;
    try
    {
      if (str!=null)
      {
        if (PeString.equalsLen2(str,"vdatum")) 
          _hvdatum = PeVDatum.fromString(str);
        else if (PeString.equalsLen2(str,"datum"))    
          _hvdatum = PeDatum.fromString(str);
        else                throw new PeProjectionException("PeHVDatum.fromString()", 426);
      }
      else                    throw new PeProjectionException("PeHVDatum.fromString()", 456);
    }
    catch  (PeProjectionException) { _hvdatum = null;}
    // A PeProjectionException from a null or unmatched string, or from the chosen parser, ends as
    // a null result.
    return _hvdatum;
  }

  public bool isEqual(PeHVDatum hvdatum)
  {
    if (this is PeDatum && hvdatum is PeDatum) 
      return ((PeDatum)this).isEqual((PeDatum)hvdatum);
    else if (this is PeVDatum && hvdatum is PeVDatum) 
      return ((PeVDatum)this).isEqual((PeVDatum)hvdatum);
    return false;
  }

}

}
