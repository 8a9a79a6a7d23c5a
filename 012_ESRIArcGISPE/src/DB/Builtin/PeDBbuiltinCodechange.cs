/*
 * Maps an object type to its built-in table of code-change pairs, each an int pair of old code
 * then new code, and answers count, positional and keyed queries against it. Search by old code
 * uses a binary search on the first element, so each table must be sorted ascending by old code.
 * Search by new code scans linearly and takes the first match. Unknown types, or types whose table
 * is null, count as empty.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Builtin
{
  /**
   * hide 
   */
  	internal class PeDBbuiltinCodechange
  {
    /// <summary>
    /// Orders rows by old code only, matching the sort that the binary search in search relies on.
    /// </summary>
    private class CodeCompareChg : System.Collections.Generic.IComparer<int[]>
    {
      public int Compare(int[] p1, int[] p2)
      {
        return p1[0] - p2[0];
      }
    }

    /// <summary>
    /// Types with no case here return null, which makes count return 0 and both index and search
    /// return null.
    /// </summary>
    private static int[][] getList(int type)
    {
      switch (type)
      {
        case PeDefs.PE_TYPE_GEOGCS:
          return PeDBbuiltinGeogcsChg.getList();
        case PeDefs.PE_TYPE_PROJCS:
          return PeDBbuiltinProjcsChg.getList();
        case PeDefs.PE_TYPE_VERTCS:
          return PeDBbuiltinVertcsChg.getList();
        case PeDefs.PE_TYPE_GEOXYZCS:
          return PeDBbuiltinGeoxyzcsChg.getList();
        case PeDefs.PE_TYPE_HVCOORDSYS:
          return PeDBbuiltinHVCoordsysChg.getList();
        case PeDefs.PE_TYPE_DATUM:
          return PeDBbuiltinDatumChg.getList();
        case PeDefs.PE_TYPE_VDATUM:
          return PeDBbuiltinVDatumChg.getList();
        case PeDefs.PE_TYPE_GEOGTRAN:
          return PeDBbuiltinGeogtranChg.getList();
        case PeDefs.PE_TYPE_VERTTRAN:
          return PeDBbuiltinVerttranChg.getList();
        case PeDefs.PE_TYPE_ANGUNIT:
          return PeDBbuiltinAngunitChg.getList();
        case PeDefs.PE_TYPE_LINUNIT:
          return PeDBbuiltinLinunitChg.getList();
        case PeDefs.PE_TYPE_AREAUNIT:
          return PeDBbuiltinAreaunitChg.getList();
        case PeDefs.PE_TYPE_PRIMEM:
          return PeDBbuiltinPrimemChg.getList();
        case PeDefs.PE_TYPE_SPHEROID:
          return PeDBbuiltinSpheroidChg.getList();
        default:
          return null;
      }
    }

    internal static int count(int type)
    {
      int[][] list = getList(type);
      if (list != null)
        return list.Length;

      return 0;
    }

    internal static PeFactoryObjCodechange index(int type, int n)
    {
      if (n < 0)
        return null;

      int[][] list = getList(type);
      if (list == null)
        return null;

      // An n at or past the end returns null rather than throwing.
      if (n < list.Length)
        return new PeFactoryObjCodechange(type, list[n][0], list[n][1]);

      return null;
    }

    internal static PeFactoryObjCodechange search(int type, int code, int keytype)
    {
      PeFactoryObjCodechange codechange = null;

      // Zero and negative codes are rejected before any table is touched.
      if (code <= 0)
        return null;

      int[][] list = getList(type);
      if (list == null || list.Length == 0)
        return null;

      if (keytype == PeDatabase.DB_KEY_CODE_OLD)
      {
        // The second element is a placeholder because the comparer reads only the first.
        int[] key = new int[] { code, 0 };
        // If the same old code appears more than once, BinarySearch may return any of the matching
        // rows.
        int index = System.Array.BinarySearch(list, 0, list.Length, key, new CodeCompareChg());
        if (index >= 0)
          codechange = new PeFactoryObjCodechange(type, list[index][0], list[index][1]);
      }
      else if (keytype == PeDatabase.DB_KEY_CODE_NEW)
        for (int i = 0; i < list.Length; i++)
        {
          // New codes are not the sort key, so this scans from the start and the earliest row
          // wins; other key types fall through and return null.
          if (list[i][1] == code)
          {
            codechange = new PeFactoryObjCodechange(type, list[i][0], list[i][1]);
            break;
          }
        }

      return codechange;
    }
	}
}
