/*
 * Holds a fixed table of built-in combined horizontal-and-vertical coordinate system definitions,
 * each pairing a numeric code with a symbolic name, and hands it out through a static accessor.
 * The table is built once when the class is first used and is shared by all callers.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
  /// <summary>
  /// provides unmanaged pointers to built-in definitions.
  /// </summary>
  internal class PeDBbuiltinHVCoordsysDef
  {
    /// <summary>
    /// Entries are ordered by name in ordinal character order, not by code: 7415 precedes 7409, and
    /// 5554–5556 sit mid-list. Lookups by code must therefore scan the table rather than
    /// binary-search it.
    /// </summary>
    private static PeDBbuiltinDefEntry[] list= new PeDBbuiltinDefEntry[]
    {
      new PeDBbuiltinDefEntry(7415,"PE_HVC_AMERSFOORT_RD_NEW_AND_NAP_HEIGHT"),
      new PeDBbuiltinDefEntry(7409,"PE_HVC_ETRS89_AND_EVRF2000_HEIGHT"),
      new PeDBbuiltinDefEntry(7420,"PE_HVC_ETRS89_KP2000_BORNHOLM_AND_DVR90_HEIGHT"),
      new PeDBbuiltinDefEntry(7419,"PE_HVC_ETRS89_KP2000_ZEALAND_AND_DVR90_HEIGHT"),
      new PeDBbuiltinDefEntry(7416,"PE_HVC_ETRS89_UTM_ZONE_32N_AND_DVR90_HEIGHT"),
      new PeDBbuiltinDefEntry(7417,"PE_HVC_ETRS89_UTM_ZONE_33N_AND_DVR90_HEIGHT"),
      new PeDBbuiltinDefEntry(7418,"PE_HVC_ETRS90_KP2000_JUTLAND_AND_DVR90_HEIGHT"),
      new PeDBbuiltinDefEntry(5554,"PE_HVC_ETRS_1989_UTM_31N_AND_DHHN92_HT"),
      new PeDBbuiltinDefEntry(5555,"PE_HVC_ETRS_1989_UTM_32N_AND_DHHN92_HT"),
      new PeDBbuiltinDefEntry(5556,"PE_HVC_ETRS_1989_UTM_33N_AND_DHHN92_HT"),
      new PeDBbuiltinDefEntry(7406,"PE_HVC_NAD27_AND_NGVD29_HEIGHT"),
      new PeDBbuiltinDefEntry(7407,"PE_HVC_NAD27_TEXAS_NORTH_AND_NGVD29_HEIGHT"),
      new PeDBbuiltinDefEntry(7400,"PE_HVC_NTF_PARIS_AND_NGF_IGN69_HEIGHT"),
      new PeDBbuiltinDefEntry(7422,"PE_HVC_NTF_PARIS_LAMBERT_ZONE_III_AND_NGF_IGN69_HEIGHT"),
      new PeDBbuiltinDefEntry(7421,"PE_HVC_NTF_PARIS_LAMBERT_ZONE_II_AND_NGF_IGN69_HEIGHT"),
      new PeDBbuiltinDefEntry(7411,"PE_HVC_NTF_PARIS_LAMBERT_ZONE_II_AND_NGF_LALLEMAND_HEIGHT"),
      new PeDBbuiltinDefEntry(7405,"PE_HVC_OSGB36_BRITISH_NATIONAL_GRID_AND_ODN_HEIGHT"),
      new PeDBbuiltinDefEntry(7410,"PE_HVC_PSD93_AND_PHD93"),
      new PeDBbuiltinDefEntry(7404,"PE_HVC_RT90_AND_RH70_HEIGHT"),
      new PeDBbuiltinDefEntry(7414,"PE_HVC_TOKYO_AND_JSLD_HEIGHT")
    };

    /// <summary>
    /// Returns the shared array itself, not a copy, so an element a caller replaces is seen by
    /// every later caller.
    /// </summary>
    internal static PeDBbuiltinDefEntry[] getList()
    {
      return list;
    }
  }
}
