/*
 * Reports the static settings in PeConfigTbl as an array of "name : value" text lines, and defines
 * PeConstants, a plain holder for optional int, float and double arrays plus one object. getConfig
 * reads the table afresh on every call, so its output shows whatever PeConfigTbl holds at that
 * moment. delConfig clears only the strings of an array it is given.
 */
using System;
using System.Collections.Generic;

namespace ESRI.ArcGIS.PE
{

  /// <summary>
  /// Each member starts null and is read or replaced only through the accessors below. The setters
  /// store the caller's array reference, so caller and holder share the same array.
  /// </summary>
  internal class PeConstants
  {
    internal int[]    ivals;
    internal float[]  fvals;
    internal double[] dvals;
    internal Object         data;   
  
    internal PeConstants()
    {
      ivals = null;
      fvals = null;
      dvals = null;
      data = null;
    }

    /// <summary>
    /// Drops all four references, leaving the object as the constructor made it.
    /// </summary>
    internal void Delete()
    {
      ivals = null;
      fvals = null;
      dvals = null;
      data = null;
    }

    internal int[]    getIvals() { return ivals; }
    internal float[]  getFvals() { return fvals; }
    internal double[] getDvals() { return dvals; }
    internal Object         getData() { return data; }

    internal void     setIvals(int[] ivals) { this.ivals = ivals; }
    internal void setFvals(float[] fvals) { this.fvals = fvals; }
    internal void setDvals(double[] dvals) { this.dvals = dvals; }
    internal void setData(Object data) { this.data = data; }
  }

public class PeConfig
{

  /// <summary>
  /// Renders a flag as "yes" or "no" for the report lines.
  /// </summary>
  static string OUT_YN(bool b)
  {
    if (!b) return "no"; else return "yes";
  }

  /// <summary>
  /// The first line is a fixed version label, the flag lines follow in a fixed order, and then one
  /// block comes for each of the four code lists.
  /// </summary>
  public static string[] getConfig()
  {
    List<string> str_vec = new List<string>();
    int i;

    str_vec.Add("version         : 10.1.0");
    str_vec.Add("config-name     : " + PeConfigTbl.mobile_name);
    str_vec.Add("config-file     : " + PeConfigTbl.cfg_file);
    str_vec.Add("codechanges     : " + OUT_YN(PeConfigTbl.do_chgs));
    str_vec.Add("macrodefs       : " + OUT_YN(PeConfigTbl.do_macs));
    str_vec.Add("deprecations    : " + OUT_YN(PeConfigTbl.do_deps));
    str_vec.Add("defstrings      : " + OUT_YN(PeConfigTbl.do_defs));
    str_vec.Add("synonyms        : " + OUT_YN(PeConfigTbl.do_syns));
    str_vec.Add("objnames        : " + OUT_YN(PeConfigTbl.do_objnames));
    str_vec.Add("areanames       : " + OUT_YN(PeConfigTbl.do_areanames));
    str_vec.Add("horizons        : " + OUT_YN(PeConfigTbl.do_horizons));
    str_vec.Add("areainfo        : " + OUT_YN(PeConfigTbl.do_areainfo));
    str_vec.Add("descriptions    : " + OUT_YN(PeConfigTbl.do_descriptions));
    str_vec.Add("codelists       : " + OUT_YN(PeConfigTbl.do_codelists));
    str_vec.Add("predefines      : " + OUT_YN(PeConfigTbl.do_predefines));
    str_vec.Add("notations       : " + OUT_YN(PeConfigTbl.do_notations));
    str_vec.Add("objedit         : " + OUT_YN(PeConfigTbl.do_objedit));
    str_vec.Add("cull-geogcs     : " + OUT_YN(PeConfigTbl.cull_gcs));
    str_vec.Add("cull-vertcs     : " + OUT_YN(PeConfigTbl.cull_vcs));
    str_vec.Add("cull-geoxyzcs   : " + OUT_YN(PeConfigTbl.cull_geo));
    str_vec.Add("cull-hvcoordsys : " + OUT_YN(PeConfigTbl.cull_hvc));
    str_vec.Add("cull-datum      : " + OUT_YN(PeConfigTbl.cull_dat));
    str_vec.Add("cull-vdatum     : " + OUT_YN(PeConfigTbl.cull_vdt));
    str_vec.Add("cull-angunit    : " + OUT_YN(PeConfigTbl.cull_ang));
    str_vec.Add("cull-linunit    : " + OUT_YN(PeConfigTbl.cull_lin));
    str_vec.Add("cull-primem     : " + OUT_YN(PeConfigTbl.cull_pri));
    str_vec.Add("cull-spheroid   : " + OUT_YN(PeConfigTbl.cull_sph));
    // Each code list has three states. A null array prints "all", an array whose first entry is
    // null prints "none", and otherwise every entry gets its own line. The [0] check needs a
    // non-null array to hold at least one element.
    if (PeConfigTbl.mth_codes == null)
    {
      str_vec.Add("methods         : all");
    }
    else if (PeConfigTbl.mth_codes[0] == null)
    {
      str_vec.Add("methods         : none");
    }
    else
    {
      // A null entry after the first still gives a line, because C# string concatenation treats
      // null as empty, for example "method          : ".
      for (i = 0; i < PeConfigTbl.mth_codes.Length; i++)
      {
        str_vec.Add("method          : " + PeConfigTbl.mth_codes[i]);
      }
    }
    if (PeConfigTbl.htm_codes == null)
    {
      str_vec.Add("htmethods       : all");
    }
    else if (PeConfigTbl.htm_codes[0] == null)
    {
      str_vec.Add("htmethods       : none");
    }
    else
    {
      for (i = 0; i < PeConfigTbl.htm_codes.Length; i++)
      {
        str_vec.Add("htmethod        : " + PeConfigTbl.htm_codes[i]);
      }
    }
    if (PeConfigTbl.vtm_codes == null)
    {
      str_vec.Add("vtmethods       : all");
    }
    else if (PeConfigTbl.vtm_codes[0] == null)
    {
      str_vec.Add("vtmethods       : none");
    }
    else
    {
      for (i = 0; i < PeConfigTbl.vtm_codes.Length; i++)
      {
        str_vec.Add("vtmethod        : " + PeConfigTbl.vtm_codes[i]);
      }
    }
    if (PeConfigTbl.prj_codes == null)
    {
      str_vec.Add("projections     : all");
    }
    else if (PeConfigTbl.prj_codes[0] == null)
    {
      str_vec.Add("projections     : none");
    }
    else
    {
      for (i = 0; i < PeConfigTbl.prj_codes.Length; i++)
      {
        str_vec.Add("projection      : " + PeConfigTbl.prj_codes[i]);
      }
    }
    return str_vec.ToArray();
  }

  /// <summary>
  /// Clears the entries in place and keeps the array's length; a null argument does nothing.
  /// </summary>
  public static void delConfig(string[] strs)
  {
    int i;
    if (strs != null)
    {
      for (i = 0; i < strs.Length; i++) strs[i] = null;
    }
  }
}

}
