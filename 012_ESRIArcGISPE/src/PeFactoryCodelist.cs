/*
 * Builds sorted arrays of the codes available for an object type. Most types are found by probing
 * every code in each of the type's code ranges. Coordinate systems and transformations can instead
 * be filtered by a geographic extent, using metadata records. Method, projection and parameter
 * types are read from in-memory lists. Each path reports the array length through the optional
 * num, and the range-based paths call PeDatabase.init(null, 0) before any lookup.
 */
using System;

namespace ESRI.ArcGIS.PE
{
  public class PeFactoryCodelist
  {
    public const int PE_EXTENT_OPTS_NONE = 0;
    /// <summary>
    /// Bit flag in options; when set, extents that only partly intersect are kept as well as fully
    /// contained ones.
    /// </summary>
    public const int PE_EXTENT_OPTS_PARTIAL = 0x0002;

    /// <summary>
    /// Each candidate code's metadata extent is tested against ext, and options decides whether
    /// partial overlaps count.
    /// </summary>
    public static int[] getList(int type, PeGCSExtent ext, int options, PeInteger num)
    {
      int[] list = null;

      // Only these seven types have metadata extents to filter on; any other type returns null and
      // sets num to 0.
      switch (type)
      {
        case PeDefs.PE_TYPE_GEOGCS:
        case PeDefs.PE_TYPE_PROJCS:
        case PeDefs.PE_TYPE_GEOXYZCS:
        case PeDefs.PE_TYPE_VERTCS:
        case PeDefs.PE_TYPE_HVCOORDSYS:
        case PeDefs.PE_TYPE_GEOGTRAN:
        case PeDefs.PE_TYPE_VERTTRAN:
          break;
        default:
          if (num != null)
            num.val = 0;
          return null;
      }

      PeDatabase.init(null, 0);

      // With no range table for the type, list stays null and num is set to 0.
      PeFactoryCodeRangeTable ranges = PeFactoryCodeRanges.getTable(type);
      if (ranges != null)
      {
        System.Collections.Generic.List<int> codelist = new System.Collections.Generic.List<int>();

        // One key object is reused, and only its code field changes between probes.
        PeDatabaseKeyTypeCode key = new PeDatabaseKeyTypeCode(type, 0);
        for (int i = 0; i < ranges.getSize(); i++)
        {
          PeFactoryCodeRangeEntry entry = ranges.getEntry(i);
          // Bounds are inclusive and every code is probed, so cost grows with range width rather
          // than with the number of real objects; a range of 4000 to 4999 makes 1000 lookups.
          for (int j = entry.getMinCode(); j <= entry.getMaxCode(); j++)
          {
            key.code = j;
            PeFactoryObj obj = PeFactoryFind.find(0, PeDefs.PE_TYPE_METADATA, key, 3);
            // A record is used only if one or more of the low four status bits are set.
            if ((obj != null) && ((obj.mHdr.getStatus() & 15) != 0))
            {
              PeFactoryObjMetadata meta = (PeFactoryObjMetadata)obj;
              // The metadata bounds and prime meridian data become a PeGCSExtent so they can be
              // intersected with ext.
              PeGCSExtent gext = new PeGCSExtent(
                                meta.mLlon, meta.mSlat,
                                meta.mRlon, meta.mNlat,
                                meta.mPrimem, meta.mFactor);

              int ret = PeGCSExtent.gcs_extent_intersect(ext, gext, null);
              switch (ret)
              {
                case PeDefs.PE_EXTENT_INTERSECT_NONE:
                case PeDefs.PE_EXTENT_INTERSECT_UNKNOWN:
                  // Here continue and break both end the current probe, because nothing follows
                  // the switch in the loop body.
                  continue;
                case PeDefs.PE_EXTENT_INTERSECT_PARTIAL2:
                case PeDefs.PE_EXTENT_INTERSECT_PARTIAL1:
                  // With options 0 a partial overlap is skipped; with options 0x0002 it is added.
                  if ((options & PE_EXTENT_OPTS_PARTIAL) == 0)
                    continue;
                  // The recorded code comes from the metadata header.
                  codelist.Add(obj.mHdr.getCode());
                  break;
                case PeDefs.PE_EXTENT_INTERSECT_FULL:
                  codelist.Add(obj.mHdr.getCode());
                  break;
                default:
                  continue;
              }
            }
          }
        }
        list = codelist.ToArray();
        // Codes are returned in ascending order regardless of range order.
        System.Array.Sort(list);
      }

      if (num != null)
        num.val = list == null ? 0 : list.Length;

      return list;
    }

    /// <summary>
    /// Method, projection and parameter types come from in-memory lists; every other type is found
    /// by probing each code in its ranges with a code key.
    /// </summary>
    public static int[] getList(int type, PeInteger num)
    {
      int[] list = null;

      switch (type)
      {
        case PeDefs.PE_TYPE_METHOD:
          return method(num);
        case PeDefs.PE_TYPE_VTMETHOD:
          return vtmethod(num);
        case PeDefs.PE_TYPE_HTMETHOD:
          return htmethod(num);
        case PeDefs.PE_TYPE_PROJECTION:
          return projection(num);
        case PeDefs.PE_TYPE_PARAMETER:
          return parameter(num);
        default:
          {
            PeDatabase.init(null, 0);
            PeFactoryCodeRangeTable ranges = PeFactoryCodeRanges.getTable(type);
            if (ranges != null)
            {
              System.Collections.Generic.List<int> codelist = new System.Collections.Generic.List<int>();

              PeDatabaseKeyCode key = new PeDatabaseKeyCode(0);
              for (int i = 0; i < ranges.getSize(); i++)
              {
                PeFactoryCodeRangeEntry entry = ranges.getEntry(i);
                for (int j = entry.getMinCode(); j <= entry.getMaxCode(); j++)
                {
                  key.code = j;
                  // A code is recorded only when an object of this type exists at that code and
                  // passes the status test below.
                  PeFactoryObj obj = PeFactoryFind.find(0, type, key, PeDatabase.DB_KEY_CODE);
                  if ((obj != null) && ((obj.mHdr.getStatus() & 15) != 0))
                  {
                    codelist.Add(obj.mHdr.getCode());
                  }
                }
              }
              list = codelist.ToArray();
              System.Array.Sort(list);
            }
            // A type with no range table returns null and a count of 0.
            if (num != null)
              num.val = list == null ? 0 : list.Length;

            return list;
          }
      }
    }

    /// <summary>
    /// This and the wrappers below fix the type and use the unfiltered path.
    /// </summary>
    public static int[] geogcs(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_GEOGCS, num);
    }

    public static int[] projcs(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_PROJCS, num);
    }

    public static int[] vertcs(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_VERTCS, num);
    }

    public static int[] geoxyzcs(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_GEOXYZCS, num);
    }

    public static int[] hvcoordsys(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_HVCOORDSYS, num);
    }

    public static int[] datum(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_DATUM, num);
    }

    public static int[] vdatum(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_VDATUM, num);
    }

    public static int[] geogtran(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_GEOGTRAN, num);
    }

    public static int[] verttran(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_VERTTRAN, num);
    }

    public static int[] angunit(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_ANGUNIT, num);
    }

    public static int[] linunit(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_LINUNIT, num);
    }

    public static int[] areaunit(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_AREAUNIT, num);
    }

    public static int[] primem(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_PRIMEM, num);
    }

    public static int[] spheroid(PeInteger num)
    {
      return getList(PeDefs.PE_TYPE_SPHEROID, num);
    }

    /// <summary>
    /// Copies every code from PeMethList in index order and then sorts it. An empty list gives an
    /// empty array, not null, and a count of 0.
    /// </summary>
    public static int[] method(PeInteger num)
    {
      int[] list = null;
      int n = PeMethList.getSize();

      list = new int[n];
      for (int i = 0; i < n; i++)
      {
        list[i] = PeMethList.getCode(i);
      }
      Array.Sort(list);

      if (num != null)
        num.val = list.Length;

      return list;
    }

    /// <summary>
    /// Same pattern as method, over PeVTMethList.
    /// </summary>
    public static int[] vtmethod(PeInteger num)
    {
      int[] list = null;
      int n = PeVTMethList.getSize();

      list = new int[n];
      for (int i = 0; i < n; i++)
      {
        list[i] = PeVTMethList.getCode(i);
      }
      Array.Sort(list);

      if (num != null)
        num.val = list.Length;

      return list;
    }

    /// <summary>
    /// Same pattern as method, over PeHTMethList.
    /// </summary>
    public static int[] htmethod(PeInteger num)
    {
      int[] list = null;
      int n = PeHTMethList.getSize();

      list = new int[n];
      for (int i = 0; i < n; i++)
      {
        list[i] = PeHTMethList.getCode(i);
      }
      Array.Sort(list);

      if (num != null)
        num.val = list.Length;

      return list;
    }

    /// <summary>
    /// Same pattern as method, over PeProjList.
    /// </summary>
    public static int[] projection(PeInteger num)
    {
      int[] list = null;
      int n = PeProjList.getSize();

      list = new int[n];
      for (int i = 0; i < n; i++)
      {
        list[i] = PeProjList.getCode(i);
      }
      Array.Sort(list);

      if (num != null)
        num.val = list.Length;

      return list;
    }

    /// <summary>
    /// Same pattern as method, over PeParmList.
    /// </summary>
    public static int[] parameter(PeInteger num)
    {
      int[] list = null;
      int n = PeParmList.getSize();

      list = new int[n];
      for (int i = 0; i < n; i++)
      {
        list[i] = PeParmList.getCode(i);
      }
      Array.Sort(list);

      if (num != null)
        num.val = list.Length;

      return list;
    }

    public static void Delete(int[] list)
    {
      list = null;
    }		
  }
}
