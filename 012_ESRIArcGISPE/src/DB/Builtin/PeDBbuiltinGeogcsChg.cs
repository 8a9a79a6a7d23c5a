/*
 * Holds a fixed table of integer code pairs that is built once, when the class is first used, and
 * is handed out whole through getList. The static constructor fills the table before getList can
 * run, so callers never see it null. The public instance constructor does nothing, and no instance
 * is needed to reach the table.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin {
  class PeDBbuiltinGeogcsChg {
    /// <summary>
    /// Shared by every caller of getList: the same array object is returned each time, so an
    /// element changed by one caller is seen by all.
    /// </summary>
    private static int[][] list;
    public PeDBbuiltinGeogcsChg(){}
    /// <summary>
    /// Runs once, before the first access to the class, which is what lets getList return the table
    /// without checking whether it is ready.
    /// </summary>
    static PeDBbuiltinGeogcsChg()
    {
        // Each row has exactly two entries. The first entries rise strictly from 4126 to 104992
        // across all 65 rows. Second entries can repeat: 4698 follows both 4631 and 37234, so a
        // lookup from second to first entry may match more than one row.
        int[][] addr = {
                         new int[] { 4126, 4669 },
                         new int[] { 4140, 4617 },
                         new int[] { 4291, 4618 },
                         new int[] { 4466, 4463 },
                         new int[] { 4469, 4470 },
                         new int[] { 4631, 4698 },
                         new int[] { 37001, 4760 },
                         new int[] { 37201, 4668 },
                         new int[] { 37204, 4658 },
                         new int[] { 37205, 4739 },
                         new int[] { 37208, 4713 },
                         new int[] { 37211, 4620 },
                         new int[] { 37212, 4709 },
                         new int[] { 37213, 4707 },
                         new int[] { 37214, 4711 },
                         new int[] { 37215, 4714 },
                         new int[] { 37216, 4716 },
                         new int[] { 37217, 4672 },
                         new int[] { 37219, 4719 },
                         new int[] { 37220, 4675 },
                         new int[] { 37222, 4725 },
                         new int[] { 37223, 4223 },
                         new int[] { 37224, 4727 },
                         new int[] { 37226, 4729 },
                         new int[] { 37227, 4730 },
                         new int[] { 37228, 4731 },
                         new int[] { 37229, 4732 },
                         new int[] { 37230, 4733 },
                         new int[] { 37231, 4708 },
                         new int[] { 37232, 4684 },
                         new int[] { 37233, 4724 },
                         new int[] { 37234, 4698 },
                         new int[] { 37235, 4626 },
                         new int[] { 37237, 4712 },
                         new int[] { 37238, 4710 },
                         new int[] { 37239, 4717 },
                         new int[] { 37242, 4722 },
                         new int[] { 37246, 4728 },
                         new int[] { 37247, 4615 },
                         new int[] { 37250, 4616 },
                         new int[] { 37251, 4734 },
                         new int[] { 37252, 4169 },
                         new int[] { 37253, 4715 },
                         new int[] { 37254, 4736 },
                         new int[] { 37255, 4613 },
                         new int[] { 37259, 4735 },
                         new int[] { 104100, 5246 },
                         new int[] { 104104, 4611 },
                         new int[] { 104107, 4171 },
                         new int[] { 104108, 4167 },
                         new int[] { 104110, 4189 },
                         new int[] { 104111, 4612 },
                         new int[] { 104114, 4762 },
                         new int[] { 104125, 4673 },
                         new int[] { 104132, 5451 },
                         new int[] { 104133, 4758 },
                         new int[] { 104136, 3821 },
                         new int[] { 104137, 3824 },
                         new int[] { 104142, 5013 },
                         new int[] { 104143, 5365 },
                         new int[] { 104144, 5324 },
                         new int[] { 104304, 4304 },
                         new int[] { 104990, 3819 },
                         new int[] { 104991, 3889 },
                         new int[] { 104992, 3906 }
                        };
        // Stores the local array itself, so the static field and every later getList result refer
        // to this one table.
        list = addr;
    }
    /// <summary>
    /// Returns the stored table itself rather than a copy.
    /// </summary>
    internal static int[][] getList() { return list; }
  }
}
