/*
 * Base type for built-in records. It dispatches an object type to its data table and supports
 * counting, positional access and lookup. Lookup by code is a binary search, so each table must be
 * sorted ascending by mCode. Lookup by name is a linear scan using PeString.equals. The keyed
 * search unwraps a database key according to its key type and converts the found record with
 * toObj.
 */
using System;
using ESRI.ArcGIS.PE;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
  /**
	* @hide
	*/
  internal class PeDBbuiltinObject
  {
    /// <summary>
    /// Sort and search key for the binary search, so table order depends on it.
    /// </summary>
    internal int mCode;
    internal string mName;

    internal PeDBbuiltinObject()
    {
    }

    /// <summary>
    /// Used only to build a probe record for the binary search by code.
    /// </summary>
    private PeDBbuiltinObject(int code)
    {
      mCode = code;
    }

    /// <summary>
    /// The base version yields no object; record types such as the geographic one override it.
    /// </summary>
    internal virtual PeFactoryObj toObj()
    {
      return null;
    }

    internal static PeDBbuiltinObject[] getList(int type)
    {
      switch (type)
      {
        case PeDefs.PE_TYPE_GEOGCS:
          return PeDBbuiltinGeogcsDat.getList();
        case PeDefs.PE_TYPE_PROJCS:
          return PeDBbuiltinProjcsDat.getList();
        case PeDefs.PE_TYPE_VERTCS:
          return PeDBbuiltinVertcsDat.getList();
        case PeDefs.PE_TYPE_GEOXYZCS:
          return PeDBbuiltinGeoxyzcsDat.getList();
        case PeDefs.PE_TYPE_HVCOORDSYS:
          return PeDBbuiltinHVCoordsysDat.getList();
        case PeDefs.PE_TYPE_DATUM:
          return PeDBbuiltinDatumDat.getList();
        case PeDefs.PE_TYPE_VDATUM:
          return PeDBbuiltinVDatumDat.getList();
        case PeDefs.PE_TYPE_GEOGTRAN:
          return PeDBbuiltinGeogtranDat.getList();
        case PeDefs.PE_TYPE_VERTTRAN:
          return PeDBbuiltinVerttranDat.getList();
        case PeDefs.PE_TYPE_ANGUNIT:
          return PeDBbuiltinAngunitDat.getList();
        case PeDefs.PE_TYPE_LINUNIT:
          return PeDBbuiltinLinunitDat.getList();
        case PeDefs.PE_TYPE_AREAUNIT:
          return PeDBbuiltinAreaunitDat.getList();
        case PeDefs.PE_TYPE_PRIMEM:
          return PeDBbuiltinPrimemDat.getList();
        case PeDefs.PE_TYPE_SPHEROID:
          return PeDBbuiltinSpheroidDat.getList();
        default:
          return null;
      }
    }

    internal static int count(int type)
    {
      PeDBbuiltinObject[] list = getList(type);
      if (list != null)
        return list.Length;

      return 0;
    }

    internal static PeDBbuiltinObject index(int type, int n)
    {
      if (n < 0)
        return null;

      PeDBbuiltinObject[] list = getList(type);
      // Unlike the code-change index, this also returns null early for an empty table, with the
      // same result as the bounds check.
      if (list == null || list.Length == 0)
        return null;

      if (n < list.Length)
        return list[n];

      return null;
    }

    private static PeDBbuiltinObject search(int type, int code)
    {
      PeDBbuiltinObject[] list = getList(type);
      if (list == null || list.Length == 0)
        return null;

      PeDBbuiltinObject key = new PeDBbuiltinObject(code);

      // Returns the matching record when the code is present and null when the index is negative,
      // meaning not found.
      int index = Array.BinarySearch(list, 0, list.Length, key, new CodeCompareDat());
      if (index >= 0)
        return list[index];

      return null;
    }

    private static PeDBbuiltinObject search(int type, string name)
    {
      PeDBbuiltinObject[] list = getList(type);
      if (list == null || list.Length == 0)
        return null;

      // The first record whose name matches is returned, so any later duplicate names are never
      // reached.
      for (int i = 0; i < list.Length; i++)
        if (PeString.equals(list[i].mName, name))
          return list[i];

      return null;
    }

    private class CodeCompareDat : System.Collections.Generic.IComparer<PeDBbuiltinObject>
    {
      public int Compare(PeDBbuiltinObject p1, PeDBbuiltinObject p2)
      {
        // Orders by mCode difference, giving the ascending code order that the binary search
        // requires.
        return (int)p1.mCode - (int)p2.mCode;
      }
    }

    internal static PeFactoryObj search(int objtype, PeDatabaseKey key, int keytype)
    {
      if (keytype == PeDatabase.DB_KEY_CODE)
      {
        // keytype must agree with the key's runtime type, otherwise this cast throws
        // InvalidCastException.
        PeDatabaseKeyCode kcode = (PeDatabaseKeyCode)key;
        PeDBbuiltinObject found = search(objtype, kcode.code);
        if (found != null)
          return found.toObj();
      }
      else if (keytype == PeDatabase.DB_KEY_NAME)
      {
        PeDatabaseKeyName kname = (PeDatabaseKeyName)key;
        PeDBbuiltinObject found = search(objtype, kname.name);
        if (found != null)
          return found.toObj();
      }

      // Key types other than code and name, and keys that match nothing, both end here with null.
      return null;
    }
  }
}
