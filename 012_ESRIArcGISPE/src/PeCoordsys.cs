/*
 * Parses a coordinate-system string into a projected or geographic object, picking the parser by
 * PeString.equalsLen2 tests against "projcs" and "geogcs". It also compares two coordinate
 * systems, using the type-specific isEqual only when both are the same concrete kind.
 */
namespace ESRI.ArcGIS.PE
{
	public abstract class PeCoordsys : PeObject
	{
		abstract public PeMetadata getMetadata();
		abstract public void setMetadata(PeMetadata metadata);
		static public PeCoordsys fromString(string str)
		{
#pragma warning disable 168
			PeCoordsys cs = null;
			try
			{
				if(str != null)
				{
					if(PeString.equalsLen2(str, "projcs"))
					{
						cs = PeProjcs.fromString(str);
					}
					else if(PeString.equalsLen2(str, "geogcs"))
					{
						cs = PeGeogcs.fromString(str);
					}
					else
					{
						throw new PeProjectionException("PeCoordsys.fromString()", 426);
					}
				}
				else
				{
					throw new PeProjectionException("PeCoordsys.fromString()", 456);
				}
			}
			catch(PeProjectionException)
			{
				// A null string, an unrecognised keyword, or a PeProjectionException thrown by
				// either parser all end here, so the caller gets null instead of an exception.
				cs = null;
			}
			return cs;
		}
		public bool isEqual(PeCoordsys coordsys)
		{
			if(this is PeProjcs && coordsys is PeProjcs)
			{
				return ((PeProjcs)this).isEqual((PeProjcs)coordsys);
			}
			if(this is PeGeogcs && coordsys is PeGeogcs)
			{
				return ((PeGeogcs)this).isEqual((PeGeogcs)coordsys);
			}
			// Mixed kinds, a null argument or any other subclass compare unequal.
			return false;
		}

#pragma warning restore 168
	}
}
