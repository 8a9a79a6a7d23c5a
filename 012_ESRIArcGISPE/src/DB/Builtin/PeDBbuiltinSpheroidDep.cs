/*
 * Holds a fixed built-in table of integer rows and hands it out through one accessor. Each of its
 * 59 rows pairs a key code with one dependent code. The keys run consecutively from 107800 to
 * 107858, and every row gives 32 as its dependent. The static field initializer builds the table
 * before getList can first return it, and nothing in the class changes it afterwards.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /////////////////////////////////////////////////////////////////////////////
    // PeDBbuiltinSpheroidDependency	dependency of spheroops on datum
    class PeDBbuiltinSpheroidDep
    {
         /// <summary>
         /// Returns the jagged array itself rather than a copy, so callers see the rows in
         /// declaration order, ascending by key. Any element a caller overwrites is also seen by
         /// every later caller.
         /// </summary>
         internal static int [][] getList()
        {
            // Never null for this class, unlike the vertical-CS list, so a caller can iterate it
            // directly and read each row's key at index 0 and its dependent at index 1.
            return list;
        }

        //   key_code, dependent_code, ...
        private static int [][] list = {
            new int[]{ 107800, 32 },
            new int[]{ 107801, 32 },
            new int[]{ 107802, 32 },
            new int[]{ 107803, 32 },
            new int[]{ 107804, 32 },
            new int[]{ 107805, 32 },
            new int[]{ 107806, 32 },
            new int[]{ 107807, 32 },
            new int[]{ 107808, 32 },
            new int[]{ 107809, 32 },
            new int[]{ 107810, 32 },
            new int[]{ 107811, 32 },
            new int[]{ 107812, 32 },
            new int[]{ 107813, 32 },
            new int[]{ 107814, 32 },
            new int[]{ 107815, 32 },
            new int[]{ 107816, 32 },
            new int[]{ 107817, 32 },
            new int[]{ 107818, 32 },
            new int[]{ 107819, 32 },
            new int[]{ 107820, 32 },
            new int[]{ 107821, 32 },
            new int[]{ 107822, 32 },
            new int[]{ 107823, 32 },
            new int[]{ 107824, 32 },
            new int[]{ 107825, 32 },
            new int[]{ 107826, 32 },
            new int[]{ 107827, 32 },
            new int[]{ 107828, 32 },
            new int[]{ 107829, 32 },
            new int[]{ 107830, 32 },
            new int[]{ 107831, 32 },
            new int[]{ 107832, 32 },
            new int[]{ 107833, 32 },
            new int[]{ 107834, 32 },
            new int[]{ 107835, 32 },
            new int[]{ 107836, 32 },
            new int[]{ 107837, 32 },
            new int[]{ 107838, 32 },
            new int[]{ 107839, 32 },
            new int[]{ 107840, 32 },
            new int[]{ 107841, 32 },
            new int[]{ 107842, 32 },
            new int[]{ 107843, 32 },
            new int[]{ 107844, 32 },
            new int[]{ 107845, 32 },
            new int[]{ 107846, 32 },
            new int[]{ 107847, 32 },
            new int[]{ 107848, 32 },
            new int[]{ 107849, 32 },
            new int[]{ 107850, 32 },
            new int[]{ 107851, 32 },
            new int[]{ 107852, 32 },
            new int[]{ 107853, 32 },
            new int[]{ 107854, 32 },
            new int[]{ 107855, 32 },
            new int[]{ 107856, 32 },
            new int[]{ 107857, 32 },
            new int[]{ 107858, 32 }};
    }
}
