/*
 * Built-in lookup tables are kept here as static arrays, and each class hands out its table
 * through an internal getList. getList returns the stored array reference, so any caller that
 * writes into the result changes the table for every later caller. Two of the tables are int
 * pairs. The other two map integer codes to "PE_..." name strings through PeDBbuiltinDefEntry.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin {
    /// <summary>
    /// The table has fourteen rows of exactly two ints each. Code that reads it can index [0] and
    /// [1] without a length check.
    /// </summary>
    class PeDBbuiltinVerttranChg {
        /// <summary>
        /// Rows run in ascending order of the first column.
        /// </summary>
        static int[][] list = 
        { 
            new int[]{     5434 ,        5437  } ,
            new int[]{   110086 ,        4441  } ,
            new int[]{   110087 ,        4442  } ,
            new int[]{   110088 ,        4443  } ,
            new int[]{   110089 ,        4444  } ,
            new int[]{   110090 ,        4445  } ,
            new int[]{   110091 ,        4446  } ,
            new int[]{   110092 ,        4447  } ,
            new int[]{   110093 ,        4448  } ,
            new int[]{   110094 ,        4449  } ,
            new int[]{   110095 ,        4450  } ,
            new int[]{   110096 ,        4451  } ,
            new int[]{   110097 ,        4452  } ,
            new int[]{   110098 ,        4453  }      };

        /// <summary>
        /// The caller gets the shared array itself, not a copy.
        /// </summary>
        internal static int[][] getList () {
            return list;
        }
    }

    /// <summary>
    /// There are 44 code/name pairs for parameters. Their codes are the ones that
    /// PeParmList.getParameter is asked for in the horizon defaults routines, for example 100001,
    /// 100002, 100010 and 100025.
    /// </summary>
    class PeDBbuiltinParameterDef {
        /// <summary>
        /// Entries are ordered by name under ordinal string comparison, not by code. For example,
        /// LATITUDE_OFFSET comes before LATITUDE_OF_1ST because 'F' sorts before '_'. Code that
        /// searches this array by number cannot rely on code order.
        /// </summary>
        static PeDBbuiltinDefEntry[] list = 
        {
            new PeDBbuiltinDefEntry (   100035 , "PE_PAR_AUXILIARY_SPHERE_TYPE"            ),
            new PeDBbuiltinDefEntry (   100004 , "PE_PAR_AZIMUTH"                          ),
            new PeDBbuiltinDefEntry (   100010 , "PE_PAR_CENTRAL_MERIDIAN"                 ),
            new PeDBbuiltinDefEntry (   100020 , "PE_PAR_CENTRAL_PARALLEL"                 ),
            new PeDBbuiltinDefEntry (   100007 , "PE_PAR_DIRECTION"                        ),
            new PeDBbuiltinDefEntry (   100001 , "PE_PAR_FALSE_EASTING"                    ),
            new PeDBbuiltinDefEntry (   100002 , "PE_PAR_FALSE_NORTHING"                   ),
            new PeDBbuiltinDefEntry (   100005 , "PE_PAR_HEIGHT"                           ),
            new PeDBbuiltinDefEntry (   100064 , "PE_PAR_INCLINATION_EAST"                 ),
            new PeDBbuiltinDefEntry (   100063 , "PE_PAR_INCLINATION_NORTH"                ),
            new PeDBbuiltinDefEntry (   100065 , "PE_PAR_INTERPOLATION_TYPE"               ),
            new PeDBbuiltinDefEntry (   100052 , "PE_PAR_LATITUDE_OFFSET"                  ),
            new PeDBbuiltinDefEntry (   100023 , "PE_PAR_LATITUDE_OF_1ST"                  ),
            new PeDBbuiltinDefEntry (   100024 , "PE_PAR_LATITUDE_OF_2ND"                  ),
            new PeDBbuiltinDefEntry (   100022 , "PE_PAR_LATITUDE_OF_CENTER"               ),
            new PeDBbuiltinDefEntry (   100061 , "PE_PAR_LATITUDE_OF_EVALUATION"           ),
            new PeDBbuiltinDefEntry (   100021 , "PE_PAR_LATITUDE_OF_ORIGIN"               ),
            new PeDBbuiltinDefEntry (   100051 , "PE_PAR_LONGITUDE_OFFSET"                 ),
            new PeDBbuiltinDefEntry (   100013 , "PE_PAR_LONGITUDE_OF_1ST"                 ),
            new PeDBbuiltinDefEntry (   100014 , "PE_PAR_LONGITUDE_OF_2ND"                 ),
            new PeDBbuiltinDefEntry (   100012 , "PE_PAR_LONGITUDE_OF_CENTER"              ),
            new PeDBbuiltinDefEntry (   100062 , "PE_PAR_LONGITUDE_OF_EVALUATION"          ),
            new PeDBbuiltinDefEntry (   100011 , "PE_PAR_LONGITUDE_OF_ORIGIN"              ),
            new PeDBbuiltinDefEntry (   100047 , "PE_PAR_NAME_DATASET"                     ),
            new PeDBbuiltinDefEntry (   100036 , "PE_PAR_OPTION"                           ),
            new PeDBbuiltinDefEntry (   100027 , "PE_PAR_PSEUDO_STANDARD_PARALLEL_1"       ),
            new PeDBbuiltinDefEntry (   100046 , "PE_PAR_SCALE_DIFFERENCE"                 ),
            new PeDBbuiltinDefEntry (   100003 , "PE_PAR_SCALE_FACTOR"                     ),
            new PeDBbuiltinDefEntry (   100025 , "PE_PAR_STANDARD_PARALLEL_1"              ),
            new PeDBbuiltinDefEntry (   100026 , "PE_PAR_STANDARD_PARALLEL_2"              ),
            new PeDBbuiltinDefEntry (   100060 , "PE_PAR_VERTICAL_OFFSET"                  ),
            new PeDBbuiltinDefEntry (   100006 , "PE_PAR_VERTICAL_SHIFT"                   ),
            new PeDBbuiltinDefEntry (   100039 , "PE_PAR_XY_PLANE_ROTATION"                ),
            new PeDBbuiltinDefEntry (   100043 , "PE_PAR_X_AXIS_ROTATION"                  ),
            new PeDBbuiltinDefEntry (   100040 , "PE_PAR_X_AXIS_TRANSLATION"               ),
            new PeDBbuiltinDefEntry (   100048 , "PE_PAR_X_COORD_OF_ROTATION_ORIGIN"       ),
            new PeDBbuiltinDefEntry (   100037 , "PE_PAR_X_SCALE"                          ),
            new PeDBbuiltinDefEntry (   100044 , "PE_PAR_Y_AXIS_ROTATION"                  ),
            new PeDBbuiltinDefEntry (   100041 , "PE_PAR_Y_AXIS_TRANSLATION"               ),
            new PeDBbuiltinDefEntry (   100049 , "PE_PAR_Y_COORD_OF_ROTATION_ORIGIN"       ),
            new PeDBbuiltinDefEntry (   100038 , "PE_PAR_Y_SCALE"                          ),
            new PeDBbuiltinDefEntry (   100045 , "PE_PAR_Z_AXIS_ROTATION"                  ),
            new PeDBbuiltinDefEntry (   100042 , "PE_PAR_Z_AXIS_TRANSLATION"               ),
            new PeDBbuiltinDefEntry (   100050 , "PE_PAR_Z_COORD_OF_ROTATION_ORIGIN"       )
        };

        /// <summary>
        /// The caller gets the shared array, so editing an entry changes the lookup for everyone.
        /// </summary>
        internal static PeDBbuiltinDefEntry[] getList () {
            return list;
        }
    }

    /// <summary>
    /// There are 14 code/name pairs for methods. Their codes are the values that
    /// PeGTTransformations.geogToGeog switches on, such as 109600 for the null method and 9613,
    /// 9615 and 109613 for the grid methods.
    /// </summary>
    class PeDBbuiltinMethodDef {
        /// <summary>
        /// Like the parameter table, this one is sorted by name rather than by code.
        /// </summary>
        static PeDBbuiltinDefEntry[] list = 
        {
            new PeDBbuiltinDefEntry (    109607 , "PE_MTH_BURSA_WOLF"                       ),
            new PeDBbuiltinDefEntry (      9607 , "PE_MTH_COORDINATE_FRAME"                 ),
            new PeDBbuiltinDefEntry (      9603 , "PE_MTH_GEOCENTRIC_TRANSLATION"           ),
            new PeDBbuiltinDefEntry (      9619 , "PE_MTH_GEOGRAPHIC_2D_OFFSET"             ),
            new PeDBbuiltinDefEntry (    109613 , "PE_MTH_HARN"                             ),
            new PeDBbuiltinDefEntry (      9601 , "PE_MTH_LONGITUDE_ROTATION"               ),
            new PeDBbuiltinDefEntry (      9604 , "PE_MTH_MOLODENSKY"                       ),
            new PeDBbuiltinDefEntry (      9605 , "PE_MTH_MOLODENSKY_ABRIDGED"              ),
            new PeDBbuiltinDefEntry (      9636 , "PE_MTH_MOLODENSKY_BADEKAS"               ),
            new PeDBbuiltinDefEntry (      9613 , "PE_MTH_NADCON"                           ),
            new PeDBbuiltinDefEntry (      9615 , "PE_MTH_NTV2"                             ),
            new PeDBbuiltinDefEntry (    109600 , "PE_MTH_NULL"                             ),
            new PeDBbuiltinDefEntry (      9606 , "PE_MTH_POSITION_VECTOR"                  ),
            new PeDBbuiltinDefEntry (    109601 , "PE_MTH_UNIT_CHANGE"                      )
        };

        /// <summary>
        /// Returns the shared static array.
        /// </summary>
        internal static PeDBbuiltinDefEntry[] getList () {
            return list;
        }
    }

    /// <summary>
    /// This table has no initializer and is never assigned in the code shown.
    /// </summary>
    class PeDBbuiltinHVCoordsysChg {
        /// <summary>
        /// The field stays at its default of null.
        /// </summary>
        static int[][] list;

        /// <summary>
        /// Returns null unless the field has been set somewhere, so callers must handle a null
        /// table.
        /// </summary>
        internal static int[][] getList () {
            return list;
        }
    }
}
