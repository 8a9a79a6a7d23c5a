/*
 * Keeps a fixed table of two-integer rows, built once by the static constructor and handed out by
 * getList. Each row pairs an integer in its first slot with either 32 or 64 in its second, and
 * rows are in ascending order of the first slot. Instances hold no state, so every caller sees the
 * same single array.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
using ESRI.ArcGIS.PE;

    /// <summary>
    /// Only stores the rows; nothing here searches, validates or changes them.
    /// </summary>
    internal class PeDBbuiltinGeogcsDep
    {
        /// <summary>
        /// Jagged array whose inner arrays each have exactly two elements; it is assigned only in
        /// the static constructor.
        /// </summary>
        private static int[][] list;

        // Methods

        
        internal static int[][] getList()
        {
            // Returns the shared array itself rather than a copy, so a change a caller makes to
            // any row is seen by every later caller.
            return list;
        }

        /// <summary>
        /// Empty constructor; an instance gives no access to the table, which is reached only
        /// through the static getList.
        /// </summary>
        public PeDBbuiltinGeogcsDep()
        {
        }

        /// <summary>
        /// The runtime runs this once, before the first use of any static member, so getList never
        /// returns null.
        /// </summary>
        static PeDBbuiltinGeogcsDep()
        {
            // Rows are ascending by first element, from 4233 to 104871. The second element is 32
            // in every row except the rows for 4635 and 4640, which hold 64.
            list = new int[][]
            {
                new int[] { 4233, 32 },
                new int[] { 4264, 32 },
                new int[] { 4268, 32 },
                new int[] { 4287, 32 },
                new int[] { 4635, 64 },
                new int[] { 4640, 64 },
                new int[] { 104000, 32 },
                new int[] { 104023, 32 },
                new int[] { 104800, 32 },
                new int[] { 104801, 32 },
                new int[] { 104802, 32 },
                new int[] { 104803, 32 },
                new int[] { 104804, 32 },
                new int[] { 104805, 32 },
                new int[] { 104806, 32 },
                new int[] { 104807, 32 },
                new int[] { 104808, 32 },
                new int[] { 104809, 32 },
                new int[] { 104810, 32 },
                new int[] { 104811, 32 },
                new int[] { 104812, 32 },
                new int[] { 104813, 32 },
                new int[] { 104814, 32 },
                new int[] { 104815, 32 },
                new int[] { 104816, 32 },
                new int[] { 104817, 32 },
                new int[] { 104818, 32 },
                new int[] { 104819, 32 },
                new int[] { 104820, 32 },
                new int[] { 104821, 32 },
                new int[] { 104822, 32 },
                new int[] { 104823, 32 },
                new int[] { 104824, 32 },
                new int[] { 104825, 32 },
                new int[] { 104826, 32 },
                new int[] { 104827, 32 },
                new int[] { 104828, 32 },
                new int[] { 104829, 32 },
                new int[] { 104830, 32 },
                new int[] { 104831, 32 },
                new int[] { 104832, 32 },
                new int[] { 104833, 32 },
                new int[] { 104834, 32 },
                new int[] { 104835, 32 },
                new int[] { 104836, 32 },
                new int[] { 104837, 32 },
                new int[] { 104838, 32 },
                new int[] { 104839, 32 },
                new int[] { 104840, 32 },
                new int[] { 104841, 32 },
                new int[] { 104842, 32 },
                new int[] { 104843, 32 },
                new int[] { 104844, 32 },
                new int[] { 104845, 32 },
                new int[] { 104846, 32 },
                new int[] { 104847, 32 },
                new int[] { 104848, 32 },
                new int[] { 104849, 32 },
                new int[] { 104850, 32 },
                new int[] { 104851, 32 },
                new int[] { 104852, 32 },
                new int[] { 104853, 32 },
                new int[] { 104854, 32 },
                new int[] { 104855, 32 },
                new int[] { 104856, 32 },
                new int[] { 104857, 32 },
                new int[] { 104858, 32 },
                new int[] { 104859, 32 },
                new int[] { 104860, 32 },
                new int[] { 104861, 32 },
                new int[] { 104862, 32 },
                new int[] { 104863, 32 },
                new int[] { 104864, 32 },
                new int[] { 104865, 32 },
                new int[] { 104866, 32 },
                new int[] { 104867, 32 },
                new int[] { 104868, 32 },
                new int[] { 104869, 32 },
                new int[] { 104870, 32 },
                new int[] { 104871, 32 }
            };
        }
    }
}
