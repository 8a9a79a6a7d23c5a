/*
 * Gives fixed integer values to a long list of public constants whose names follow the pattern
 * PE_GT_<name>_TO_<name>, sometimes ending in a number or a word. The type holds no fields, state
 * or methods, so callers only read values through the class name and compare or pass them on. The
 * first block runs in strictly rising value order from 1024 to 108857, with gaps, so within it no
 * two names share a value. The closing block, after the blank line, adds further names that reuse
 * values from the first block, so one number can stand for two, three or four names. Because the
 * members are const, the compiler copies each value into every assembly that reads it, and a
 * changed value reaches callers only after they are rebuilt.
 */
namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// Every member is a const, which C# treats as static, so members are read as
    /// PeGeogtranDefs.NAME and cannot be reached through an instance; creating an object of this
    /// class gives nothing extra. When a constant appears as a switch case label, two names with
    /// one value cannot both label cases in the same switch, because the compiler rejects duplicate
    /// case values.
    /// </summary>
    public class PeGeogtranDefs
    {
        /// <summary>
        /// PE_GT_MGI_TO_ETRS_1989_4 holds the smallest value in the class and stands apart, since
        /// the next value is 1055. The other MGI_TO_ETRS_1989 members sit at 1619, 1620 and 1785,
        /// so a suffix number never tells where a value falls; always name the constant rather than
        /// work its value out from a sibling.
        /// </summary>
        public const int PE_GT_MGI_TO_ETRS_1989_4 = 1024;
        /// <summary>
        /// AIN_EL_ABD_TO_WGS_1984 with suffixes _3 to _6 takes 1055 to 1058, while _1 and _2 come
        /// later at 1110 and 1111. Suffix order and value order disagree across this family, so
        /// code that wants the lowest suffix must name it and not pick the smallest value.
        /// </summary>
        public const int PE_GT_AIN_EL_ABD_TO_WGS_1984_3 = 1055;
        public const int PE_GT_AIN_EL_ABD_TO_WGS_1984_4 = 1056;
        public const int PE_GT_AIN_EL_ABD_TO_WGS_1984_5 = 1057;
        public const int PE_GT_AIN_EL_ABD_TO_WGS_1984_6 = 1058;
        /// <summary>
        /// Values 1059 to 1071 form an unbroken run; no member has the value 1072, so
        /// ISRAEL_TO_WGS_1984 at 1073 follows PALESTINE_1923_TO_ISRAEL_1 directly.
        /// </summary>
        public const int PE_GT_KOC_TO_WGS_1984_1 = 1059;
        public const int PE_GT_NGN_TO_WGS_1984_1 = 1060;
        public const int PE_GT_KUDAMS_TO_WGS_1984_1 = 1061;
        public const int PE_GT_KUDAMS_TO_WGS_1984_2 = 1062;
        /// <summary>
        /// VIENTIANE_1982 and LAO_1993 each have a value toward LAO_1997 (1063, 1064), and
        /// LAO_1997_TO_WGS_1984 has its own value 1065; no single name in the class joins
        /// VIENTIANE_1982 or LAO_1993 straight to WGS_1984.
        /// </summary>
        public const int PE_GT_VIENTIANE_1982_TO_LAO_1997_1 = 1063;
        public const int PE_GT_LAO_1993_TO_LAO_1997_1 = 1064;
        public const int PE_GT_LAO_1997_TO_WGS_1984_1 = 1065;
        /// <summary>
        /// AMERSFOORT_TO_ETRS_1989_MB ends in letters rather than a number. AMERSFOORT names hold
        /// 1066, 1112, 1672, 1751, 4830, 4831, 4833, 15739, 15740, 15934, 108237 and 108457, so no
        /// single numeric range covers the family, and 4832 between them belongs to a different
        /// name.
        /// </summary>
        public const int PE_GT_AMERSFOORT_TO_ETRS_1989_MB = 1066;
        public const int PE_GT_MINNA_TO_WGS_1984_11 = 1067;
        /// <summary>
        /// GUAM_1963_TO_WGS_1984_2 takes 1069, one below _1 at 1070. Further GUAM_1963 names sit at
        /// 108137 to 108139, 108299, 108304 and 108305, far from this run.
        /// </summary>
        public const int PE_GT_GUAM_1963_TO_HARN_GU = 1068;
        public const int PE_GT_GUAM_1963_TO_WGS_1984_2 = 1069;
        public const int PE_GT_GUAM_1963_TO_WGS_1984_1 = 1070;
        public const int PE_GT_PALESTINE_1923_TO_ISRAEL_1 = 1071;
        public const int PE_GT_ISRAEL_TO_WGS_1984 = 1073;
        public const int PE_GT_PALESTINE_1923_TO_WGS_1984_1 = 1074;
        /// <summary>
        /// ED_1950_TO_WGS_1984_38 holds 1075 while _37 holds 1087, so the higher suffix has the
        /// lower value. The ED_1950_TO_WGS_1984 suffixes are spread across 1075 to 1998, 15933,
        /// 15964 and several six-digit values, with _9 at 108275 and _32 at 108857.
        /// </summary>
        public const int PE_GT_ED_1950_TO_WGS_1984_38 = 1075;
        public const int PE_GT_LUXEMBOURG_1930_TO_ETRS_1989_2 = 1078;
        public const int PE_GT_LUXEMBOURG_1930_TO_WGS_1984_2 = 1079;
        public const int PE_GT_CHATHAM_ISLAND_1971_TO_WGS_1984 = 1080;
        public const int PE_GT_CHATHAM_ISLANDS_1979_TO_WGS_1984_1 = 1081;
        public const int PE_GT_CHATHAM_ISLANDS_1979_TO_NZGD_2000_1 = 1082;
        public const int PE_GT_JAMAICA_1969_TO_WGS_1972_2 = 1083;
        public const int PE_GT_JAMAICA_1969_TO_WGS_1984_1 = 1084;
        public const int PE_GT_JAMAICA_1969_TO_WGS_1984_2 = 1085;
        public const int PE_GT_ED_1950_TO_WGS_1984_37 = 1087;
        /// <summary>
        /// MONTE_MARIO_TO_WGS_1984 with suffixes _5 to _11 runs 1088 to 1094, so inside this run
        /// the value is 1083 plus the suffix, for example _8 gives 1091. The plain name without a
        /// suffix is 1169, and _2, _3 and _4 are 1662, 1664 and 1660, mixed in with
        /// MONTE_MARIO_TO_ETRS_1989 members.
        /// </summary>
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_5 = 1088;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_6 = 1089;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_7 = 1090;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_8 = 1091;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_9 = 1092;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_10 = 1093;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_11 = 1094;
        /// <summary>
        /// PSAD_1956_TO_WGS_1984_13 takes 1095, below the whole _1 to _9 run at 1201 to 1209. The
        /// rest of the family is _10 at 1582, _11 at 1583, _12 at 1811 and _14 at 3990.
        /// </summary>
        public const int PE_GT_PSAD_1956_TO_WGS_1984_13 = 1095;
        public const int PE_GT_LA_CANOA_TO_WGS_1984_2 = 1096;
        public const int PE_GT_DEALUL_PISCULUI_1970_TO_WGS_1984_2 = 1097;
        public const int PE_GT_IGM_1995_TO_ETRS_1989_1 = 1098;
        public const int PE_GT_IGM_1995_TO_WGS_1984_1 = 1099;
        /// <summary>
        /// ADINDAN_TO_WGS_1984 _1 to _7 fill 1100 to 1106 in suffix order, so here the value is
        /// 1099 plus the suffix, for example _4 gives 1103. That sum holds only inside this run and
        /// is not a rule for other families.
        /// </summary>
        public const int PE_GT_ADINDAN_TO_WGS_1984_1 = 1100;
        public const int PE_GT_ADINDAN_TO_WGS_1984_2 = 1101;
        public const int PE_GT_ADINDAN_TO_WGS_1984_3 = 1102;
        public const int PE_GT_ADINDAN_TO_WGS_1984_4 = 1103;
        public const int PE_GT_ADINDAN_TO_WGS_1984_5 = 1104;
        public const int PE_GT_ADINDAN_TO_WGS_1984_6 = 1105;
        public const int PE_GT_ADINDAN_TO_WGS_1984_7 = 1106;
        public const int PE_GT_AFGOOYE_TO_WGS_1984 = 1107;
        public const int PE_GT_AGD_1966_TO_WGS_1984 = 1108;
        public const int PE_GT_AGD_1984_TO_WGS_1984_1 = 1109;
        public const int PE_GT_AIN_EL_ABD_TO_WGS_1984_1 = 1110;
        public const int PE_GT_AIN_EL_ABD_TO_WGS_1984_2 = 1111;
        public const int PE_GT_AMERSFOORT_TO_WGS_1984 = 1112;
        /// <summary>
        /// ARC_1950_TO_WGS_1984 _1 to _9 fill 1113 to 1121, so the value is 1112 plus the suffix;
        /// _9 gives 1121. ARC_1960 is a separate name with values 1122, 1284, 1285 and 3998.
        /// </summary>
        public const int PE_GT_ARC_1950_TO_WGS_1984_1 = 1113;
        public const int PE_GT_ARC_1950_TO_WGS_1984_2 = 1114;
        public const int PE_GT_ARC_1950_TO_WGS_1984_3 = 1115;
        public const int PE_GT_ARC_1950_TO_WGS_1984_4 = 1116;
        public const int PE_GT_ARC_1950_TO_WGS_1984_5 = 1117;
        public const int PE_GT_ARC_1950_TO_WGS_1984_6 = 1118;
        public const int PE_GT_ARC_1950_TO_WGS_1984_7 = 1119;
        public const int PE_GT_ARC_1950_TO_WGS_1984_8 = 1120;
        public const int PE_GT_ARC_1950_TO_WGS_1984_9 = 1121;
        public const int PE_GT_ARC_1960_TO_WGS_1984 = 1122;
        public const int PE_GT_BATAVIA_TO_WGS_1984 = 1123;
        public const int PE_GT_BERMUDA_1957_TO_WGS_1984 = 1124;
        public const int PE_GT_BOGOTA_TO_WGS_1984 = 1125;
        public const int PE_GT_BUKIT_RIMPAH_TO_WGS_1984 = 1126;
        public const int PE_GT_CAMPO_INCHAUSPE_TO_WGS_1984 = 1127;
        public const int PE_GT_CAPE_TO_WGS_1984_1 = 1128;
        public const int PE_GT_CAPE_TO_WGS_1984_2 = 1129;
        public const int PE_GT_CARTHAGE_TO_WGS_1984 = 1130;
        public const int PE_GT_CHUA_TO_WGS_1984 = 1131;
        public const int PE_GT_CORREGO_ALEGRE_TO_WGS_1984 = 1132;
        /// <summary>
        /// ED_1950_TO_WGS_1984 _1 to _8 take 1133 to 1140, that is 1132 plus the suffix. The same
        /// sum would put _9 at 1141, but that value belongs to ED_1950_ED77_TO_WGS_1984_2, and _9
        /// itself is 108275.
        /// </summary>
        public const int PE_GT_ED_1950_TO_WGS_1984_1 = 1133;
        public const int PE_GT_ED_1950_TO_WGS_1984_2 = 1134;
        public const int PE_GT_ED_1950_TO_WGS_1984_3 = 1135;
        public const int PE_GT_ED_1950_TO_WGS_1984_4 = 1136;
        public const int PE_GT_ED_1950_TO_WGS_1984_5 = 1137;
        public const int PE_GT_ED_1950_TO_WGS_1984_6 = 1138;
        public const int PE_GT_ED_1950_TO_WGS_1984_7 = 1139;
        public const int PE_GT_ED_1950_TO_WGS_1984_8 = 1140;
        public const int PE_GT_ED_1950_ED77_TO_WGS_1984_2 = 1141;
        /// <summary>
        /// The sum 1132 plus the suffix holds again for _10 to _13, giving 1142 to 1145; _13 gives
        /// 1145. It stops there, since _16 is 1245 and _17 is 1275.
        /// </summary>
        public const int PE_GT_ED_1950_TO_WGS_1984_10 = 1142;
        public const int PE_GT_ED_1950_TO_WGS_1984_11 = 1143;
        public const int PE_GT_ED_1950_TO_WGS_1984_12 = 1144;
        public const int PE_GT_ED_1950_TO_WGS_1984_13 = 1145;
        public const int PE_GT_ED_1987_TO_WGS_1984_1 = 1146;
        /// <summary>
        /// ED_1950_TO_ED_1987_2 (1147) sits one above ED_1987_TO_WGS_1984_1 (1146).
        /// ED_1987_TO_WGS_1984_2 is 108856 and ED_1987_TO_ETRS_1989_1 is 4078, so the ED_1987 names
        /// are far apart in value.
        /// </summary>
        public const int PE_GT_ED_1950_TO_ED_1987_2 = 1147;
        public const int PE_GT_EGYPT_1907_TO_WGS_1984 = 1148;
        public const int PE_GT_ETRS_1989_TO_WGS_1984 = 1149;
        public const int PE_GT_GDA_1994_TO_WGS_1984 = 1150;
        public const int PE_GT_NZGD_1949_TO_WGS_1984 = 1151;
        public const int PE_GT_HU_TZU_SHAN_TO_WGS_1984 = 1152;
        public const int PE_GT_INDIAN_1954_TO_WGS_1984 = 1153;
        public const int PE_GT_INDIAN_1975_TO_WGS_1984 = 1154;
        public const int PE_GT_KALIANPUR_1937_TO_WGS_1984_1 = 1155;
        public const int PE_GT_KALIANPUR_1975_TO_WGS_1984_1 = 1156;
        public const int PE_GT_KANDAWALA_TO_WGS_1984 = 1157;
        public const int PE_GT_KERTAU_TO_WGS_1984 = 1158;
        public const int PE_GT_LEIGON_TO_WGS_1984 = 1159;
        public const int PE_GT_LIBERIA_1964_TO_WGS_1984 = 1160;
        public const int PE_GT_LUZON_1911_TO_WGS_1984_1 = 1161;
        public const int PE_GT_LUZON_1911_TO_WGS_1984_2 = 1162;
        public const int PE_GT_MPORALOKO_TO_WGS_1984 = 1163;
        public const int PE_GT_MAHE_1971_TO_WGS_1984 = 1164;
        public const int PE_GT_MASSAWA_TO_WGS_1984 = 1165;
        public const int PE_GT_MERCHICH_TO_WGS_1984 = 1166;
        public const int PE_GT_MINNA_TO_WGS_1984_1 = 1167;
        public const int PE_GT_MINNA_TO_WGS_1984_2 = 1168;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984 = 1169;
        /// <summary>
        /// NAD_1927_TO_WGS_1984 _1 to _18 fill 1170 to 1187, so the value is 1169 plus the suffix;
        /// _18 gives 1187. Later suffixes break the sum: _21 is 1249, _30 is 1530, _34 (1692) sits
        /// below _33 (1693), and _87 (15699) sits below _79_CONUS (15851).
        /// </summary>
        public const int PE_GT_NAD_1927_TO_WGS_1984_1 = 1170;
        public const int PE_GT_NAD_1927_TO_WGS_1984_2 = 1171;
        public const int PE_GT_NAD_1927_TO_WGS_1984_3 = 1172;
        public const int PE_GT_NAD_1927_TO_WGS_1984_4 = 1173;
        public const int PE_GT_NAD_1927_TO_WGS_1984_5 = 1174;
        public const int PE_GT_NAD_1927_TO_WGS_1984_6 = 1175;
        public const int PE_GT_NAD_1927_TO_WGS_1984_7 = 1176;
        public const int PE_GT_NAD_1927_TO_WGS_1984_8 = 1177;
        public const int PE_GT_NAD_1927_TO_WGS_1984_9 = 1178;
        public const int PE_GT_NAD_1927_TO_WGS_1984_10 = 1179;
        public const int PE_GT_NAD_1927_TO_WGS_1984_11 = 1180;
        public const int PE_GT_NAD_1927_TO_WGS_1984_12 = 1181;
        public const int PE_GT_NAD_1927_TO_WGS_1984_13 = 1182;
        public const int PE_GT_NAD_1927_TO_WGS_1984_14 = 1183;
        public const int PE_GT_NAD_1927_TO_WGS_1984_15 = 1184;
        public const int PE_GT_NAD_1927_TO_WGS_1984_16 = 1185;
        public const int PE_GT_NAD_1927_TO_WGS_1984_17 = 1186;
        public const int PE_GT_NAD_1927_TO_WGS_1984_18 = 1187;
        /// <summary>
        /// NAD_1983_TO_WGS_1984 suffixes rise with value but not evenly: _1 1188, _2 1251, _3 1252,
        /// _4 1308, _5 1515, _6 1696, _7 1697, _8 1702.
        /// </summary>
        public const int PE_GT_NAD_1983_TO_WGS_1984_1 = 1188;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_1 = 1189;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_2 = 1190;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_3 = 1191;
        public const int PE_GT_NAPARIMA_1972_TO_WGS_1984 = 1192;
        public const int PE_GT_NTF_TO_WGS_1984 = 1193;
        /// <summary>
        /// MGI_TO_WGS_1984_8 holds 1194, while the plain MGI_TO_WGS_1984 holds 1306 and _2 holds
        /// 8415. The MGI names take 1024, 1194, 1306, 1618 to 1621, 1757, 1785, 1786, 1794, 1795,
        /// 8263 and 8415; MGI_1901 is a different name with its own run from 3914.
        /// </summary>
        public const int PE_GT_MGI_TO_WGS_1984_8 = 1194;
        /// <summary>
        /// OSGB_1936_TO_WGS_1984 _1 to _5 fill 1195 to 1199 (1194 plus the suffix). The family also
        /// has _7 at 5339, _PETROL at 1314 and _NGA_7PAR at 108336, and OSGB_1936_TO_ETRS_1989_1 at
        /// 5338 with OSGB_1936_TO_ED_1950_UKOOA at 1315.
        /// </summary>
        public const int PE_GT_OSGB_1936_TO_WGS_1984_1 = 1195;
        public const int PE_GT_OSGB_1936_TO_WGS_1984_2 = 1196;
        public const int PE_GT_OSGB_1936_TO_WGS_1984_3 = 1197;
        public const int PE_GT_OSGB_1936_TO_WGS_1984_4 = 1198;
        public const int PE_GT_OSGB_1936_TO_WGS_1984_5 = 1199;
        public const int PE_GT_POINTE_NOIRE_TO_WGS_1984 = 1200;
        /// <summary>
        /// PSAD_1956_TO_WGS_1984 _1 to _9 fill 1201 to 1209, so the value is 1200 plus the suffix;
        /// _5 gives 1205.
        /// </summary>
        public const int PE_GT_PSAD_1956_TO_WGS_1984_1 = 1201;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_2 = 1202;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_3 = 1203;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_4 = 1204;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_5 = 1205;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_6 = 1206;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_7 = 1207;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_8 = 1208;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_9 = 1209;
        public const int PE_GT_POSGAR_1994_TO_WGS_1984_1 = 1210;
        /// <summary>
        /// No member holds 1211 to 1224, so SAPPER_HILL_1943_TO_WGS_1984 at 1225 follows
        /// POSGAR_1994_TO_WGS_1984_1 at 1210 directly.
        /// </summary>
        public const int PE_GT_SAPPER_HILL_1943_TO_WGS_1984 = 1225;
        public const int PE_GT_SCHWARZECK_TO_WGS_1984 = 1226;
        public const int PE_GT_TANANARIVE_1925_TO_WGS_1984 = 1227;
        public const int PE_GT_TIMBALAI_1948_TO_WGS_1984 = 1228;
        public const int PE_GT_TM65_TO_WGS_1984 = 1229;
        /// <summary>
        /// TOKYO_TO_WGS_1984 _1 to _4 take 1230 to 1233 (1229 plus the suffix). The other TOKYO
        /// names end in _5 (1305), _108 (15484), _2001 (108106) and _NTV2 (108109); the numbers 108
        /// and 2001 in those names do not match their values.
        /// </summary>
        public const int PE_GT_TOKYO_TO_WGS_1984_1 = 1230;
        public const int PE_GT_TOKYO_TO_WGS_1984_2 = 1231;
        public const int PE_GT_TOKYO_TO_WGS_1984_3 = 1232;
        public const int PE_GT_TOKYO_TO_WGS_1984_4 = 1233;
        public const int PE_GT_YACARE_TO_WGS_1984 = 1234;
        public const int PE_GT_ZANDERIJ_TO_WGS_1984 = 1235;
        public const int PE_GT_AGD_1984_TO_WGS_1984_2 = 1236;
        /// <summary>
        /// The WGS_1972 names split the path into steps, each with its own value:
        /// WGS_1972_TO_WGS_1984 _1 and _2, WGS_1972_BE_TO_WGS_1972_1 and WGS_1972_BE_TO_WGS_1984_1.
        /// </summary>
        public const int PE_GT_WGS_1972_TO_WGS_1984_1 = 1237;
        public const int PE_GT_WGS_1972_TO_WGS_1984_2 = 1238;
        public const int PE_GT_WGS_1972_BE_TO_WGS_1972_1 = 1239;
        public const int PE_GT_WGS_1972_BE_TO_WGS_1984_1 = 1240;
        /// <summary>
        /// The NAD_1927_TO_NAD_1983 names mostly end in words: NADCON 1241, AK 1243, NTV2_CANADA
        /// 1313 and PRVI 108003. The only plain numeric suffix among them is _6 at 1573.
        /// </summary>
        public const int PE_GT_NAD_1927_TO_NAD_1983_NADCON = 1241;
        public const int PE_GT_HUNGARIAN_1972_TO_WGS_1984_4 = 1242;
        public const int PE_GT_NAD_1927_TO_NAD_1983_AK = 1243;
        /// <summary>
        /// PZ_1990 names appear as both target and source: PZ_1990_TO_WGS_1984_GOST 1244,
        /// PZ_1990_TO_WGS_1984_1 15843, PULKOVO_1995_TO_PZ_1990_GOST 1257 and
        /// PULKOVO_1942_TO_PZ_1990_1 15844.
        /// </summary>
        public const int PE_GT_PZ_1990_TO_WGS_1984_GOST = 1244;
        public const int PE_GT_ED_1950_TO_WGS_1984_16 = 1245;
        public const int PE_GT_HERAT_NORTH_TO_WGS_1984 = 1246;
        public const int PE_GT_KALIANPUR_1962_TO_WGS_1984_1 = 1247;
        public const int PE_GT_INDONESIAN_1974_TO_WGS_1984 = 1248;
        public const int PE_GT_NAD_1927_TO_WGS_1984_21 = 1249;
        public const int PE_GT_NAD_1927_TO_WGS_1984_22 = 1250;
        public const int PE_GT_NAD_1983_TO_WGS_1984_2 = 1251;
        public const int PE_GT_NAD_1983_TO_WGS_1984_3 = 1252;
        public const int PE_GT_NORD_SAHARA_1959_TO_WGS_1984 = 1253;
        /// <summary>
        /// PULKOVO_1942_TO_WGS_1984 without a suffix is 1254. Suffixed members are _2 1679, _3 to
        /// _9 at 1287 to 1293 (1284 plus the suffix), _10 1303, _12 1334, _13 to _15 at 1807 to
        /// 1809, _16 15865, _17 1267 and _20 5044; _17 has a lower value than _3.
        /// </summary>
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984 = 1254;
        public const int PE_GT_NORD_SAHARA_1959_TO_WGS_1984_2 = 1255;
        public const int PE_GT_FAHUD_TO_WGS_1984 = 1256;
        public const int PE_GT_PULKOVO_1995_TO_PZ_1990_GOST = 1257;
        /// <summary>
        /// Names of the form X_PLACE_TO_X, such as MAKASSAR_JAKARTA_TO_MAKASSAR, lead from a longer
        /// name to the same name without its second word. Here they hold 1260, 1262, 1264, 1265 and
        /// 1266; no member holds 1261 or 1263. More such names appear at 1755 to 1765, 1881 to
        /// 1884, 1991, 5238 and 8171.
        /// </summary>
        public const int PE_GT_MAKASSAR_JAKARTA_TO_MAKASSAR = 1260;
        public const int PE_GT_MONTE_MARIO_ROME_TO_MONTE_MARIO = 1262;
        public const int PE_GT_BELGE_1950_BRUSSELS_TO_BELGE_1950 = 1264;
        public const int PE_GT_TANANARIVE_1925_PARIS_TO_TANANARIVE_1925 = 1265;
        public const int PE_GT_VOIROL_1875_PARIS_TO_VOIROL_1875 = 1266;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_17 = 1267;
        public const int PE_GT_SCHWARZECK_TO_WGS_1984_2 = 1271;
        public const int PE_GT_GGRS_1987_TO_WGS_1984 = 1272;
        /// <summary>
        /// PULKOVO_1942_TO_LKS_1994 (1274) and LKS_1994_TO_WGS_1984 (1283) form two steps;
        /// LKS_1992_TO_WGS_1984_1 at 1958 is a different name whose year differs by two.
        /// </summary>
        public const int PE_GT_PULKOVO_1942_TO_LKS_1994 = 1274;
        public const int PE_GT_ED_1950_TO_WGS_1984_17 = 1275;
        public const int PE_GT_NTF_TO_ED_1950 = 1276;
        public const int PE_GT_NTF_TO_WGS_1972 = 1277;
        /// <summary>
        /// AGD_1966_TO_GDA_1994 without a suffix is 1278. The family also holds _2 to _4 at 1458 to
        /// 1460, _8 to _10 at 1594 to 1596, _11_NTV2 at 1803, _12 at 15979, and word-suffixed
        /// NTV2_VICTORIA 1464, NTV2_TASMANIA 1506 and NTV2_NORTH_TERR 1507.
        /// </summary>
        public const int PE_GT_AGD_1966_TO_GDA_1994 = 1278;
        /// <summary>
        /// AGD_1984_TO_GDA_1994 holds 1279 with _2 at 1280, _3 at 1559, _4 at 1593, _5_NTV2 at 1804
        /// and NTV2_QUEENSLAND at 108453; the closing block adds one more name for 1593.
        /// </summary>
        public const int PE_GT_AGD_1984_TO_GDA_1994 = 1279;
        public const int PE_GT_AGD_1984_TO_GDA_1994_2 = 1280;
        public const int PE_GT_PULKOVO_1995_TO_WGS_1984_1 = 1281;
        public const int PE_GT_SAMBOJA_TO_WGS_1984 = 1282;
        public const int PE_GT_LKS_1994_TO_WGS_1984 = 1283;
        public const int PE_GT_ARC_1960_TO_WGS_1984_2 = 1284;
        public const int PE_GT_ARC_1960_TO_WGS_1984_3 = 1285;
        public const int PE_GT_SEGORA_TO_WGS_1984 = 1286;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_3 = 1287;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_4 = 1288;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_5 = 1289;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_6 = 1290;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_7 = 1291;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_8 = 1292;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_9 = 1293;
        public const int PE_GT_VOIROL_1875_TO_WGS_1984 = 1294;
        /// <summary>
        /// RGNC_1991_93_TO_NEA74_NOUMEA_4_NTV2 (1295) and RGNC_1991_TO_NEA74_NOUMEA_NTV2 (108472)
        /// differ only by _93 and _4 in their names, yet hold different values, so the two cannot
        /// be swapped.
        /// </summary>
        public const int PE_GT_RGNC_1991_93_TO_NEA74_NOUMEA_4_NTV2 = 1295;
        public const int PE_GT_TRINIDAD_1903_TO_WGS_1984 = 1296;
        /// <summary>
        /// TETE_TO_MOZNET _1 to _5 fill 1297 to 1301 (1296 plus the suffix), and MOZNET_TO_WGS_1984
        /// follows at 1302. The direct TETE_TO_WGS_1984 _1 to _5 sit at 1683 to 1687, that is 1682
        /// plus the suffix.
        /// </summary>
        public const int PE_GT_TETE_TO_MOZNET_1 = 1297;
        public const int PE_GT_TETE_TO_MOZNET_2 = 1298;
        public const int PE_GT_TETE_TO_MOZNET_3 = 1299;
        public const int PE_GT_TETE_TO_MOZNET_4 = 1300;
        public const int PE_GT_TETE_TO_MOZNET_5 = 1301;
        public const int PE_GT_MOZNET_TO_WGS_1984 = 1302;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_10 = 1303;
        public const int PE_GT_INDIAN_1975_TO_WGS_1984_2 = 1304;
        public const int PE_GT_TOKYO_TO_WGS_1984_5 = 1305;
        public const int PE_GT_MGI_TO_WGS_1984 = 1306;
        public const int PE_GT_NAPARIMA_1972_TO_WGS_1984_3 = 1307;
        public const int PE_GT_NAD_1983_TO_WGS_1984_4 = 1308;
        /// <summary>
        /// DHDN_TO_ETRS_1989 without a suffix is 1309; its numbered siblings sit at 1776 to 1782
        /// and 15948. DHDN_TO_WGS_1984 holds _1 1673, _2 1777, _3 15869 and _4 15949, which differ
        /// from _3X to _7X at 108206 to 108210, so _3 and _3X are not the same value.
        /// </summary>
        public const int PE_GT_DHDN_TO_ETRS_1989 = 1309;
        public const int PE_GT_PULKOVO_1942_TO_ETRS_1989 = 1310;
        public const int PE_GT_ED_1950_TO_WGS_1984_18 = 1311;
        public const int PE_GT_NAD_1927_TO_NAD_1983_NTV2_CANADA = 1313;
        public const int PE_GT_OSGB_1936_TO_WGS_1984_PETROL = 1314;
        public const int PE_GT_OSGB_1936_TO_ED_1950_UKOOA = 1315;
        public const int PE_GT_MANOCA_TO_WGS_1984_1 = 1316;
        /// <summary>
        /// CAMACUPA_TO_WGS_1972_BE_1 at 1317 is followed by CAMACUPA_TO_WGS_1984 _1 to _10 at 1318
        /// to 1327, so for that run the value is 1317 plus the suffix; _10 gives 1327.
        /// </summary>
        public const int PE_GT_CAMACUPA_TO_WGS_1972_BE_1 = 1317;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_1 = 1318;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_2 = 1319;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_3 = 1320;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_4 = 1321;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_5 = 1322;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_6 = 1323;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_7 = 1324;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_8 = 1325;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_9 = 1326;
        public const int PE_GT_CAMACUPA_TO_WGS_1984_10 = 1327;
        /// <summary>
        /// MALONGO_1987 reaches WGS_1984 both in two steps, through MALONGO_1987_TO_MHAST_1 (1328)
        /// and MHAST_TO_WGS_1984_1 (1329), and directly through MALONGO_1987_TO_WGS_1984_1 (1330),
        /// _2 (1557) and _3 (15791).
        /// </summary>
        public const int PE_GT_MALONGO_1987_TO_MHAST_1 = 1328;
        public const int PE_GT_MHAST_TO_WGS_1984_1 = 1329;
        public const int PE_GT_MALONGO_1987_TO_WGS_1984_1 = 1330;
        /// <summary>
        /// The ESTONIA_1992 names hold 1331 (ETRS_1989), 1332 (from PULKOVO_1942), 1333 (WGS_1984)
        /// and 108194 (ETRF_1989); ESTONIA_1997 and ESTONIA_1937 are other names with their own
        /// values.
        /// </summary>
        public const int PE_GT_ESTONIA_1992_TO_ETRS_1989 = 1331;
        public const int PE_GT_PULKOVO_1942_TO_ESTONIA_1992 = 1332;
        public const int PE_GT_ESTONIA_1992_TO_WGS_1984 = 1333;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_12 = 1334;
        /// <summary>
        /// No member holds 1335 to 1436. RT90 names appear in both directions: RT90_TO_ETRS_1989_1
        /// 1437, RT90_TO_WGS_1984 1680, RT90_TO_ETRS_1989_2 1787, RT90_TO_SWEREF99_1 1895,
        /// RT90_TO_WGS_1984_2 1896, and SWEREF99_TO_RT90 and WGS_1984_TO_RT90 at 108212 and 108213.
        /// </summary>
        public const int PE_GT_RT90_TO_ETRS_1989_1 = 1437;
        public const int PE_GT_FAHUD_TO_WGS_1984_2 = 1438;
        public const int PE_GT_PDO_1993_TO_WGS_1984 = 1439;
        public const int PE_GT_ED_1950_TO_WGS_1984_19 = 1440;
        /// <summary>
        /// Values 1441 to 1447 each hold one name with the target WGS_1984. ANTIGUA_1943 and
        /// ST_KITTS_1955 have second values, 15811 (ending _NGA) and 15750 (ending _2).
        /// </summary>
        public const int PE_GT_ANTIGUA_1943_TO_WGS_1984 = 1441;
        public const int PE_GT_DOMINICA_1945_TO_WGS_1984 = 1442;
        public const int PE_GT_GRENADA_1953_TO_WGS_1984 = 1443;
        public const int PE_GT_MONTSERRAT_1958_TO_WGS_1984 = 1444;
        public const int PE_GT_ST_KITTS_1955_TO_WGS_1984 = 1445;
        public const int PE_GT_ST_LUCIA_1955_TO_WGS_1984 = 1446;
        public const int PE_GT_ANGUILLA_1957_TO_WGS_1984_1 = 1447;
        /// <summary>
        /// HUNGARIAN_1972 suffixes do not follow value: WGS_1984_4 is 1242 and _3 is 1448, both
        /// below _1 (1830) and _2 (1831). The ETRS_1989 names are _2 at 1449 and _1 at 1829, and
        /// ETRF_1989_1 is 108196.
        /// </summary>
        public const int PE_GT_HUNGARIAN_1972_TO_WGS_1984_3 = 1448;
        public const int PE_GT_HUNGARIAN_1972_TO_ETRS_1989_2 = 1449;
        /// <summary>
        /// No member holds 1450 to 1453. OLD_HAWAIIAN, ST_LAWRENCE, ST_PAUL and ST_GEORGE each map
        /// to NAD_1983 at 1454 to 1457, and ST_GEORGE, ST_LAWRENCE and ST_PAUL also have
        /// _TO_WGS_1984_1 values at 1698 to 1700.
        /// </summary>
        public const int PE_GT_OLD_HAWAIIAN_TO_NAD_1983 = 1454;
        public const int PE_GT_ST_LAWRENCE_TO_NAD_1983 = 1455;
        public const int PE_GT_ST_PAUL_TO_NAD_1983 = 1456;
        public const int PE_GT_ST_GEORGE_TO_NAD_1983 = 1457;
        public const int PE_GT_AGD_1966_TO_GDA_1994_2 = 1458;
        public const int PE_GT_AGD_1966_TO_GDA_1994_3 = 1459;
        public const int PE_GT_AGD_1966_TO_GDA_1994_4 = 1460;
        public const int PE_GT_PUERTO_RICO_TO_NAD_1983 = 1461;
        public const int PE_GT_NAD_1927_DEF_1976_TO_NAD_1983_NTV2_ONTARIO = 1463;
        public const int PE_GT_AGD_1966_TO_GDA_1994_NTV2_VICTORIA = 1464;
        public const int PE_GT_LOCODJO_1965_TO_WGS_1984 = 1469;
        public const int PE_GT_ABIDJAN_1987_TO_WGS_1984 = 1470;
        public const int PE_GT_NAD_1983_CSRS_TO_WGS_1984 = 1473;
        /// <summary>
        /// NAD_1983_TO_HARN names with a two-letter ending fill 1474 to 1503 without a break.
        /// Others of the same form sit at 1520 to 1526, 1553, 1554, 1704 to 1707, 15834, 15836,
        /// 15838, 108291 and 108298; no member holds 15835 or 15837.
        /// </summary>
        public const int PE_GT_NAD_1983_TO_HARN_AL = 1474;
        public const int PE_GT_NAD_1983_TO_HARN_AZ = 1475;
        public const int PE_GT_NAD_1983_TO_HARN_CN = 1476;
        public const int PE_GT_NAD_1983_TO_HARN_CS = 1477;
        public const int PE_GT_NAD_1983_TO_HARN_CO = 1478;
        public const int PE_GT_NAD_1983_TO_HARN_GA = 1479;
        public const int PE_GT_NAD_1983_TO_HARN_FL = 1480;
        public const int PE_GT_NAD_1983_TO_HARN_EM = 1481;
        public const int PE_GT_NAD_1983_TO_HARN_WM = 1482;
        public const int PE_GT_NAD_1983_TO_HARN_KY = 1483;
        public const int PE_GT_NAD_1983_TO_HARN_LA = 1484;
        public const int PE_GT_NAD_1983_TO_HARN_MD = 1485;
        public const int PE_GT_NAD_1983_TO_HARN_ME = 1486;
        public const int PE_GT_NAD_1983_TO_HARN_MI = 1487;
        public const int PE_GT_NAD_1983_TO_HARN_MS = 1488;
        public const int PE_GT_NAD_1983_TO_HARN_NB = 1489;
        public const int PE_GT_NAD_1983_TO_HARN_NE = 1490;
        public const int PE_GT_NAD_1983_TO_HARN_NM = 1491;
        public const int PE_GT_NAD_1983_TO_HARN_NY = 1492;
        public const int PE_GT_NAD_1983_TO_HARN_ND = 1493;
        public const int PE_GT_NAD_1983_TO_HARN_OK = 1494;
        public const int PE_GT_NAD_1983_TO_HARN_PV = 1495;
        public const int PE_GT_NAD_1983_TO_HARN_SD = 1496;
        public const int PE_GT_NAD_1983_TO_HARN_TN = 1497;
        public const int PE_GT_NAD_1983_TO_HARN_ET = 1498;
        public const int PE_GT_NAD_1983_TO_HARN_WT = 1499;
        public const int PE_GT_NAD_1983_TO_HARN_VA = 1500;
        public const int PE_GT_NAD_1983_TO_HARN_WO = 1501;
        public const int PE_GT_NAD_1983_TO_HARN_WI = 1502;
        public const int PE_GT_NAD_1983_TO_HARN_WY = 1503;
        /// <summary>
        /// CAPE reaches WGS_1984 in two steps, CAPE_TO_HARTEBEESTHOEK94 (1504) and
        /// HARTEBEESTHOEK94_TO_WGS_1984 (1505), as well as directly through CAPE_TO_WGS_1984_1 and
        /// _2 at 1128 and 1129.
        /// </summary>
        public const int PE_GT_CAPE_TO_HARTEBEESTHOEK94 = 1504;
        public const int PE_GT_HARTEBEESTHOEK94_TO_WGS_1984 = 1505;
        public const int PE_GT_AGD_1966_TO_GDA_1994_NTV2_TASMANIA = 1506;
        public const int PE_GT_AGD_1966_TO_GDA_1994_NTV2_NORTH_TERR = 1507;
        /// <summary>
        /// No member holds 1508 or 1510. The CH1903 names take 1509, 1511, 1646, 1647, 1676, 1753,
        /// 1766 and 15486, and BERN_1898_BERN_TO_CH1903 at 1765 feeds into them; CH1903 and
        /// CH1903_PLUS are different names with separate values.
        /// </summary>
        public const int PE_GT_CH1903_PLUS_TO_CHTRF_1995 = 1509;
        public const int PE_GT_CHTRF_1995_TO_WGS_1984 = 1511;
        public const int PE_GT_RASSADIRAN_TO_WGS_1984 = 1512;
        public const int PE_GT_FD_1958_TO_WGS_1984 = 1513;
        /// <summary>
        /// ED_1950_ED77_TO_WGS_1984 without a suffix is 1514, while _2 is 1141, _3 to _5 are 1856
        /// to 1858 and _6 is 15745.
        /// </summary>
        public const int PE_GT_ED_1950_ED77_TO_WGS_1984 = 1514;
        public const int PE_GT_NAD_1983_TO_WGS_1984_5 = 1515;
        public const int PE_GT_LA_CANOA_TO_WGS_1984 = 1516;
        public const int PE_GT_CONAKRY_1905_TO_WGS_1984 = 1517;
        public const int PE_GT_DABOLA_1981_TO_WGS_1984 = 1518;
        public const int PE_GT_NAD_1983_TO_HARN_HI = 1520;
        public const int PE_GT_NAD_1983_TO_HARN_IN = 1521;
        public const int PE_GT_NAD_1983_TO_HARN_KS = 1522;
        public const int PE_GT_NAD_1983_TO_HARN_NV = 1523;
        public const int PE_GT_NAD_1983_TO_HARN_OH = 1524;
        public const int PE_GT_NAD_1983_TO_HARN_UT = 1525;
        public const int PE_GT_NAD_1983_TO_HARN_WV = 1526;
        /// <summary>
        /// CHOS_MALAL_1914 reaches CAMPO_INCHAUSPE at 1528 and WGS_1984 directly at 8517;
        /// CAMPO_INCHAUSPE itself has WGS_1984 values 1127 and 1527 and
        /// CAMPO_INCHAUSPE_TO_POSGAR_1994_1 at 15782.
        /// </summary>
        public const int PE_GT_CAMPO_INCHAUSPE_TO_WGS_1984_2 = 1527;
        public const int PE_GT_CHOS_MALAL_1914_TO_CAMPO_INCHAUSPE = 1528;
        public const int PE_GT_HITO_XVIII_1963_TO_WGS_1984 = 1529;
        public const int PE_GT_NAD_1927_TO_WGS_1984_30 = 1530;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_4 = 1531;
        public const int PE_GT_MPORALOKO_TO_WGS_1984_2 = 1532;
        public const int PE_GT_KALIANPUR_1937_TO_WGS_1984_2 = 1533;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_5 = 1536;
        public const int PE_GT_INDIAN_1975_TO_WGS_1984_3 = 1537;
        public const int PE_GT_CARTHAGE_TO_WGS_1984_2 = 1538;
        /// <summary>
        /// SOUTH_YEMEN reaches WGS_1984 either through YEMEN_NGN_1996 (1539, then 1540) or directly
        /// through SOUTH_YEMEN_TO_WGS_1984_1 at 1682.
        /// </summary>
        public const int PE_GT_SOUTH_YEMEN_TO_YEMEN_NGN_1996 = 1539;
        public const int PE_GT_YEMEN_NGN_1996_TO_WGS_1984 = 1540;
        /// <summary>
        /// INDIAN_1960 holds WGS_1972_BE at 1541, WGS_1984_2 at 1542 and _3 at 1543, while _1 sits
        /// much higher at 8532.
        /// </summary>
        public const int PE_GT_INDIAN_1960_TO_WGS_1972_BE = 1541;
        public const int PE_GT_INDIAN_1960_TO_WGS_1984_2 = 1542;
        public const int PE_GT_INDIAN_1960_TO_WGS_1984_3 = 1543;
        public const int PE_GT_HANOI_1972_TO_WGS_1984 = 1544;
        public const int PE_GT_EGYPT_1907_TO_WGS_1972 = 1545;
        public const int PE_GT_EGYPT_1907_TO_WGS_1984_3 = 1546;
        public const int PE_GT_BISSAU_TO_WGS_1984 = 1547;
        /// <summary>
        /// No member holds 1548 or 1549. ARATU_TO_WGS_1984 _2 to _4 fill 1550 to 1552 (1548 plus
        /// the suffix), and the rest of the family is spread from 5051 to 15754.
        /// </summary>
        public const int PE_GT_ARATU_TO_WGS_1984_2 = 1550;
        public const int PE_GT_ARATU_TO_WGS_1984_3 = 1551;
        public const int PE_GT_ARATU_TO_WGS_1984_4 = 1552;
        public const int PE_GT_NAD_1983_TO_HARN_IL = 1553;
        public const int PE_GT_NAD_1983_TO_HARN_NJ = 1554;
        public const int PE_GT_NAPARIMA_1955_TO_WGS_1984_2 = 1555;
        public const int PE_GT_NAPARIMA_1955_TO_WGS_1984_3 = 1556;
        public const int PE_GT_MALONGO_1987_TO_WGS_1984_2 = 1557;
        /// <summary>
        /// KOREAN_1995 (1558), KOREAN_1985 (5189, 5191) and KOREA_2000 (15831) differ in their
        /// names by a digit or a few letters and hold unrelated values.
        /// </summary>
        public const int PE_GT_KOREAN_1995_TO_WGS_1984_1 = 1558;
        public const int PE_GT_AGD_1984_TO_GDA_1994_3 = 1559;
        public const int PE_GT_NORD_SAHARA_1959_TO_WGS_1972_BE = 1560;
        /// <summary>
        /// QATAR_1974_TO_WGS_1984 _1 to _3 fill 1561 to 1563 (1560 plus the suffix); the closing
        /// block adds another name for 1561.
        /// </summary>
        public const int PE_GT_QATAR_1974_TO_WGS_1984_1 = 1561;
        public const int PE_GT_QATAR_1974_TO_WGS_1984_2 = 1562;
        public const int PE_GT_QATAR_1974_TO_WGS_1984_3 = 1563;
        /// <summary>
        /// NZGD_1949_TO_WGS_1984 holds 1151, with _2 at 1564, _3_NTV2 at 1670 and _4 at 15975.
        /// NZGD_1949_TO_NZGD_2000 holds _1 at 1566, _3 at 1568 and _2 at 1701, so _2 is higher than
        /// _3, and no member holds 1567.
        /// </summary>
        public const int PE_GT_NZGD_1949_TO_WGS_1984_2 = 1564;
        public const int PE_GT_NZGD_2000_TO_WGS_1984_1 = 1565;
        public const int PE_GT_NZGD_1949_TO_NZGD_2000_1 = 1566;
        public const int PE_GT_NZGD_1949_TO_NZGD_2000_3 = 1568;
        public const int PE_GT_ACCRA_TO_WGS_1984 = 1569;
        public const int PE_GT_ACCRA_TO_WGS_1972_BE = 1570;
        public const int PE_GT_NAD_1927_TO_NAD_1983_6 = 1573;
        public const int PE_GT_NAD_1927_CGQ77_TO_NAD_1983_2 = 1575;
        public const int PE_GT_SAMOA_1962_TO_WGS_1984 = 1577;
        public const int PE_GT_SAMOA_1962_TO_HARN_WS = 1578;
        public const int PE_GT_SAMOA_1962_TO_HARN_ES = 1579;
        public const int PE_GT_NAD_1983_HARN_TO_WGS_1984 = 1580;
        public const int PE_GT_SIRGAS_TO_WGS_1984_1 = 1581;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_10 = 1582;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_11 = 1583;
        /// <summary>
        /// No member holds 1585. DEIR_EZ_ZOR holds WGS_1972_BE at 1584, WGS_1984_3 and _4 at 1586
        /// and 1587, and _2, _5 and _6 at 15741 to 15743.
        /// </summary>
        public const int PE_GT_DEIR_EZ_ZOR_TO_WGS_1972_BE = 1584;
        public const int PE_GT_DEIR_EZ_ZOR_TO_WGS_1984_3 = 1586;
        public const int PE_GT_DEIR_EZ_ZOR_TO_WGS_1984_4 = 1587;
        public const int PE_GT_ED_1950_TO_ETRS_1989_1 = 1588;
        /// <summary>
        /// No member holds 1589 or 1590. RGF_1993 has ETRS_1989_1 at 1591, WGS_1984_1 at 1671,
        /// NTF_NTV2 at 15958 and ETRF_1989_1 at 108199; NTF_TO_RGF_1993_1 (108130) and
        /// NTF_PARIS_TO_RGF_1993_1 (108102) lead into it.
        /// </summary>
        public const int PE_GT_RGF_1993_TO_ETRS_1989_1 = 1591;
        public const int PE_GT_TIMBALAI_1948_TO_WGS_1984_2 = 1592;
        public const int PE_GT_AGD_1984_TO_GDA_1994_4 = 1593;
        public const int PE_GT_AGD_1966_TO_GDA_1994_8 = 1594;
        public const int PE_GT_AGD_1966_TO_GDA_1994_9 = 1595;
        public const int PE_GT_AGD_1966_TO_GDA_1994_10 = 1596;
        public const int PE_GT_BOGOTA_TO_WGS_1984_2 = 1597;
        public const int PE_GT_POSGAR_TO_WGS_1984_1 = 1598;
        /// <summary>
        /// No member holds 1599 to 1608. BELGE_1972 holds WGS_1984_1 1609, _2 1610, ETRS_1989_1
        /// 1652, ETRS_1989_2 15928 and WGS_1984_3 15929.
        /// </summary>
        public const int PE_GT_BELGE_1972_TO_WGS_1984_1 = 1609;
        public const int PE_GT_BELGE_1972_TO_WGS_1984_2 = 1610;
        public const int PE_GT_IRENET95_TO_ETRS_1989 = 1611;
        public const int PE_GT_ED_1950_TO_WGS_1984_23 = 1612;
        public const int PE_GT_ED_1950_TO_WGS_1984_24 = 1613;
        public const int PE_GT_SIERRA_LEONE_1968_TO_WGS_1984 = 1614;
        public const int PE_GT_TIMBALAI_1948_TO_WGS_1984_3 = 1615;
        public const int PE_GT_PDO_1993_TO_WGS_1972 = 1616;
        public const int PE_GT_PDO_1993_TO_WGS_1984_3 = 1617;
        public const int PE_GT_MGI_TO_WGS_1984_3 = 1618;
        public const int PE_GT_MGI_TO_ETRS_1989_1 = 1619;
        public const int PE_GT_MGI_TO_ETRS_1989_2 = 1620;
        public const int PE_GT_MGI_TO_WGS_1984_4 = 1621;
        /// <summary>
        /// From 1622 to 1625 the S_JTSK names alternate ETRS_1989 and WGS_1984: ETRS_1, WGS_1,
        /// ETRS_2, WGS_2. S_JTSK's later values are ETRS_4 4827, ETRS_3 4829, WGS_4 4836 and WGS_5
        /// 5239, so _4 sits below _3.
        /// </summary>
        public const int PE_GT_S_JTSK_TO_ETRS_1989_1 = 1622;
        public const int PE_GT_S_JTSK_TO_WGS_1984_1 = 1623;
        public const int PE_GT_S_JTSK_TO_ETRS_1989_2 = 1624;
        public const int PE_GT_S_JTSK_TO_WGS_1984_2 = 1625;
        /// <summary>
        /// From 1626 to 1635, ED_1950_TO_ETRS_1989_n and ED_1950_TO_WGS_1984_m alternate, with m
        /// equal to n plus 21 and the ETRS value equal to 1618 plus twice n. For n = 6 this gives
        /// ETRS_1989_6 at 1630 and WGS_1984_27 at 1631.
        /// </summary>
        public const int PE_GT_ED_1950_TO_ETRS_1989_4 = 1626;
        public const int PE_GT_ED_1950_TO_WGS_1984_25 = 1627;
        public const int PE_GT_ED_1950_TO_ETRS_1989_5 = 1628;
        public const int PE_GT_ED_1950_TO_WGS_1984_26 = 1629;
        public const int PE_GT_ED_1950_TO_ETRS_1989_6 = 1630;
        public const int PE_GT_ED_1950_TO_WGS_1984_27 = 1631;
        public const int PE_GT_ED_1950_TO_ETRS_1989_7 = 1632;
        public const int PE_GT_ED_1950_TO_WGS_1984_28 = 1633;
        public const int PE_GT_ED_1950_TO_ETRS_1989_8 = 1634;
        public const int PE_GT_ED_1950_TO_WGS_1984_29 = 1635;
        /// <summary>
        /// From 1638 to 1664 most names come in pairs, an ETRS_1989 value followed by a WGS_1984
        /// value for the same source. The suffixes in a pair need not match, for example
        /// TM65_TO_ETRS_1989_1 (1640) pairs with TM65_TO_WGS_1984_2 (1641), and 1646, 1647 and 1650
        /// to 1652 stand alone.
        /// </summary>
        public const int PE_GT_KKJ_TO_ETRS_1989_1 = 1638;
        public const int PE_GT_KKJ_TO_WGS_1984_1 = 1639;
        public const int PE_GT_TM65_TO_ETRS_1989_1 = 1640;
        public const int PE_GT_TM65_TO_WGS_1984_2 = 1641;
        public const int PE_GT_LUXEMBOURG_1930_TO_ETRS_1989_1 = 1642;
        public const int PE_GT_LUXEMBOURG_1930_TO_WGS_1984_1 = 1643;
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_ETRS_1989_1 = 1644;
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_WGS_1984_1 = 1645;
        public const int PE_GT_CH1903_TO_ETRS_1989_1 = 1646;
        public const int PE_GT_CH1903_PLUS_TO_ETRS_1989_1 = 1647;
        public const int PE_GT_ESTONIA_1997_TO_ETRS_1989_1 = 1648;
        public const int PE_GT_ESTONIA_1997_TO_WGS_1984_1 = 1649;
        public const int PE_GT_ED_1950_TO_ETRS_1989_10 = 1650;
        public const int PE_GT_NTF_TO_ETRS_1989_1 = 1651;
        public const int PE_GT_BELGE_1972_TO_ETRS_1989_1 = 1652;
        public const int PE_GT_NGO_1948_TO_ETRS_1989_1 = 1653;
        public const int PE_GT_NGO_1948_TO_WGS_1984_1 = 1654;
        public const int PE_GT_LISBON_TO_ETRS_1989_1 = 1655;
        public const int PE_GT_LISBON_TO_WGS_1984_1 = 1656;
        /// <summary>
        /// DATUM_73_TO_WGS_1984_1_PRT2000 (1658) and DATUM_73_TO_WGS_1984_1 (108110) are separate
        /// values. DATUM_73 also holds WGS_3 1983, WGS_4 1987, WGS_2 108120, ETRS_3 1992,
        /// ETRS_1989_2009_3PAR 5036, _7PAR 5037, WGS_1984_2009_7PAR 108153 and _3PAR 108155.
        /// </summary>
        public const int PE_GT_DATUM_73_TO_ETRS_1989_1 = 1657;
        public const int PE_GT_DATUM_73_TO_WGS_1984_1_PRT2000 = 1658;
        public const int PE_GT_MONTE_MARIO_TO_ETRS_1989_1 = 1659;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_4 = 1660;
        public const int PE_GT_MONTE_MARIO_TO_ETRS_1989_2 = 1661;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_2 = 1662;
        public const int PE_GT_MONTE_MARIO_TO_ETRS_1989_3 = 1663;
        public const int PE_GT_MONTE_MARIO_TO_WGS_1984_3 = 1664;
        /// <summary>
        /// AGD_1966_TO_WGS_1984 without a suffix is 1108. _12 to _15 fill 1665 to 1668 (1653 plus
        /// the suffix); _17_NTV2 is 15786, below _16 at 15788, and _18 is 15980.
        /// </summary>
        public const int PE_GT_AGD_1966_TO_WGS_1984_12 = 1665;
        public const int PE_GT_AGD_1966_TO_WGS_1984_13 = 1666;
        public const int PE_GT_AGD_1966_TO_WGS_1984_14 = 1667;
        public const int PE_GT_AGD_1966_TO_WGS_1984_15 = 1668;
        public const int PE_GT_AGD_1984_TO_WGS_1984_7 = 1669;
        public const int PE_GT_NZGD_1949_TO_WGS_1984_3_NTV2 = 1670;
        public const int PE_GT_RGF_1993_TO_WGS_1984_1 = 1671;
        public const int PE_GT_AMERSFOORT_TO_WGS_1984_2 = 1672;
        public const int PE_GT_DHDN_TO_WGS_1984_1 = 1673;
        public const int PE_GT_PULKOVO_1942_ADJ_1983_TO_ETRS_1989_1 = 1674;
        public const int PE_GT_PULKOVO_1942_ADJ_1983_TO_WGS_1984_1 = 1675;
        public const int PE_GT_CH1903_PLUS_TO_WGS_1984_1 = 1676;
        public const int PE_GT_IRENET95_TO_WGS_1984_1 = 1678;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_2 = 1679;
        public const int PE_GT_RT90_TO_WGS_1984 = 1680;
        public const int PE_GT_SOUTH_YEMEN_TO_WGS_1984_1 = 1682;
        public const int PE_GT_TETE_TO_WGS_1984_1 = 1683;
        public const int PE_GT_TETE_TO_WGS_1984_2 = 1684;
        public const int PE_GT_TETE_TO_WGS_1984_3 = 1685;
        public const int PE_GT_TETE_TO_WGS_1984_4 = 1686;
        public const int PE_GT_TETE_TO_WGS_1984_5 = 1687;
        public const int PE_GT_ATS_1977_TO_WGS_1984_1 = 1688;
        public const int PE_GT_ATS_1977_TO_WGS_1984_2 = 1689;
        public const int PE_GT_NAD_1927_DEF_1976_TO_WGS_1984_1 = 1690;
        public const int PE_GT_NAD_1927_CGQ77_TO_WGS_1984_3 = 1691;
        /// <summary>
        /// NAD_1927_TO_WGS_1984_34 takes 1692, one below _33 at 1693.
        /// </summary>
        public const int PE_GT_NAD_1927_TO_WGS_1984_34 = 1692;
        public const int PE_GT_NAD_1927_TO_WGS_1984_33 = 1693;
        public const int PE_GT_SAMOA_1962_TO_WGS_1984_2 = 1694;
        public const int PE_GT_SAMOA_1962_TO_WGS_1984_3 = 1695;
        public const int PE_GT_NAD_1983_TO_WGS_1984_6 = 1696;
        public const int PE_GT_NAD_1983_TO_WGS_1984_7 = 1697;
        public const int PE_GT_ST_GEORGE_TO_WGS_1984_1 = 1698;
        public const int PE_GT_ST_LAWRENCE_TO_WGS_1984_1 = 1699;
        public const int PE_GT_ST_PAUL_TO_WGS_1984_1 = 1700;
        public const int PE_GT_NZGD_1949_TO_NZGD_2000_2 = 1701;
        public const int PE_GT_NAD_1983_TO_WGS_1984_8 = 1702;
        public const int PE_GT_NAD_1927_TO_WGS_1984_32 = 1703;
        public const int PE_GT_NAD_1983_TO_HARN_AR = 1704;
        public const int PE_GT_NAD_1983_TO_HARN_IA = 1705;
        public const int PE_GT_NAD_1983_TO_HARN_MN = 1706;
        public const int PE_GT_NAD_1983_TO_HARN_MO = 1707;
        /// <summary>
        /// The closing block gives 1751 a second name, AMERSFOORT_TO_ETRF_1989, so code that reads
        /// 1751 cannot tell which of the two names was used.
        /// </summary>
        public const int PE_GT_AMERSFOORT_TO_ETRS_1989 = 1751;
        public const int PE_GT_CH1903_TO_WGS_1984_1 = 1753;
        public const int PE_GT_MINNA_TO_WGS_1984_3 = 1754;
        /// <summary>
        /// Values 1755 to 1765 hold X_PLACE_TO_X names; no member holds 1763, and BERN_1898_BERN
        /// maps to the different name CH1903. Several longer names also go straight to WGS_1984:
        /// BOGOTA_BOGOTA at 8174, BATAVIA_JAKARTA at 8178, MGI_FERRO at 8263, NTF_PARIS at 8094 and
        /// NGO_1948_OSLO at 108145.
        /// </summary>
        public const int PE_GT_BOGOTA_BOGOTA_TO_BOGOTA = 1755;
        public const int PE_GT_LISBON_LISBON_TO_LISBON = 1756;
        public const int PE_GT_MGI_FERRO_TO_MGI = 1757;
        public const int PE_GT_PADANG_1884_JAKARTA_TO_PADANG_1884 = 1758;
        public const int PE_GT_BATAVIA_JAKARTA_TO_BATAVIA = 1759;
        public const int PE_GT_RT38_STOCKHOLM_TO_RT38 = 1760;
        public const int PE_GT_GREEK_ATHENS_TO_GREEK = 1761;
        public const int PE_GT_NGO_1948_OSLO_TO_NGO_1948 = 1762;
        public const int PE_GT_NTF_PARIS_TO_NTF = 1764;
        public const int PE_GT_BERN_1898_BERN_TO_CH1903 = 1765;
        public const int PE_GT_CH1903_TO_WGS_1984_2 = 1766;
        /// <summary>
        /// No member holds 1770. REGVEN holds SIRGAS_1 at 1767 and WGS_1984_1 at 1768, and
        /// PSAD_1956 and LA_CANOA lead into it at 1769 and 1771.
        /// </summary>
        public const int PE_GT_REGVEN_TO_SIRGAS_1 = 1767;
        public const int PE_GT_REGVEN_TO_WGS_1984_1 = 1768;
        public const int PE_GT_PSAD_1956_TO_REGVEN_1 = 1769;
        public const int PE_GT_LA_CANOA_TO_REGVEN_1 = 1771;
        /// <summary>
        /// Names that differ only by year hold separate values: POSGAR_1994_TO_WGS_1984_1 1210,
        /// POSGAR_TO_WGS_1984_1 1598, POSGAR_1998 at 1773 and 1774, and
        /// POSGAR_2007_TO_SIRGAS_2000_1 at 5497.
        /// </summary>
        public const int PE_GT_POSGAR_1998_TO_WGS_1984_1 = 1773;
        public const int PE_GT_POSGAR_1998_TO_SIRGAS_1 = 1774;
        public const int PE_GT_PULKOVO_1942_ADJ_1983_TO_ETRS_1989_2 = 1775;
        public const int PE_GT_DHDN_TO_ETRS_1989_2 = 1776;
        public const int PE_GT_DHDN_TO_WGS_1984_2 = 1777;
        /// <summary>
        /// DHDN_TO_ETRS_1989 _3 to _7 fill 1778 to 1782, so here the value is 1775 plus the suffix;
        /// _5 gives 1780. _2 sits at 1776 and is separated from them by DHDN_TO_WGS_1984_2 at 1777.
        /// </summary>
        public const int PE_GT_DHDN_TO_ETRS_1989_3 = 1778;
        public const int PE_GT_DHDN_TO_ETRS_1989_4 = 1779;
        public const int PE_GT_DHDN_TO_ETRS_1989_5 = 1780;
        public const int PE_GT_DHDN_TO_ETRS_1989_6 = 1781;
        public const int PE_GT_DHDN_TO_ETRS_1989_7 = 1782;
        public const int PE_GT_ED_1950_TO_ETRS_1989_9 = 1783;
        public const int PE_GT_ED_1950_TO_WGS_1984_30 = 1784;
        public const int PE_GT_MGI_TO_ETRS_1989_3 = 1785;
        public const int PE_GT_MGI_TO_WGS_1984_5 = 1786;
        public const int PE_GT_RT90_TO_ETRS_1989_2 = 1787;
        /// <summary>
        /// No member holds 1788 to 1793, so MGI_TO_WGS_1984_6 and _7 at 1794 and 1795 follow
        /// MGI_TO_WGS_1984_5 at 1786 after a gap.
        /// </summary>
        public const int PE_GT_MGI_TO_WGS_1984_6 = 1794;
        public const int PE_GT_MGI_TO_WGS_1984_7 = 1795;
        /// <summary>
        /// MANOCA_TO_WGS_1984_1 (1316) and MANOCA_1962_TO_WGS_1984_1 (1796) differ only by the year
        /// in their names; MANOCA_1962_TO_WGS_1972_BE_1 is 1902.
        /// </summary>
        public const int PE_GT_MANOCA_1962_TO_WGS_1984_1 = 1796;
        /// <summary>
        /// QORNOQ_1927_TO_WGS_1984 _1 and _2 take 1797 and 1798, QORNOQ_TO_WGS_1984 without the
        /// year is 8111, and QORNOQ_1927_TO_GREENLAND_1996_1 is 15957.
        /// </summary>
        public const int PE_GT_QORNOQ_1927_TO_WGS_1984_1 = 1797;
        public const int PE_GT_QORNOQ_1927_TO_WGS_1984_2 = 1798;
        public const int PE_GT_SCORESBYSUND_1952_TO_WGS_1984_1 = 1799;
        public const int PE_GT_AMMASSALIK_1958_TO_WGS_1984_1 = 1800;
        public const int PE_GT_POINTE_NOIRE_TO_WGS_1984_2 = 1801;
        public const int PE_GT_POINTE_NOIRE_TO_WGS_1984_3 = 1802;
        public const int PE_GT_AGD_1966_TO_GDA_1994_11_NTV2 = 1803;
        public const int PE_GT_AGD_1984_TO_GDA_1994_5_NTV2 = 1804;
        public const int PE_GT_GAROUA_TO_WGS_1972_BE_1 = 1805;
        public const int PE_GT_KOUSSERI_TO_WGS_1972_BE_1 = 1806;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_13 = 1807;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_14 = 1808;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_15 = 1809;
        public const int PE_GT_ED_1950_TO_WGS_1984_31 = 1810;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_12 = 1811;
        public const int PE_GT_INDIAN_1975_TO_WGS_1984_4 = 1812;
        public const int PE_GT_BATAVIA_TO_WGS_1984_2 = 1813;
        public const int PE_GT_BATAVIA_TO_WGS_1984_3 = 1814;
        public const int PE_GT_NORD_SAHARA_1959_TO_WGS_1984_4 = 1815;
        public const int PE_GT_NORD_SAHARA_1959_TO_WGS_1984_5 = 1816;
        public const int PE_GT_NORD_SAHARA_1959_TO_WGS_1984_6 = 1817;
        /// <summary>
        /// No member holds 1819. MINNA_TO_WGS_1984 _6 to _10 fill 1820 to 1824 (1814 plus the
        /// suffix), while _11 is the lowest at 1067, _1 to _4 sit at 1167, 1168, 1754 and 1818, and
        /// _15 at 15493 is below _12 at 15705.
        /// </summary>
        public const int PE_GT_MINNA_TO_WGS_1984_4 = 1818;
        public const int PE_GT_MINNA_TO_WGS_1984_6 = 1820;
        public const int PE_GT_MINNA_TO_WGS_1984_7 = 1821;
        public const int PE_GT_MINNA_TO_WGS_1984_8 = 1822;
        public const int PE_GT_MINNA_TO_WGS_1984_9 = 1823;
        public const int PE_GT_MINNA_TO_WGS_1984_10 = 1824;
        public const int PE_GT_HONG_KONG_1980_TO_WGS_1984_1 = 1825;
        public const int PE_GT_JGD_2000_TO_WGS_1984_1 = 1826;
        public const int PE_GT_YOFF_TO_WGS_1972_1 = 1828;
        public const int PE_GT_HUNGARIAN_1972_TO_ETRS_1989_1 = 1829;
        public const int PE_GT_HUNGARIAN_1972_TO_WGS_1984_1 = 1830;
        public const int PE_GT_HUNGARIAN_1972_TO_WGS_1984_2 = 1831;
        public const int PE_GT_INDONESIAN_1974_TO_WGS_1984_2 = 1832;
        public const int PE_GT_INDONESIAN_1974_TO_WGS_1984_3 = 1833;
        public const int PE_GT_MAKASSAR_TO_WGS_1984_1 = 1837;
        public const int PE_GT_GUNUNG_SEGARA_TO_WGS_1984_4 = 1838;
        public const int PE_GT_BEDUARAM_TO_WGS_1972_BE_1 = 1839;
        public const int PE_GT_QND_1995_TO_WGS_1984_1 = 1840;
        /// <summary>
        /// Values 1841 to 1850 hold names with the target NAD_1983_CSRS. Each of them gets a second
        /// name ending in CSRS98 in the closing block, and 1846 gets three more names, so one value
        /// here may be reached through up to four names.
        /// </summary>
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS_NTV2_NB = 1841;
        public const int PE_GT_NAD_1983_CSRS_TO_WGS_1984_1 = 1842;
        public const int PE_GT_NAD_1983_TO_NAD_1983_CSRS_1 = 1843;
        public const int PE_GT_NAD_1927_TO_NAD_1983_CSRS_1 = 1844;
        public const int PE_GT_NAD_1927_CGQ77_TO_NAD_1983_CSRS = 1845;
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS_2 = 1846;
        public const int PE_GT_NAD_1927_TO_NAD_1983_CSRS_2 = 1847;
        public const int PE_GT_NAD_1983_TO_NAD_1983_CSRS_2 = 1848;
        public const int PE_GT_NAD_1983_TO_NAD_1983_CSRS_3 = 1849;
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS_NTV2_NS = 1850;
        public const int PE_GT_ATS_1977_TO_WGS_1984_3 = 1851;
        public const int PE_GT_TIMBALAI_1948_TO_WGS_1984_4 = 1852;
        public const int PE_GT_ED_1950_TO_WGS_1984_39 = 1853;
        public const int PE_GT_FD_1958_TO_WGS_1984_2 = 1854;
        public const int PE_GT_FD_1958_TO_WGS_1984_3 = 1855;
        public const int PE_GT_ED_1950_ED77_TO_WGS_1984_3 = 1856;
        public const int PE_GT_ED_1950_ED77_TO_WGS_1984_4 = 1857;
        public const int PE_GT_ED_1950_ED77_TO_WGS_1984_5 = 1858;
        /// <summary>
        /// ELD_1979_TO_WGS_1984 _1 to _5 fill 1859 to 1863 (1858 plus the suffix); _6 to _9 sit at
        /// 15707, 15778, 15909 and 15923, and ELD_1979_TO_LGD2006_1 is 15924.
        /// </summary>
        public const int PE_GT_ELD_1979_TO_WGS_1984_1 = 1859;
        public const int PE_GT_ELD_1979_TO_WGS_1984_2 = 1860;
        public const int PE_GT_ELD_1979_TO_WGS_1984_3 = 1861;
        public const int PE_GT_ELD_1979_TO_WGS_1984_4 = 1862;
        public const int PE_GT_ELD_1979_TO_WGS_1984_5 = 1863;
        /// <summary>
        /// SAD_1969_TO_WGS_1984 _1 to _14 fill 1864 to 1877, so the value is 1863 plus the suffix,
        /// for example _10 gives 1873. _15 is 5542, and SAD_1969_TO_SIRGAS_2000 holds _1 at 15485
        /// and _2 at 5528.
        /// </summary>
        public const int PE_GT_SAD_1969_TO_WGS_1984_1 = 1864;
        public const int PE_GT_SAD_1969_TO_WGS_1984_2 = 1865;
        public const int PE_GT_SAD_1969_TO_WGS_1984_3 = 1866;
        public const int PE_GT_SAD_1969_TO_WGS_1984_4 = 1867;
        public const int PE_GT_SAD_1969_TO_WGS_1984_5 = 1868;
        public const int PE_GT_SAD_1969_TO_WGS_1984_6 = 1869;
        public const int PE_GT_SAD_1969_TO_WGS_1984_7 = 1870;
        public const int PE_GT_SAD_1969_TO_WGS_1984_8 = 1871;
        public const int PE_GT_SAD_1969_TO_WGS_1984_9 = 1872;
        public const int PE_GT_SAD_1969_TO_WGS_1984_10 = 1873;
        public const int PE_GT_SAD_1969_TO_WGS_1984_11 = 1874;
        public const int PE_GT_SAD_1969_TO_WGS_1984_12 = 1875;
        public const int PE_GT_SAD_1969_TO_WGS_1984_13 = 1876;
        public const int PE_GT_SAD_1969_TO_WGS_1984_14 = 1877;
        public const int PE_GT_SWEREF99_TO_ETRS_1989_1 = 1878;
        public const int PE_GT_SWEREF99_TO_WGS_1984_1 = 1879;
        public const int PE_GT_POINT58_TO_WGS_1984_1 = 1880;
        /// <summary>
        /// Values 1881 to 1884 hold more X_PLACE_TO_X names. S_JTSK_FERRO_TO_S_JTSK is one of them,
        /// while S_JTSK_FERRO_TO_WGS_1984 _2 and _3 hold 5230 and 5242.
        /// </summary>
        public const int PE_GT_CARTHAGE_PARIS_TO_CARTHAGE = 1881;
        public const int PE_GT_NORD_SAHARA_1959_PARIS_TO_NORD_SAHARA_1959 = 1882;
        public const int PE_GT_GUNUNG_SEGARA_JAKARTA_TO_GUNUNG_SEGARA = 1883;
        public const int PE_GT_S_JTSK_FERRO_TO_S_JTSK = 1884;
        /// <summary>
        /// AZORES_ORIENTAL_1940 and AZORES_ORIENTAL_1995 differ only by year and hold separate
        /// values, as do AZORES_CENTRAL_1948 and AZORES_CENTRAL_1995.
        /// </summary>
        public const int PE_GT_AZORES_ORIENTAL_1940_TO_WGS_1984_1 = 1885;
        public const int PE_GT_AZORES_CENTRAL_1948_TO_WGS_1984_1 = 1886;
        public const int PE_GT_AZORES_OCCIDENTAL_1939_TO_WGS_1984_1 = 1887;
        /// <summary>
        /// Four names begin PORTO_SANTO_1936_TO_WGS_1984_1 and all differ in value: the _NGA ending
        /// here at 1888, the plain name at 108115, _7PAR at 108166 and _3PAR at 108169.
        /// </summary>
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_1_NGA = 1888;
        public const int PE_GT_AUSTRALIAN_ANTARCTIC_1998_TO_WGS_1984_1 = 1890;
        /// <summary>
        /// GREEK reaches GGRS_1987 at 1891, and GGRS_1987_TO_WGS_1984 is 1272;
        /// GREEK_ATHENS_TO_GREEK at 1761 comes before both in such a chain.
        /// </summary>
        public const int PE_GT_GREEK_TO_GGRS_1987 = 1891;
        public const int PE_GT_HITO_XVIII_1963_TO_WGS_1984_2 = 1892;
        public const int PE_GT_PUERTO_RICO_TO_WGS_1984_3 = 1893;
        public const int PE_GT_GANDAJIKA_1970_TO_WGS_1984_1 = 1894;
        public const int PE_GT_RT90_TO_SWEREF99_1 = 1895;
        public const int PE_GT_RT90_TO_WGS_1984_2 = 1896;
        public const int PE_GT_GUNUNG_SEGARA_TO_WGS_1984_1 = 1897;
        public const int PE_GT_GUNUNG_SEGARA_TO_WGS_1984_2 = 1898;
        public const int PE_GT_GUNUNG_SEGARA_TO_WGS_1984_3 = 1899;
        public const int PE_GT_NAD_1983_HARN_TO_WGS_1984_2 = 1900;
        public const int PE_GT_NAD_1983_HARN_TO_WGS_1984_3 = 1901;
        public const int PE_GT_MANOCA_1962_TO_WGS_1972_BE_1 = 1902;
        /// <summary>
        /// FORT_MARIGOT, SAINTE_ANNE and FORT_DESAIX hold WGS_1984 values from 1903 to 1910 and
        /// RGAF09 values from 5491 to 5493; RRAF_1991_TO_RGAF09 _1 to _3 take 5494 to 5496, and
        /// RGAF09_TO_WGS_1984_1 is 5501.
        /// </summary>
        public const int PE_GT_FORT_MARIGOT_TO_WGS_1984_1 = 1903;
        public const int PE_GT_SAINTE_ANNE_TO_WGS_1984_1 = 1904;
        public const int PE_GT_SAINTE_ANNE_TO_WGS_1984_2 = 1905;
        public const int PE_GT_CSG_1967_TO_WGS_1984_1 = 1906;
        public const int PE_GT_RGFG_1995_TO_WGS_1984_1 = 1907;
        public const int PE_GT_CSG_1967_TO_RGFG_1995_1 = 1908;
        public const int PE_GT_FORT_DESAIX_TO_WGS_1984_1 = 1909;
        public const int PE_GT_FORT_DESAIX_TO_WGS_1984_2 = 1910;
        /// <summary>
        /// PITON_DES_NEIGES, REUNION_1947 and RGR_1992 are linked in both directions with separate
        /// values: REUNION_1947_TO_RGR_1992_1 is 1926 and RGR_1992_TO_REUNION_1947_1 is 1964. The
        /// closing block adds PITON_DES_NEIGES names for both of these values.
        /// </summary>
        public const int PE_GT_PITON_DES_NEIGES_TO_WGS_1984_1 = 1911;
        public const int PE_GT_RGR_1992_TO_WGS_1984_1 = 1912;
        public const int PE_GT_TAHAA_1954_TO_WGS_1984_1 = 1913;
        public const int PE_GT_IGN72_NUKU_HIVA_TO_WGS_1984_1 = 1914;
        public const int PE_GT_COMBANI_1950_TO_WGS_1984_1 = 1916;
        public const int PE_GT_IGN56_LIFOU_TO_WGS_1984_1 = 1917;
        /// <summary>
        /// RGNC_1991_TO_WGS_1984_1 (1920) and RGNC_1991_93_TO_WGS_1984_1 (15880) differ only by _93
        /// and hold different values.
        /// </summary>
        public const int PE_GT_RGNC_1991_TO_WGS_1984_1 = 1920;
        public const int PE_GT_PETRELS_1972_TO_WGS_1984_1 = 1921;
        public const int PE_GT_POINTE_GEOLOGIE_PERROUD_1950_TO_WGS_1984_1 = 1922;
        public const int PE_GT_SAINT_PIERRE_ET_MIQUELON_1950_TO_WGS_1984_1 = 1923;
        public const int PE_GT_TAHITI_1952_TO_WGS_1984_1 = 1924;
        public const int PE_GT_MOP78_TO_WGS_1984_1 = 1925;
        public const int PE_GT_REUNION_1947_TO_RGR_1992_1 = 1926;
        public const int PE_GT_IGN56_LIFOU_TO_WGS_1984_2 = 1927;
        public const int PE_GT_IGN53_MARE_TO_WGS_1984_1 = 1928;
        public const int PE_GT_ST84_ILE_DES_PINS_TO_WGS_1984_1 = 1930;
        public const int PE_GT_ST71_BELEP_TO_WGS_1984_1 = 1931;
        public const int PE_GT_NEA74_NOUMEA_TO_WGS_1984_1 = 1932;
        /// <summary>
        /// From 1935 to 1943 the source year falls as the value rises: ITRF_1997 is 1935 and
        /// ITRF_1988 is 1943, so the value is 3932 minus the last two digits of the year, for
        /// example ITRF_1990 gives 1941. Every name in this run targets ITRF_2000.
        /// </summary>
        public const int PE_GT_ITRF_1997_TO_ITRF_2000_1 = 1935;
        public const int PE_GT_ITRF_1996_TO_ITRF_2000_1 = 1936;
        public const int PE_GT_ITRF_1994_TO_ITRF_2000_1 = 1937;
        public const int PE_GT_ITRF_1993_TO_ITRF_2000_1 = 1938;
        public const int PE_GT_ITRF_1992_TO_ITRF_2000_1 = 1939;
        public const int PE_GT_ITRF_1991_TO_ITRF_2000_1 = 1940;
        public const int PE_GT_ITRF_1990_TO_ITRF_2000_1 = 1941;
        public const int PE_GT_ITRF_1989_TO_ITRF_2000_1 = 1942;
        public const int PE_GT_ITRF_1988_TO_ITRF_2000_1 = 1943;
        public const int PE_GT_LISBON_TO_WGS_1984_2 = 1944;
        public const int PE_GT_NAD_1983_CSRS_TO_WGS_1984_2 = 1946;
        public const int PE_GT_NAD_1983_TO_NAD_1983_CSRS_4 = 1950;
        /// <summary>
        /// ISN_1993_TO_WGS_1984_1 holds 1952 and ISN_2004_TO_WGS_1984_1 holds 5327. The two ISN
        /// names that convert between each other hold separate values, 108214 and 108216, and no
        /// member holds 108215.
        /// </summary>
        public const int PE_GT_HJORSEY_1955_TO_WGS_1984 = 1951;
        public const int PE_GT_ISN_1993_TO_WGS_1984_1 = 1952;
        /// <summary>
        /// TM75 (1953, 1954, 1956) and TM65 (1229, 1640, 1641) differ by one digit in their names
        /// and hold unrelated values.
        /// </summary>
        public const int PE_GT_TM75_TO_ETRS_1989_2 = 1953;
        public const int PE_GT_TM75_TO_WGS_1984_2 = 1954;
        public const int PE_GT_OSNI_1952_TO_WGS_1984_1 = 1955;
        public const int PE_GT_TM75_TO_WGS_1984_3 = 1956;
        public const int PE_GT_HELLE_1954_TO_WGS_1984_1 = 1957;
        public const int PE_GT_LKS_1992_TO_WGS_1984_1 = 1958;
        public const int PE_GT_ST_VINCENT_1945_TO_WGS_1984_1 = 1959;
        public const int PE_GT_IGN72_GRANDE_TERRE_TO_WGS_1984_1 = 1962;
        public const int PE_GT_IGN72_GRANDE_TERRE_TO_WGS_1984_2 = 1963;
        public const int PE_GT_RGR_1992_TO_REUNION_1947_1 = 1964;
        public const int PE_GT_SELVAGEM_GRANDE_1938_TO_WGS_1984_1 = 1965;
        public const int PE_GT_PORTO_SANTO_1995_TO_WGS_1984_2 = 1966;
        public const int PE_GT_PORTO_SANTO_1995_TO_WGS_1984_3 = 1967;
        /// <summary>
        /// AZORES_ORIENTAL_1995_TO_WGS_1984 _2 to _5 fill 1968 to 1971 (1966 plus the suffix), and
        /// AZORES_CENTRAL_1995_TO_WGS_1984 _2 to _11 fill 1972 to 1981 (1970 plus the suffix).
        /// Neither of them has a WGS_1984 name ending in _1.
        /// </summary>
        public const int PE_GT_AZORES_ORIENTAL_1995_TO_WGS_1984_2 = 1968;
        public const int PE_GT_AZORES_ORIENTAL_1995_TO_WGS_1984_3 = 1969;
        public const int PE_GT_AZORES_ORIENTAL_1995_TO_WGS_1984_4 = 1970;
        public const int PE_GT_AZORES_ORIENTAL_1995_TO_WGS_1984_5 = 1971;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_2 = 1972;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_3 = 1973;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_4 = 1974;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_5 = 1975;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_6 = 1976;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_7 = 1977;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_8 = 1978;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_9 = 1979;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_10 = 1980;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_WGS_1984_11 = 1981;
        public const int PE_GT_AZORES_OCCIDENTAL_1939_TO_WGS_1984_2 = 1982;
        public const int PE_GT_DATUM_73_TO_WGS_1984_3 = 1983;
        public const int PE_GT_LISBON_TO_WGS_1984_3 = 1984;
        /// <summary>
        /// LISBON, LISBON_1890 and LISBOA are different names with separate values. LISBON holds
        /// ETRS_1989 _1 to _3 at 1655, 1997 and 5038 and WGS_1984 _1 to _4 at 1656, 1944, 1984 and
        /// 1988; LISBON_1890 holds 1986, 1990, 1991 and 5039.
        /// </summary>
        public const int PE_GT_ED_1950_TO_WGS_1984_33 = 1985;
        public const int PE_GT_LISBON_1890_TO_WGS_1984_1 = 1986;
        public const int PE_GT_DATUM_73_TO_WGS_1984_4 = 1987;
        public const int PE_GT_LISBON_TO_WGS_1984_4 = 1988;
        public const int PE_GT_ED_1950_TO_WGS_1984_34 = 1989;
        public const int PE_GT_LISBON_1890_TO_WGS_1984_2 = 1990;
        public const int PE_GT_LISBON_1890_LISBON_TO_LISBON_1890 = 1991;
        public const int PE_GT_DATUM_73_TO_ETRS_1989_3 = 1992;
        public const int PE_GT_IKBD_1992_TO_WGS_1984_1 = 1993;
        public const int PE_GT_REYKJAVIK_1900_TO_WGS_1984_1 = 1994;
        /// <summary>
        /// DEALUL_PISCULUI_1933_TO_WGS_1984_1 is 1995 and DEALUL_PISCULUI_1970_TO_WGS_1984_1 is
        /// 1996, while the 1970 name's _2 sits far lower at 1097.
        /// </summary>
        public const int PE_GT_DEALUL_PISCULUI_1933_TO_WGS_1984_1 = 1995;
        public const int PE_GT_DEALUL_PISCULUI_1970_TO_WGS_1984_1 = 1996;
        public const int PE_GT_LISBON_TO_ETRS_1989_2 = 1997;
        public const int PE_GT_ED_1950_TO_WGS_1984_36 = 1998;
        /// <summary>
        /// No member holds 1999 to 3816, so the values jump from 1998 to 3817 here.
        /// </summary>
        public const int PE_GT_HD1909_TO_WGS_1984_1 = 3817;
        public const int PE_GT_TWD_1997_TO_WGS_1984_1 = 3830;
        public const int PE_GT_IGRS_TO_WGS_1984_1 = 3894;
        /// <summary>
        /// MGI_1901 names take 3914 to 3928 and 3962 to 3965. Their WGS_1984 suffixes are not in
        /// value order: _5 3915, _9 3917, _1 3962, _4 3964, _6 3965.
        /// </summary>
        public const int PE_GT_MGI_1901_TO_ETRS_1989_3 = 3914;
        public const int PE_GT_MGI_1901_TO_WGS_1984_5 = 3915;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_1 = 3916;
        public const int PE_GT_MGI_1901_TO_WGS_1984_9 = 3917;
        /// <summary>
        /// No member holds 3920, so MGI_1901_TO_SLOVENIA_1996 is 3916 plus the suffix for _2 and _3
        /// and 3917 plus the suffix for _4 to _11; _7 gives 3924.
        /// </summary>
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_2 = 3918;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_3 = 3919;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_4 = 3921;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_5 = 3922;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_6 = 3923;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_7 = 3924;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_8 = 3925;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_9 = 3926;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_10 = 3927;
        public const int PE_GT_MGI_1901_TO_SLOVENIA_1996_11 = 3928;
        public const int PE_GT_MGI_1901_TO_WGS_1984_1 = 3962;
        public const int PE_GT_MGI_1901_TO_ETRS_1989_2 = 3963;
        public const int PE_GT_MGI_1901_TO_WGS_1984_4 = 3964;
        public const int PE_GT_MGI_1901_TO_WGS_1984_6 = 3965;
        /// <summary>
        /// SIRGAS and SIRGAS_2000 are different target names: PSAD_1956_TO_SIRGAS_1 is 3971 and
        /// CHUA_TO_SIRGAS_2000_1 is 4069. CHUA_TO_WGS_1984 holds 1131, _2 3972 and _3 4834.
        /// </summary>
        public const int PE_GT_PSAD_1956_TO_SIRGAS_1 = 3971;
        public const int PE_GT_CHUA_TO_WGS_1984_2 = 3972;
        public const int PE_GT_PSAD_1956_TO_WGS_1984_14 = 3990;
        public const int PE_GT_ARC_1960_TO_WGS_1984_4 = 3998;
        /// <summary>
        /// Values 4064 to 4068 hold RGRDC_2005_TO_WGS_1984_1 and then KATANGA_1955 names that
        /// alternate RGRDC_2005 and WGS_1984 for _1 and _2, so KATANGA_1955_TO_WGS_1984_2 is 4068.
        /// </summary>
        public const int PE_GT_RGRDC_2005_TO_WGS_1984_1 = 4064;
        public const int PE_GT_KATANGA_1955_TO_RGRDC_2005_1 = 4065;
        public const int PE_GT_KATANGA_1955_TO_WGS_1984_1 = 4066;
        public const int PE_GT_KATANGA_1955_TO_RGRDC_2005_2 = 4067;
        public const int PE_GT_KATANGA_1955_TO_WGS_1984_2 = 4068;
        public const int PE_GT_CHUA_TO_SIRGAS_2000_1 = 4069;
        public const int PE_GT_SREF98_TO_ETRS_1989_1 = 4076;
        public const int PE_GT_SREF98_TO_WGS_1984_1 = 4077;
        public const int PE_GT_ED_1987_TO_ETRS_1989_1 = 4078;
        public const int PE_GT_REGCAN95_TO_WGS_1984_1 = 4084;
        public const int PE_GT_CADASTRE_1997_TO_WGS_1984_1 = 4290;
        /// <summary>
        /// NSRS2007 appears as target and source: NAD_1983_HARN_TO_NAD_1983_NSRS2007_1 is 4461,
        /// NAD_1983_NSRS2007_TO_WGS_1984_1 is 15931, NAD_1983_CORS96_TO_NAD_1983_NSRS2007 is
        /// 108149, and NAD_1983_NSRS2007_TO_NAD_1983_2011 is 108356.
        /// </summary>
        public const int PE_GT_NAD_1983_HARN_TO_NAD_1983_NSRS2007_1 = 4461;
        public const int PE_GT_RGM_2004_TO_WGS_1984_1 = 4476;
        public const int PE_GT_RGSPM_2006_TO_WGS_1984_1 = 4477;
        public const int PE_GT_CADASTRE_1997_TO_RGM_2004_1 = 4478;
        public const int PE_GT_RRAF_1991_TO_WGS_1984_1 = 4560;
        /// <summary>
        /// No member holds 4828. S_JTSK_TO_ETRS_1989_4 at 4827 sits below _3 at 4829.
        /// </summary>
        public const int PE_GT_S_JTSK_TO_ETRS_1989_4 = 4827;
        public const int PE_GT_S_JTSK_TO_ETRS_1989_3 = 4829;
        public const int PE_GT_AMERSFOORT_TO_ETRS_1989_5 = 4830;
        public const int PE_GT_AMERSFOORT_TO_ETRS_1989_6 = 4831;
        public const int PE_GT_MEXICAN_DATUM_1993_TO_WGS_1984_1 = 4832;
        public const int PE_GT_AMERSFOORT_TO_WGS_1984_4 = 4833;
        public const int PE_GT_CHUA_TO_WGS_1984_3 = 4834;
        public const int PE_GT_TAHITI_1979_TO_WGS_1984_1 = 4835;
        public const int PE_GT_S_JTSK_TO_WGS_1984_4 = 4836;
        public const int PE_GT_RGFG_1995_TO_WGS_1984_2 = 4840;
        public const int PE_GT_PTRA08_TO_WGS_1984_1 = 4905;
        /// <summary>
        /// Values 5021 to 5035 hold PTRA08 names in runs by source: PORTO_SANTO_1995 _1 to _3 at
        /// 5020 plus the suffix, AZORES_ORIENTAL_1995 _1 to _3 at 5023 plus the suffix,
        /// AZORES_CENTRAL_1995 _1 to _6 at 5026 plus the suffix, and AZORES_OCCIDENTAL_1939 _1 to
        /// _3 at 5032 plus the suffix. PTRA08_TO_WGS_1984_1 is 4905.
        /// </summary>
        public const int PE_GT_PORTO_SANTO_1995_TO_PTRA08_1 = 5021;
        public const int PE_GT_PORTO_SANTO_1995_TO_PTRA08_2 = 5022;
        public const int PE_GT_PORTO_SANTO_1995_TO_PTRA08_3 = 5023;
        public const int PE_GT_AZORES_ORIENTAL_1995_TO_PTRA08_1 = 5024;
        public const int PE_GT_AZORES_ORIENTAL_1995_TO_PTRA08_2 = 5025;
        public const int PE_GT_AZORES_ORIENTAL_1995_TO_PTRA08_3 = 5026;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_PTRA08_1 = 5027;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_PTRA08_2 = 5028;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_PTRA08_3 = 5029;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_PTRA08_4 = 5030;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_PTRA08_5 = 5031;
        public const int PE_GT_AZORES_CENTRAL_1995_TO_PTRA08_6 = 5032;
        public const int PE_GT_AZORES_OCCIDENTAL_1939_TO_PTRA08_1 = 5033;
        public const int PE_GT_AZORES_OCCIDENTAL_1939_TO_PTRA08_2 = 5034;
        public const int PE_GT_AZORES_OCCIDENTAL_1939_TO_PTRA08_3 = 5035;
        /// <summary>
        /// DATUM_73_TO_ETRS_1989_2009_3PAR (5036) sits below _7PAR (5037), while for the WGS_1984
        /// names the order is reversed: 2009_7PAR is 108153 and 2009_3PAR is 108155, with no member
        /// at 108154.
        /// </summary>
        public const int PE_GT_DATUM_73_TO_ETRS_1989_2009_3PAR = 5036;
        public const int PE_GT_DATUM_73_TO_ETRS_1989_2009_7PAR = 5037;
        public const int PE_GT_LISBON_TO_ETRS_1989_3 = 5038;
        public const int PE_GT_LISBON_1890_TO_ETRS_1989_1 = 5039;
        public const int PE_GT_ED_1950_TO_ETRS_1989_13 = 5040;
        public const int PE_GT_PULKOVO_1995_TO_WGS_1984_2 = 5043;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_20 = 5044;
        /// <summary>
        /// From 5050 to 5067, ARATU_TO_SIRGAS_2000_k and ARATU_TO_WGS_1984_m alternate, with m
        /// equal to k plus 12. The SIRGAS value is 5048 plus twice k and the WGS value is one more;
        /// for k = 5 this gives SIRGAS_2000_5 at 5058 and WGS_1984_17 at 5059. Other
        /// ARATU_TO_WGS_1984 suffixes do not follow this.
        /// </summary>
        public const int PE_GT_ARATU_TO_SIRGAS_2000_1 = 5050;
        public const int PE_GT_ARATU_TO_WGS_1984_13 = 5051;
        public const int PE_GT_ARATU_TO_SIRGAS_2000_2 = 5052;
        public const int PE_GT_ARATU_TO_WGS_1984_14 = 5053;
        public const int PE_GT_ARATU_TO_SIRGAS_2000_3 = 5054;
        public const int PE_GT_ARATU_TO_WGS_1984_15 = 5055;
        public const int PE_GT_ARATU_TO_SIRGAS_2000_4 = 5056;
        public const int PE_GT_ARATU_TO_WGS_1984_16 = 5057;
        public const int PE_GT_ARATU_TO_SIRGAS_2000_5 = 5058;
        public const int PE_GT_ARATU_TO_WGS_1984_17 = 5059;
        public const int PE_GT_ARATU_TO_SIRGAS_2000_6 = 5060;
        public const int PE_GT_ARATU_TO_WGS_1984_18 = 5061;
        public const int PE_GT_ARATU_TO_SIRGAS_2000_7 = 5062;
        public const int PE_GT_ARATU_TO_WGS_1984_19 = 5063;
        public const int PE_GT_ARATU_TO_SIRGAS_2000_8 = 5064;
        public const int PE_GT_ARATU_TO_WGS_1984_20 = 5065;
        public const int PE_GT_ARATU_TO_SIRGAS_2000_9 = 5066;
        public const int PE_GT_ARATU_TO_WGS_1984_21 = 5067;
        /// <summary>
        /// KARBALA_1979 holds IGRS_1 at 5077 and WGS_1984_2 at 5078, IGRS_TO_WGS_1984_1 is 3894,
        /// and KARBALA_1979_POLSERVICE_TO_WGS_1984_1 at 15872 is a different name.
        /// </summary>
        public const int PE_GT_KARBALA_1979_TO_IGRS_1 = 5077;
        public const int PE_GT_KARBALA_1979_TO_WGS_1984_2 = 5078;
        public const int PE_GT_KOREAN_1985_TO_KOREA_2000_1 = 5189;
        public const int PE_GT_KOREAN_1985_TO_WGS_1984_1 = 5191;
        public const int PE_GT_VN_2000_TO_WGS_1984_2 = 5194;
        /// <summary>
        /// S_JTSK_05 names take 5226, 5227, 5238, 5240 and 5241, interleaved with plain S_JTSK
        /// names at 5239 and 5242, so the two families share a stretch of values without sharing
        /// any value.
        /// </summary>
        public const int PE_GT_S_JTSK_05_TO_ETRS_1989_1 = 5226;
        public const int PE_GT_S_JTSK_05_TO_WGS_1984_1 = 5227;
        public const int PE_GT_S_JTSK_FERRO_TO_WGS_1984_2 = 5230;
        public const int PE_GT_SLD99_TO_WGS_1984_1 = 5236;
        public const int PE_GT_S_JTSK_05_FERRO_TO_S_JTSK_05_1 = 5238;
        public const int PE_GT_S_JTSK_TO_WGS_1984_5 = 5239;
        public const int PE_GT_S_JTSK_05_FERRO_TO_WGS_1984_1 = 5240;
        public const int PE_GT_S_JTSK_TO_S_JTSK_05_1 = 5241;
        public const int PE_GT_S_JTSK_FERRO_TO_WGS_1984_3 = 5242;
        /// <summary>
        /// TIMBALAI_1948_TO_WGS_1984 without a suffix is 1228, _2 is 1592, _3 is 1615, _4 is 1852
        /// and _5 is 5249, with TIMBALAI_1948_TO_GDBD2009_1 just below at 5248.
        /// </summary>
        public const int PE_GT_TIMBALAI_1948_TO_GDBD2009_1 = 5248;
        public const int PE_GT_TIMBALAI_1948_TO_WGS_1984_5 = 5249;
        public const int PE_GT_TUREF_TO_ETRS_1989_1 = 5260;
        public const int PE_GT_TUREF_TO_WGS_1984_1 = 5261;
        public const int PE_GT_DRUKREF_03_TO_WGS_1984_1 = 5267;
        public const int PE_GT_ISN_2004_TO_WGS_1984_1 = 5327;
        public const int PE_GT_OSGB_1936_TO_ETRS_1989_1 = 5338;
        public const int PE_GT_OSGB_1936_TO_WGS_1984_7 = 5339;
        public const int PE_GT_MARGEN_TO_WGS_1984_1 = 5374;
        /// <summary>
        /// Names starting SIRGAS hold separate values: SIRGAS_TO_WGS_1984_1 1581, SIRGAS_CHILE
        /// 5375, SIRGAS_ROU98 5384, SIRGAS_ES2007_8 5395 and SIRGAS_2000_TO_WGS_1984_1 15894.
        /// </summary>
        public const int PE_GT_SIRGAS_CHILE_TO_WGS_1984_1 = 5375;
        public const int PE_GT_CR05_TO_WGS_1984_1 = 5376;
        public const int PE_GT_MARCARIO_SOLIS_TO_WGS_1984_1 = 5377;
        public const int PE_GT_PERU96_TO_WGS_1984_1 = 5378;
        public const int PE_GT_SIRGAS_ROU98_TO_WGS_1984_1 = 5384;
        public const int PE_GT_YACARE_TO_SIRGAS_ROU98_1 = 5385;
        public const int PE_GT_YACARE_TO_WGS_1984_2 = 5386;
        public const int PE_GT_SIRGAS_ES2007_8_TO_WGS_1984_1 = 5395;
        /// <summary>
        /// LUXEMBOURG_1930 holds ETRS_1989 and WGS_1984 pairs: _2 at 1078 and 1079, _1 at 1642 and
        /// 1643, _4 at 5483 and 5484, and _3 at 5485 and 5486, so _4 comes before _3.
        /// </summary>
        public const int PE_GT_LUXEMBOURG_1930_TO_ETRS_1989_4 = 5483;
        public const int PE_GT_LUXEMBOURG_1930_TO_WGS_1984_4 = 5484;
        public const int PE_GT_LUXEMBOURG_1930_TO_ETRS_1989_3 = 5485;
        public const int PE_GT_LUXEMBOURG_1930_TO_WGS_1984_3 = 5486;
        public const int PE_GT_FORT_DESAIX_TO_RGAF09_1 = 5491;
        public const int PE_GT_SAINTE_ANNE_TO_RGAF09_1 = 5492;
        public const int PE_GT_FORT_MARIGOT_TO_RGAF09_1 = 5493;
        public const int PE_GT_RRAF_1991_TO_RGAF09_1 = 5494;
        public const int PE_GT_RRAF_1991_TO_RGAF09_2 = 5495;
        public const int PE_GT_RRAF_1991_TO_RGAF09_3 = 5496;
        public const int PE_GT_POSGAR_2007_TO_SIRGAS_2000_1 = 5497;
        public const int PE_GT_RGAF09_TO_WGS_1984_1 = 5501;
        public const int PE_GT_GRAND_COMOROS_TO_WGS_1984_1 = 5521;
        /// <summary>
        /// CORREGO_ALEGRE and CORREGO_ALEGRE_1961 are separate names. The plain name's WGS_1984
        /// values are 1132 (no suffix) and 5541 (_2), and it has no name ending _1 for WGS_1984.
        /// </summary>
        public const int PE_GT_CORREGO_ALEGRE_1961_TO_SIRGAS_2000_1 = 5525;
        public const int PE_GT_CORREGO_ALEGRE_TO_SIRGAS_2000_1 = 5526;
        public const int PE_GT_SAD_1969_TO_SIRGAS_2000_2 = 5528;
        public const int PE_GT_SAD_1969_96_TO_SIRGAS_2000_1 = 5529;
        public const int PE_GT_CORREGO_ALEGRE_1961_TO_WGS_1984_1 = 5540;
        public const int PE_GT_CORREGO_ALEGRE_TO_WGS_1984_2 = 5541;
        public const int PE_GT_SAD_1969_TO_WGS_1984_15 = 5542;
        public const int PE_GT_SAD_1969_96_TO_WGS_1984_1 = 5543;
        public const int PE_GT_PNG94_TO_WGS_1984_1 = 5553;
        public const int PE_GT_MOLDREF99_TO_ETRS_1989_1 = 5584;
        public const int PE_GT_MOLDREF99_TO_WGS_1984_1 = 5585;
        /// <summary>
        /// No member holds 5586 to 8093, so the values jump from 5585 to 8094 here. The run from
        /// 8094 to 8650 mixes X_PLACE_TO_WGS_1984 names with others.
        /// </summary>
        public const int PE_GT_NTF_PARIS_TO_WGS_1984 = 8094;
        public const int PE_GT_QORNOQ_TO_WGS_1984 = 8111;
        public const int PE_GT_VOIROL_UNIFIE_1960_TO_WGS_1984 = 8158;
        /// <summary>
        /// VOIROL_UNIFIE_1960 and VOIROL_1875 each hold a plain WGS_1984 value, a _PARIS pair and a
        /// _GRAD name: VOIROL_UNIFIE_1960 uses 8158, 8171, 8177 and 108265, and VOIROL_1875 uses
        /// 1294, 1266, 8211, 108278 and 108339.
        /// </summary>
        public const int PE_GT_VOIROL_UNIFIE_1960_PARIS_TO_VOIROL_UNIFIE_1960 = 8171;
        public const int PE_GT_BOGOTA_BOGOTA_TO_WGS_1984 = 8174;
        public const int PE_GT_MONTE_MARIO_ROME_TO_WGS_1984 = 8175;
        public const int PE_GT_TANANARIVE_1925_PARIS_TO_WGS_1984 = 8176;
        public const int PE_GT_VOIROL_UNIFIE_1960_PARIS_TO_WGS_1984 = 8177;
        public const int PE_GT_BATAVIA_JAKARTA_TO_WGS_1984 = 8178;
        public const int PE_GT_NTF_PARIS_TO_ED_1950 = 8186;
        public const int PE_GT_NTF_PARIS_TO_WGS_1972 = 8188;
        public const int PE_GT_VOIROL_1875_PARIS_TO_WGS_1984 = 8211;
        public const int PE_GT_NAPARIMA_1972_TO_WGS_1984_2 = 8212;
        public const int PE_GT_MGI_FERRO_TO_WGS_1984 = 8263;
        public const int PE_GT_MGI_TO_WGS_1984_2 = 8415;
        public const int PE_GT_CHOS_MALAL_1914_TO_WGS_1984 = 8517;
        public const int PE_GT_INDIAN_1960_TO_WGS_1984_1 = 8532;
        public const int PE_GT_NORD_SAHARA_1959_TO_WGS_1984_3 = 8562;
        public const int PE_GT_PALESTINE_1923_TO_WGS_1984_2 = 8650;
        /// <summary>
        /// No member holds 8651 to 10084. Values 10085 to 10099 hold five names: ARATU_TO_WGS_1984
        /// _5 to _9 at 10084 plus the suffix (so _7 gives 10091), and the KKJ pair at 10098 and
        /// 10099.
        /// </summary>
        public const int PE_GT_TRINIDAD_1903_TO_WGS_1984_2 = 10085;
        /// <summary>
        /// JAMAICA_1969_TO_WGS_1972_1 (10086) sits far above _2 (1083). JAMAICA_1969 also reaches
        /// JAD_2001 at 15926, and JAD_2001_TO_WGS_1984 is 15925.
        /// </summary>
        public const int PE_GT_JAMAICA_1969_TO_WGS_1972_1 = 10086;
        public const int PE_GT_ARATU_TO_WGS_1984_5 = 10089;
        public const int PE_GT_ARATU_TO_WGS_1984_6 = 10090;
        public const int PE_GT_ARATU_TO_WGS_1984_7 = 10091;
        public const int PE_GT_ARATU_TO_WGS_1984_8 = 10092;
        public const int PE_GT_ARATU_TO_WGS_1984_9 = 10093;
        public const int PE_GT_KKJ_TO_ETRS_1989_2 = 10098;
        public const int PE_GT_KKJ_TO_WGS_1984_2 = 10099;
        /// <summary>
        /// TOKYO_TO_JGD_2000 holds _1 at 15483 and _NTV2 at 108108. JGD_2000_TO_WGS_1984_1 is 1826
        /// while the name without a suffix is 108107.
        /// </summary>
        public const int PE_GT_TOKYO_TO_JGD_2000_1 = 15483;
        public const int PE_GT_TOKYO_TO_WGS_1984_108 = 15484;
        public const int PE_GT_SAD_1969_TO_SIRGAS_2000_1 = 15485;
        public const int PE_GT_CH1903_TO_CH1903_PLUS_1_NTV2 = 15486;
        public const int PE_GT_MINNA_TO_WGS_1984_15 = 15493;
        /// <summary>
        /// KALIANPUR_1962_TO_WGS_1984 _2 to _5 fill 15701 to 15704 (15699 plus the suffix); _1 is
        /// 1247 and _6 at 15494 sits below _2.
        /// </summary>
        public const int PE_GT_KALIANPUR_1962_TO_WGS_1984_6 = 15494;
        public const int PE_GT_ACCRA_TO_WGS_1984_3 = 15495;
        /// <summary>
        /// PULKOVO_1942_ADJ_1958_TO_WGS_1984_18 (15496) sits one below _9 (15497). The family's
        /// other WGS_1984 values are _1 1645, _19 15995, _4 15997 and _8 15999.
        /// </summary>
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_WGS_1984_18 = 15496;
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_WGS_1984_9 = 15497;
        /// <summary>
        /// ITRF_2000_TO_ITRF_2005_1 is 15698 and ITRF_2005_TO_ITRF_2008_1 is 108019, so names that
        /// chain one after the other can sit far apart in value.
        /// </summary>
        public const int PE_GT_ITRF_2000_TO_ITRF_2005_1 = 15698;
        public const int PE_GT_NAD_1927_TO_WGS_1984_87 = 15699;
        public const int PE_GT_KALIANPUR_1962_TO_WGS_1984_2 = 15701;
        public const int PE_GT_KALIANPUR_1962_TO_WGS_1984_3 = 15702;
        public const int PE_GT_KALIANPUR_1962_TO_WGS_1984_4 = 15703;
        public const int PE_GT_KALIANPUR_1962_TO_WGS_1984_5 = 15704;
        public const int PE_GT_MINNA_TO_WGS_1984_12 = 15705;
        public const int PE_GT_MINNA_TO_WGS_1984_13 = 15706;
        public const int PE_GT_ELD_1979_TO_WGS_1984_6 = 15707;
        public const int PE_GT_PRS_1992_TO_WGS_1984_1 = 15708;
        public const int PE_GT_NOUAKCHOTT_1965_TO_WGS_1984 = 15709;
        public const int PE_GT_ARATU_TO_WGS_1984_10 = 15710;
        public const int PE_GT_ARATU_TO_WGS_1984_11 = 15711;
        public const int PE_GT_ARATU_TO_WGS_1984_12 = 15712;
        public const int PE_GT_GAN_1970_TO_WGS_1984_1 = 15713;
        /// <summary>
        /// From 15714 to 15737 the BOGOTA names follow a grid by region r from 1 to 8:
        /// MAGNA_REGION_r_CF is 15712 plus twice r, WGS_1984_REGION_r_CF is one more, and
        /// MAGNA_REGION_r_MB is 15729 plus r. For r = 3: 15718, 15719 and 15732.
        /// </summary>
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_1_CF = 15714;
        public const int PE_GT_BOGOTA_TO_WGS_1984_REGION_1_CF = 15715;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_2_CF = 15716;
        public const int PE_GT_BOGOTA_TO_WGS_1984_REGION_2_CF = 15717;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_3_CF = 15718;
        public const int PE_GT_BOGOTA_TO_WGS_1984_REGION_3_CF = 15719;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_4_CF = 15720;
        public const int PE_GT_BOGOTA_TO_WGS_1984_REGION_4_CF = 15721;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_5_CF = 15722;
        public const int PE_GT_BOGOTA_TO_WGS_1984_REGION_5_CF = 15723;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_6_CF = 15724;
        public const int PE_GT_BOGOTA_TO_WGS_1984_REGION_6_CF = 15725;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_7_CF = 15726;
        public const int PE_GT_BOGOTA_TO_WGS_1984_REGION_7_CF = 15727;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_8_CF = 15728;
        public const int PE_GT_BOGOTA_TO_WGS_1984_REGION_8_CF = 15729;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_1_MB = 15730;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_2_MB = 15731;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_3_MB = 15732;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_4_MB = 15733;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_5_MB = 15734;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_6_MB = 15735;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_7_MB = 15736;
        public const int PE_GT_BOGOTA_TO_MAGNA_REGION_8_MB = 15737;
        /// <summary>
        /// MAGNA_TO_WGS_1984_1 is 15738 and MAGNA_TO_SIRGAS is 108290.
        /// </summary>
        public const int PE_GT_MAGNA_TO_WGS_1984_1 = 15738;
        public const int PE_GT_AMERSFOORT_TO_ETRS_1989_3 = 15739;
        public const int PE_GT_AMERSFOORT_TO_ETRS_1989_4 = 15740;
        public const int PE_GT_DEIR_EZ_ZOR_TO_WGS_1984_2 = 15741;
        public const int PE_GT_DEIR_EZ_ZOR_TO_WGS_1984_5 = 15742;
        public const int PE_GT_DEIR_EZ_ZOR_TO_WGS_1984_6 = 15743;
        public const int PE_GT_ED_1950_ED77_TO_WGS_1984_6 = 15745;
        public const int PE_GT_NAKHL_E_GHANEM_TO_WGS_1984_6 = 15746;
        public const int PE_GT_ST_KITTS_1955_TO_WGS_1984_2 = 15750;
        public const int PE_GT_REUNION_1947_TO_WGS_1984_2 = 15751;
        public const int PE_GT_EUROPEAN_1979_TO_WGS_1984 = 15752;
        public const int PE_GT_ARATU_TO_WGS_1984_1 = 15754;
        public const int PE_GT_MINNA_TO_WGS_1984_14 = 15755;
        /// <summary>
        /// From 15756 to 15765 the names target RGPF, and from 15769 to 15777 they target WGS_1984;
        /// no member holds 15766 to 15768. RGPF_TO_WGS_1984 _1 and _2 are 15832 and 15833, and
        /// IGN72_NUKU_HIVA_TO_WGS_1984_1 sits apart at 1914.
        /// </summary>
        public const int PE_GT_TAHITI_1979_TO_RGPF_1 = 15756;
        public const int PE_GT_MOOREA_1987_TO_RGPF_1 = 15757;
        public const int PE_GT_TAHAA_1954_TO_RGPF_1 = 15758;
        public const int PE_GT_MAUPITI_1983_TO_RGPF_1 = 15759;
        public const int PE_GT_FATU_IVA_1972_TO_RGPF_1 = 15760;
        public const int PE_GT_IGN63_HIVA_OA_TO_RGPF_1 = 15761;
        public const int PE_GT_IGN63_HIVA_OA_TO_RGPF_2 = 15762;
        public const int PE_GT_IGN72_NUKU_HIVA_TO_RGPF_1 = 15763;
        public const int PE_GT_IGN72_NUKU_HIVA_TO_RGPF_2 = 15764;
        public const int PE_GT_IGN72_NUKU_HIVA_TO_RGPF_3 = 15765;
        /// <summary>
        /// TAHAA_1954_TO_WGS_1984_2 is 15770, while _1 is 1913; the closing block adds
        /// TAHAA_TO_WGS_1984_1 for that same 1913.
        /// </summary>
        public const int PE_GT_MOOREA_1987_TO_WGS_1984_1 = 15769;
        public const int PE_GT_TAHAA_1954_TO_WGS_1984_2 = 15770;
        public const int PE_GT_MAUPITI_1983_TO_WGS_1984_1 = 15771;
        public const int PE_GT_FATU_IVA_1972_TO_WGS_1984_1 = 15772;
        public const int PE_GT_IGN63_HIVA_OA_TO_WGS_1984_1 = 15773;
        public const int PE_GT_IGN63_HIVA_OA_TO_WGS_1984_2 = 15774;
        public const int PE_GT_IGN72_NUKU_HIVA_TO_WGS_1984_2 = 15775;
        public const int PE_GT_IGN72_NUKU_HIVA_TO_WGS_1984_3 = 15776;
        public const int PE_GT_IGN72_NUKU_HIVA_TO_WGS_1984_4 = 15777;
        public const int PE_GT_ELD_1979_TO_WGS_1984_7 = 15778;
        public const int PE_GT_GULSHAN_303_TO_WGS_1984_1 = 15779;
        public const int PE_GT_CAMPO_INCHAUSPE_TO_POSGAR_1994_1 = 15782;
        public const int PE_GT_IGN53_MARE_TO_WGS_1984_2 = 15783;
        public const int PE_GT_LE_POUCE_1934_TO_WGS_1984_1 = 15784;
        public const int PE_GT_AGD_1984_TO_WGS_1984_9_NTV2 = 15785;
        public const int PE_GT_AGD_1966_TO_WGS_1984_17_NTV2 = 15786;
        public const int PE_GT_IGCB_1955_TO_WGS_1984_1 = 15787;
        public const int PE_GT_AGD_1966_TO_WGS_1984_16 = 15788;
        public const int PE_GT_AGD_1984_TO_WGS_1984_8 = 15789;
        /// <summary>
        /// MHAST_OFFSHORE_TO_WGS_1972_BE_1 (15790) and MHAST_TO_WGS_1984_1 (1329) share a leading
        /// word but not a target or value.
        /// </summary>
        public const int PE_GT_MHAST_OFFSHORE_TO_WGS_1972_BE_1 = 15790;
        public const int PE_GT_MALONGO_1987_TO_WGS_1984_3 = 15791;
        public const int PE_GT_EGYPT_GULF_SUEZ_S_650_TL_TO_WGS_1972_BE_1 = 15792;
        public const int PE_GT_BARBADOS_1938_TO_WGS_1984_1 = 15793;
        /// <summary>
        /// From 15794 to 15823 most names target WGS_1984 with no suffix. SOLOMON_1968 has _1 and
        /// _2, LITTLE_CAYMAN_1961 has _1 here and _2 at 15829, and MIDWAY_1961 has an _OLD name
        /// (15817) next to its plain name (15818).
        /// </summary>
        public const int PE_GT_ANNA_1_1965_TO_WGS_1984 = 15794;
        public const int PE_GT_TERN_ISLAND_1961_TO_WGS_1984 = 15795;
        public const int PE_GT_BEACON_E_1945_TO_WGS_1984 = 15796;
        public const int PE_GT_ASCENSION_ISLAND_1958_TO_WGS_1984 = 15797;
        public const int PE_GT_DOS_71_4_TO_WGS_1984 = 15798;
        public const int PE_GT_ASTRO_1952_TO_WGS_1984 = 15799;
        public const int PE_GT_AYABELLE_TO_WGS_1984 = 15800;
        public const int PE_GT_BELLEVUE_TO_WGS_1984 = 15801;
        public const int PE_GT_CAMP_AREA_TO_WGS_1984 = 15802;
        public const int PE_GT_CANTON_1966_TO_WGS_1984 = 15803;
        public const int PE_GT_CAPE_CANAVERAL_TO_WGS_1984 = 15804;
        public const int PE_GT_SOLOMON_1968_TO_WGS_1984_1 = 15805;
        public const int PE_GT_EASTER_ISLAND_1967_TO_WGS_1984 = 15806;
        public const int PE_GT_SOLOMON_1968_TO_WGS_1984_2 = 15807;
        public const int PE_GT_ISTS_073_1969_TO_WGS_1984 = 15808;
        public const int PE_GT_JOHNSTON_ISLAND_1961_TO_WGS_1984 = 15809;
        public const int PE_GT_KUSAIE_1951_TO_WGS_1984 = 15810;
        public const int PE_GT_ANTIGUA_1943_TO_WGS_1984_NGA = 15811;
        public const int PE_GT_DECEPTION_ISLAND_TO_WGS_1984 = 15812;
        public const int PE_GT_ISTS_061_1968_TO_WGS_1984 = 15813;
        public const int PE_GT_LITTLE_CAYMAN_1961_TO_WGS_1984_1 = 15814;
        public const int PE_GT_PICO_DE_LAS_NIEVES_TO_WGS_1984 = 15815;
        public const int PE_GT_TRISTAN_1968_TO_WGS_1984 = 15816;
        public const int PE_GT_MIDWAY_1961_TO_WGS_1984_OLD = 15817;
        public const int PE_GT_MIDWAY_1961_TO_WGS_1984 = 15818;
        public const int PE_GT_PITCAIRN_1967_TO_WGS_1984 = 15819;
        public const int PE_GT_SANTO_DOS_1965_TO_WGS_1984 = 15820;
        public const int PE_GT_VITI_LEVU_1916_TO_WGS_1984 = 15821;
        public const int PE_GT_WAKE_ENIWETOK_1960_TO_WGS_1984 = 15822;
        public const int PE_GT_WAKE_ISLAND_1952_TO_WGS_1984 = 15823;
        /// <summary>
        /// OLD_HAWAIIAN_TO_WGS_1984 _1 to _5 fill 15824 to 15828 (15823 plus the suffix), and _8 is
        /// 15840. OLD_HAWAIIAN_INTL_1924 names end in words and hold 108330 to 108334.
        /// </summary>
        public const int PE_GT_OLD_HAWAIIAN_TO_WGS_1984_1 = 15824;
        public const int PE_GT_OLD_HAWAIIAN_TO_WGS_1984_2 = 15825;
        public const int PE_GT_OLD_HAWAIIAN_TO_WGS_1984_3 = 15826;
        public const int PE_GT_OLD_HAWAIIAN_TO_WGS_1984_4 = 15827;
        public const int PE_GT_OLD_HAWAIIAN_TO_WGS_1984_5 = 15828;
        public const int PE_GT_LITTLE_CAYMAN_1961_TO_WGS_1984_2 = 15829;
        public const int PE_GT_GRAND_CAYMAN_1959_TO_WGS_1984_1 = 15830;
        public const int PE_GT_KOREA_2000_TO_WGS_1984_1 = 15831;
        public const int PE_GT_RGPF_TO_WGS_1984_1 = 15832;
        public const int PE_GT_RGPF_TO_WGS_1984_2 = 15833;
        public const int PE_GT_NAD_1983_TO_HARN_NC = 15834;
        public const int PE_GT_NAD_1983_TO_HARN_SC = 15836;
        public const int PE_GT_NAD_1983_TO_HARN_PA = 15838;
        public const int PE_GT_OLD_HAWAIIAN_TO_WGS_1984_8 = 15840;
        public const int PE_GT_PUERTO_RICO_TO_WGS_1984_4 = 15841;
        /// <summary>
        /// HONG_KONG_1963_67 (15842) and HONG_KONG_1980 (1825, and ITRF_1996 at 108337) are
        /// separate names.
        /// </summary>
        public const int PE_GT_HONG_KONG_1963_67_TO_WGS_1984_1 = 15842;
        public const int PE_GT_PZ_1990_TO_WGS_1984_1 = 15843;
        public const int PE_GT_PULKOVO_1942_TO_PZ_1990_1 = 15844;
        public const int PE_GT_PAMPA_DEL_CASTILLO_TO_WGS_1984_1 = 15845;
        public const int PE_GT_EGYPT_GULF_SUEZ_S_650_TL_TO_WGS_1984_2 = 15846;
        public const int PE_GT_MOP78_TO_WGS_1984_2 = 15847;
        public const int PE_GT_ST84_ILE_DES_PINS_TO_WGS_1984_2 = 15848;
        public const int PE_GT_BEDUARAM_TO_WGS_1984_2 = 15849;
        public const int PE_GT_KERGUELEN_ISLAND_1949_TO_WGS_1984_1 = 15850;
        /// <summary>
        /// NAD_1927_TO_WGS_1984 _79_CONUS and _80 to _84 fill 15851 to 15856, then _85 is 15864,
        /// _86 15913 and _88 15978, while _87 sits lower at 15699.
        /// </summary>
        public const int PE_GT_NAD_1927_TO_WGS_1984_79_CONUS = 15851;
        public const int PE_GT_NAD_1927_TO_WGS_1984_80 = 15852;
        public const int PE_GT_NAD_1927_TO_WGS_1984_81 = 15853;
        public const int PE_GT_NAD_1927_TO_WGS_1984_82 = 15854;
        public const int PE_GT_NAD_1927_TO_WGS_1984_83 = 15855;
        public const int PE_GT_NAD_1927_TO_WGS_1984_84 = 15856;
        public const int PE_GT_MAURITANIA_1999_TO_WGS_1984_1 = 15860;
        public const int PE_GT_NAD_1927_TO_WGS_1984_85 = 15864;
        public const int PE_GT_PULKOVO_1942_TO_WGS_1984_16 = 15865;
        /// <summary>
        /// FD_1954_TO_ED_1950_1 (15866) and the FD_1958 names (1513, 1854, 1855) differ only by
        /// year in their source.
        /// </summary>
        public const int PE_GT_FD_1954_TO_ED_1950_1 = 15866;
        /// <summary>
        /// POTSDAM_DATUM_1983 and RAUENBERG_DATUM_1983 take 15867 and 15868 for ETRS_1989, but
        /// their WGS_1984 values come in the opposite order: RAUENBERG at 15954 and POTSDAM at
        /// 15955.
        /// </summary>
        public const int PE_GT_POTSDAM_DATUM_1983_TO_ETRS_1989_1 = 15867;
        public const int PE_GT_RAUENBERG_DATUM_1983_TO_ETRS_1989_1 = 15868;
        public const int PE_GT_DHDN_TO_WGS_1984_3 = 15869;
        public const int PE_GT_JOUIK_1961_TO_WGS_1984_1 = 15870;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_6 = 15871;
        public const int PE_GT_KARBALA_1979_POLSERVICE_TO_WGS_1984_1 = 15872;
        public const int PE_GT_DOUALA_1948_TO_WGS_1984_1 = 15873;
        public const int PE_GT_NORD_SAHARA_1959_TO_WGS_1984_7 = 15874;
        public const int PE_GT_FIJI_1956_TO_WGS_1984_1 = 15875;
        public const int PE_GT_FIJI_1986_TO_WGS_1984_1 = 15876;
        public const int PE_GT_FIJI_1986_TO_WGS_1984_2 = 15877;
        public const int PE_GT_VANUA_LEVU_1915_TO_WGS_1984_1 = 15878;
        public const int PE_GT_GREENLAND_1996_TO_WGS_1984_1 = 15879;
        /// <summary>
        /// From 15882 to 15893 the names target RGNC_1991_93. IGN72_GRANDE_TERRE holds _1 at 15882
        /// and _2 and _3 at 15887 and 15888, while the others hold _1 in 15883 to 15886 and _2 in
        /// 15889 to 15892.
        /// </summary>
        public const int PE_GT_RGNC_1991_93_TO_WGS_1984_1 = 15880;
        public const int PE_GT_ST87_OUVEA_TO_WGS_1984_2 = 15881;
        public const int PE_GT_IGN72_GRANDE_TERRE_TO_RGNC_1991_93_1 = 15882;
        public const int PE_GT_IGN56_LIFOU_TO_RGNC_1991_93_1 = 15883;
        public const int PE_GT_IGN53_MARE_TO_RGNC_1991_93_1 = 15884;
        public const int PE_GT_ST87_OUVEA_TO_RGNC_1991_93_1 = 15885;
        public const int PE_GT_NEA74_NOUMEA_TO_RGNC_1991_93_1 = 15886;
        public const int PE_GT_IGN72_GRANDE_TERRE_TO_RGNC_1991_93_2 = 15887;
        public const int PE_GT_IGN72_GRANDE_TERRE_TO_RGNC_1991_93_3 = 15888;
        public const int PE_GT_NEA74_NOUMEA_TO_RGNC_1991_93_2 = 15889;
        public const int PE_GT_IGN56_LIFOU_TO_RGNC_1991_93_2 = 15890;
        public const int PE_GT_IGN53_MARE_TO_RGNC_1991_93_2 = 15891;
        public const int PE_GT_ST87_OUVEA_TO_RGNC_1991_93_2 = 15892;
        public const int PE_GT_ST84_ILE_DES_PINS_TO_RGNC_1991_93_1 = 15893;
        public const int PE_GT_SIRGAS_2000_TO_WGS_1984_1 = 15894;
        public const int PE_GT_KERTAU_RSO_TO_KERTAU_1 = 15896;
        public const int PE_GT_VITI_LEVU_1912_TO_WGS_1984_1 = 15897;
        /// <summary>
        /// SCORESBYSUND_1952, AMMASSALIK_1958 and QORNOQ_1927 reach GREENLAND_1996 at 15899, 15900
        /// and 15957, and GREENLAND_1996_TO_WGS_1984_1 is 15879.
        /// </summary>
        public const int PE_GT_SCORESBYSUND_1952_TO_GREENLAND_1996_1 = 15899;
        public const int PE_GT_AMMASSALIK_1958_TO_GREENLAND_1996_1 = 15900;
        /// <summary>
        /// From 15901 to 15904 come later WGS_1984 suffixes for names whose _1 sits below 2000:
        /// IGN53_MARE _3 (its _1 is 1928), IGN56_LIFOU _3 (1917), IGN72_GRANDE_TERRE _3 (1962) and
        /// NEA74_NOUMEA _2 (1932).
        /// </summary>
        public const int PE_GT_IGN53_MARE_TO_WGS_1984_3 = 15901;
        public const int PE_GT_IGN56_LIFOU_TO_WGS_1984_3 = 15902;
        public const int PE_GT_IGN72_GRANDE_TERRE_TO_WGS_1984_3 = 15903;
        public const int PE_GT_NEA74_NOUMEA_TO_WGS_1984_2 = 15904;
        public const int PE_GT_LGD2006_TO_WGS_1984_1 = 15908;
        public const int PE_GT_ELD_1979_TO_WGS_1984_8 = 15909;
        public const int PE_GT_INDONESIAN_1974_TO_DGN_1995_1 = 15911;
        public const int PE_GT_DGN_1995_TO_WGS_1984_1 = 15912;
        public const int PE_GT_NAD_1927_TO_WGS_1984_86 = 15913;
        /// <summary>
        /// BEIJING_1954_TO_WGS_1984 _1 to _4 fill 15918 to 15921 (15917 plus the suffix), while _5
        /// and _6 sit at 15935 and 15936.
        /// </summary>
        public const int PE_GT_BEIJING_1954_TO_WGS_1984_1 = 15918;
        public const int PE_GT_BEIJING_1954_TO_WGS_1984_2 = 15919;
        public const int PE_GT_BEIJING_1954_TO_WGS_1984_3 = 15920;
        public const int PE_GT_BEIJING_1954_TO_WGS_1984_4 = 15921;
        public const int PE_GT_ELD_1979_TO_WGS_1984_9 = 15923;
        public const int PE_GT_ELD_1979_TO_LGD2006_1 = 15924;
        public const int PE_GT_JAD_2001_TO_WGS_1984 = 15925;
        public const int PE_GT_JAMAICA_1969_TO_JAD_2001_1 = 15926;
        public const int PE_GT_JAMAICA_1969_TO_WGS_1984_3 = 15927;
        public const int PE_GT_BELGE_1972_TO_ETRS_1989_2 = 15928;
        public const int PE_GT_BELGE_1972_TO_WGS_1984_3 = 15929;
        public const int PE_GT_NAD_1983_NSRS2007_TO_WGS_1984_1 = 15931;
        /// <summary>
        /// Names ending in NTV2 with a word vary by target: SPAIN_V2 at 15932 and 15933, BALEARES
        /// at 108118 and 108119, PENINSULA at 108126 (ETRS_1989) and 108136 (WGS_1984), and
        /// CATALONIA at 108358 and 108359.
        /// </summary>
        public const int PE_GT_ED_1950_TO_ETRS_1989_12_NTV2_SPAIN_V2 = 15932;
        public const int PE_GT_ED_1950_TO_WGS_1984_41_NTV2_SPAIN_V2 = 15933;
        public const int PE_GT_AMERSFOORT_TO_WGS_1984_3 = 15934;
        public const int PE_GT_BEIJING_1954_TO_WGS_1984_5 = 15935;
        public const int PE_GT_BEIJING_1954_TO_WGS_1984_6 = 15936;
        /// <summary>
        /// NAHRWAN_1967_TO_WGS_1984 _1 to _3 fill 1189 to 1191, _4 is 1531, _5 is 1536, and _6 to
        /// _10 sit at 15871, 15937, 15938, 15952 and 15953.
        /// </summary>
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_7 = 15937;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_8 = 15938;
        public const int PE_GT_DHDN_TO_ETRS_1989_8 = 15948;
        public const int PE_GT_DHDN_TO_WGS_1984_4 = 15949;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_9 = 15952;
        public const int PE_GT_NAHRWAN_1967_TO_WGS_1984_10 = 15953;
        public const int PE_GT_RAUENBERG_DATUM_1983_TO_WGS_1984_1 = 15954;
        public const int PE_GT_POTSDAM_DATUM_1983_TO_WGS_1984_1 = 15955;
        public const int PE_GT_QORNOQ_1927_TO_GREENLAND_1996_1 = 15957;
        /// <summary>
        /// From 15958 to 15960 the names target NTF from RGF_1993, ETRS_1989 and WGS_1984;
        /// NTF_TO_WGS_1984 in the other direction is 1193.
        /// </summary>
        public const int PE_GT_RGF_1993_TO_NTF_NTV2 = 15958;
        public const int PE_GT_ETRS_1989_TO_NTF_3_NTV2 = 15959;
        public const int PE_GT_WGS_1984_TO_NTF_NTV2 = 15960;
        /// <summary>
        /// RGNC_1991_93_TO_IGN72_GRANDE_TERRE_6_NTV2 (15962) and
        /// RGNC_1991_TO_IGN72_GRANDE_TERRE_NTV2 (108471) look alike but hold different values.
        /// </summary>
        public const int PE_GT_RGNC_1991_93_TO_IGN72_GRANDE_TERRE_6_NTV2 = 15962;
        /// <summary>
        /// YACARE holds WGS_1984 without a suffix at 1234, SIRGAS_ROU98_1 at 5385, WGS_1984_2 at
        /// 5386 and SIRGAS_1 at 15963.
        /// </summary>
        public const int PE_GT_YACARE_TO_SIRGAS_1 = 15963;
        public const int PE_GT_ED_1950_TO_WGS_1984_42 = 15964;
        public const int PE_GT_S_JTSK_TO_WGS_1984_NGA = 15965;
        public const int PE_GT_HTRS96_TO_ETRS_1989_1 = 15966;
        public const int PE_GT_HTRS96_TO_WGS_1984_1 = 15967;
        /// <summary>
        /// BERMUDA_1957 reaches WGS_1984 directly at 1124 and 15970, and through BERMUDA_2000 at
        /// 15969, with BERMUDA_2000_TO_WGS_1984_1 at 15971.
        /// </summary>
        public const int PE_GT_BERMUDA_1957_TO_BERMUDA_2000_1 = 15969;
        public const int PE_GT_BERMUDA_1957_TO_WGS_1984_2 = 15970;
        public const int PE_GT_BERMUDA_2000_TO_WGS_1984_1 = 15971;
        public const int PE_GT_PITCAIRN_2006_TO_WGS_1984_1 = 15972;
        public const int PE_GT_RSRGD2000_TO_WGS_1984_1 = 15974;
        public const int PE_GT_NZGD_1949_TO_WGS_1984_4 = 15975;
        public const int PE_GT_SLOVENIA_1996_TO_WGS_1984_1 = 15976;
        public const int PE_GT_SLOVENIA_1996_TO_ETRS_1989_1 = 15977;
        public const int PE_GT_NAD_1927_TO_WGS_1984_88 = 15978;
        public const int PE_GT_AGD_1966_TO_GDA_1994_12 = 15979;
        public const int PE_GT_AGD_1966_TO_WGS_1984_18 = 15980;
        /// <summary>
        /// From 15993 to 15999 the ADJ_1958 and ADJ_1983 names of PULKOVO_1942 interleave. ADJ_1983
        /// also holds ETRS_1 1674, WGS_1 1675 and ETRS_2 1775.
        /// </summary>
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_ETRS_1989_3 = 15993;
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_ETRS_1989_4 = 15994;
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_WGS_1984_19 = 15995;
        public const int PE_GT_PULKOVO_1942_ADJ_1983_TO_WGS_1984_3 = 15996;
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_WGS_1984_4 = 15997;
        public const int PE_GT_PULKOVO_1942_ADJ_1983_TO_WGS_1984_5 = 15998;
        public const int PE_GT_PULKOVO_1942_ADJ_1958_TO_WGS_1984_8 = 15999;
        /// <summary>
        /// No member holds 16000 to 108002, so from here on the values have six digits; the last
        /// member of this block holds 108857.
        /// </summary>
        public const int PE_GT_NAD_1927_TO_NAD_1983_PRVI = 108003;
        /// <summary>
        /// OCOTEPEQUE_1935 is both target and source: CR05 and WGS_1984 map to it at 108013 and
        /// 108014, and it maps to CR05 at 108200 and to WGS_1984 with endings _RN and _3PAR at
        /// 108283 and 108284.
        /// </summary>
        public const int PE_GT_CR05_TO_OCOTEPEQUE_1935_MB = 108013;
        public const int PE_GT_WGS_1984_TO_OCOTEPEQUE_1935_MB = 108014;
        public const int PE_GT_NEPAL_NAGARKOT_TO_WGS_1984_1 = 108015;
        public const int PE_GT_NEPAL_NAGARKOT_TO_WGS_1984_2 = 108016;
        /// <summary>
        /// NAD_1983_PACP00 and NAD_1983_MARP00 hold 108017 and 108018, while
        /// NAD_1983_HARN_PACP00_MARP00_TO_WGS_1984 is a separate name at 108307.
        /// </summary>
        public const int PE_GT_NAD_1983_PACP00_TO_WGS_1984 = 108017;
        public const int PE_GT_NAD_1983_MARP00_TO_WGS_1984 = 108018;
        public const int PE_GT_ITRF_2005_TO_ITRF_2008_1 = 108019;
        /// <summary>
        /// SPHERE_WGS_1984_TO_WGS_1984 has WGS_1984 on both sides of TO but holds its own value,
        /// 108100, like any other member.
        /// </summary>
        public const int PE_GT_SPHERE_WGS_1984_TO_WGS_1984 = 108100;
        public const int PE_GT_NTF_PARIS_TO_RGF_1993_1 = 108102;
        public const int PE_GT_TOKYO_TO_WGS_1984_2001 = 108106;
        public const int PE_GT_JGD_2000_TO_WGS_1984 = 108107;
        public const int PE_GT_TOKYO_TO_JGD_2000_NTV2 = 108108;
        public const int PE_GT_TOKYO_TO_WGS_1984_NTV2 = 108109;
        public const int PE_GT_DATUM_73_TO_WGS_1984_1 = 108110;
        /// <summary>
        /// Runs 108110 to 108117 and 108120 to 108127 hold matching names, so for DATUM_73,
        /// GRACIOSA_1948, LISBOA_BESSEL, LISBOA_HAYFORD, PORTO_SANTO_1936 and SAO_BRAZ the _2 value
        /// is the _1 value plus 10. ED_1950 takes _PT3 and _PT7 in the second slot of each run.
        /// </summary>
        public const int PE_GT_ED_1950_TO_WGS_1984_PT3 = 108111;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_1 = 108112;
        public const int PE_GT_LISBOA_BESSEL_TO_WGS_1984_1 = 108113;
        public const int PE_GT_LISBOA_HAYFORD_TO_WGS_1984_1 = 108114;
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_1 = 108115;
        public const int PE_GT_OBSERV_METEOR_1939_TO_WGS_1984_1 = 108116;
        public const int PE_GT_SAO_BRAZ_TO_WGS_1984_1 = 108117;
        public const int PE_GT_ED_1950_TO_ETRS_1989_NTV2_BALEARES = 108118;
        public const int PE_GT_ED_1950_TO_WGS_1984_NTV2_BALEARES = 108119;
        public const int PE_GT_DATUM_73_TO_WGS_1984_2 = 108120;
        public const int PE_GT_ED_1950_TO_WGS_1984_PT7 = 108121;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_2 = 108122;
        public const int PE_GT_LISBOA_BESSEL_TO_WGS_1984_2 = 108123;
        public const int PE_GT_LISBOA_HAYFORD_TO_WGS_1984_2 = 108124;
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_2 = 108125;
        public const int PE_GT_ED_1950_TO_ETRS_1989_NTV2_PENINSULA = 108126;
        public const int PE_GT_SAO_BRAZ_TO_WGS_1984_2 = 108127;
        public const int PE_GT_CGRS_1993_TO_ETRS_1989 = 108128;
        public const int PE_GT_CGRS_1993_TO_WGS_1984 = 108129;
        public const int PE_GT_NTF_TO_RGF_1993_1 = 108130;
        /// <summary>
        /// POHNPEI, BAB_SOUTH and MAJURO map to NAD_1983 at 108133 to 108135, and
        /// POHNPEI_TO_WGS_1984 is 108303.
        /// </summary>
        public const int PE_GT_POHNPEI_TO_NAD_1983 = 108133;
        public const int PE_GT_BAB_SOUTH_TO_NAD_1983 = 108134;
        public const int PE_GT_MAJURO_TO_NAD_1983 = 108135;
        public const int PE_GT_ED_1950_TO_WGS_1984_NTV2_PENINSULA = 108136;
        /// <summary>
        /// GUAM_1963_TO_HARN_MP_ROTA (108137) and GUAM_1963_TO_NAD_1983_HARN_ROTA (108305) are
        /// distinct names with distinct values; the same holds for the SAIPAN names.
        /// </summary>
        public const int PE_GT_GUAM_1963_TO_HARN_MP_ROTA = 108137;
        public const int PE_GT_GUAM_1963_TO_HARN_MP_SAIPAN = 108138;
        public const int PE_GT_GUAM_1963_TO_HARN_MP_TINIAN_AGUIJAN = 108139;
        /// <summary>
        /// Four NGO_1948 names end in WGS_1984 and differ in value: OSLO with no suffix 108145,
        /// OSLO _1 108147, plain 108201, and plain _1 1654.
        /// </summary>
        public const int PE_GT_NGO_1948_OSLO_TO_WGS_1984 = 108145;
        public const int PE_GT_NGO_1948_OSLO_TO_ETRS_1989_1 = 108146;
        public const int PE_GT_NGO_1948_OSLO_TO_WGS_1984_1 = 108147;
        /// <summary>
        /// NAD_1983_CORS96 leads to HARN (108148), NSRS2007 (108149) and NAD_1983_2011 (108357),
        /// and ITRF_2000 and WGS_1984_ITRF00 lead into it at 108150 and 108151.
        /// </summary>
        public const int PE_GT_NAD_1983_CORS96_TO_NAD_1983_HARN = 108148;
        public const int PE_GT_NAD_1983_CORS96_TO_NAD_1983_NSRS2007 = 108149;
        public const int PE_GT_ITRF_2000_TO_NAD_1983_CORS96 = 108150;
        /// <summary>
        /// WGS_1984_ITRF00 and ITRF_2000 hold parallel names toward NAD_1983_CORS96, NAD_1983_HARN
        /// and NAD_1983_2011; only WGS_1984_ITRF00 has a plain NAD_1983 target (108190), and only
        /// ITRF_2000 has a WGS_1984 target (108280).
        /// </summary>
        public const int PE_GT_WGS_1984_ITRF00_TO_NAD_1983_CORS96 = 108151;
        public const int PE_GT_DATUM_73_TO_WGS_1984_2009_7PAR = 108153;
        public const int PE_GT_DATUM_73_TO_WGS_1984_2009_3PAR = 108155;
        /// <summary>
        /// From 108156 to 108159 the LISBOA_HAYFORD 2009 names come as ETRS_1989_7PAR,
        /// WGS_1984_7PAR, ETRS_1989_3PAR, WGS_1984_3PAR.
        /// </summary>
        public const int PE_GT_LISBOA_HAYFORD_TO_ETRS_1989_2009_7PAR = 108156;
        public const int PE_GT_LISBOA_HAYFORD_TO_WGS_1984_2009_7PAR = 108157;
        public const int PE_GT_LISBOA_HAYFORD_TO_ETRS_1989_2009_3PAR = 108158;
        public const int PE_GT_LISBOA_HAYFORD_TO_WGS_1984_2009_3PAR = 108159;
        /// <summary>
        /// From 108160 to 108171 the PORTO_SANTO_1936 names form four runs of three: PTRA08 7PAR at
        /// 108159 plus n, PTRA08 3PAR at 108162 plus n, WGS_1984 7PAR at 108165 plus n, and
        /// WGS_1984 3PAR at 108168 plus n. For n = 2: 108161, 108164, 108167 and 108170.
        /// </summary>
        public const int PE_GT_PORTO_SANTO_1936_TO_PTRA08_1_7PAR = 108160;
        public const int PE_GT_PORTO_SANTO_1936_TO_PTRA08_2_7PAR = 108161;
        public const int PE_GT_PORTO_SANTO_1936_TO_PTRA08_3_7PAR = 108162;
        public const int PE_GT_PORTO_SANTO_1936_TO_PTRA08_1_3PAR = 108163;
        public const int PE_GT_PORTO_SANTO_1936_TO_PTRA08_2_3PAR = 108164;
        public const int PE_GT_PORTO_SANTO_1936_TO_PTRA08_3_3PAR = 108165;
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_1_7PAR = 108166;
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_2_7PAR = 108167;
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_3_7PAR = 108168;
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_1_3PAR = 108169;
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_2_3PAR = 108170;
        public const int PE_GT_PORTO_SANTO_1936_TO_WGS_1984_3_3PAR = 108171;
        /// <summary>
        /// The SAO_BRAZ names from 108172 to 108183 use the same four runs of three, each value
        /// being 12 above the PORTO_SANTO_1936 name with the same ending;
        /// SAO_BRAZ_TO_WGS_1984_3_3PAR is 108171 plus 12, that is 108183.
        /// </summary>
        public const int PE_GT_SAO_BRAZ_TO_PTRA08_1_7PAR = 108172;
        public const int PE_GT_SAO_BRAZ_TO_PTRA08_2_7PAR = 108173;
        public const int PE_GT_SAO_BRAZ_TO_PTRA08_3_7PAR = 108174;
        public const int PE_GT_SAO_BRAZ_TO_PTRA08_1_3PAR = 108175;
        public const int PE_GT_SAO_BRAZ_TO_PTRA08_2_3PAR = 108176;
        public const int PE_GT_SAO_BRAZ_TO_PTRA08_3_3PAR = 108177;
        public const int PE_GT_SAO_BRAZ_TO_WGS_1984_1_7PAR = 108178;
        public const int PE_GT_SAO_BRAZ_TO_WGS_1984_2_7PAR = 108179;
        public const int PE_GT_SAO_BRAZ_TO_WGS_1984_3_7PAR = 108180;
        public const int PE_GT_SAO_BRAZ_TO_WGS_1984_1_3PAR = 108181;
        public const int PE_GT_SAO_BRAZ_TO_WGS_1984_2_3PAR = 108182;
        public const int PE_GT_SAO_BRAZ_TO_WGS_1984_3_3PAR = 108183;
        /// <summary>
        /// The GRACIOSA_1948 runs of six are split: PTRA08 7PAR at 108183 plus n, PTRA08 3PAR at
        /// 108239 plus n, WGS_1984 7PAR at 108245 plus n and WGS_1984 3PAR at 108291 plus n. For n
        /// = 4: 108187, 108243, 108249 and 108295.
        /// </summary>
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_1_7PAR = 108184;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_2_7PAR = 108185;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_3_7PAR = 108186;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_4_7PAR = 108187;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_5_7PAR = 108188;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_6_7PAR = 108189;
        public const int PE_GT_WGS_1984_ITRF00_TO_NAD_1983 = 108190;
        /// <summary>
        /// From 108192 to 108199 most names target ETRF_1989, and ETRF_1989_TO_WGS_1984 sits among
        /// them at 108195. It is a different member from ETRS_1989_TO_WGS_1984 at 1149, although
        /// the names differ by one letter.
        /// </summary>
        public const int PE_GT_DHDN_TO_ETRF_1989 = 108192;
        public const int PE_GT_ED_1950_TO_ETRF_1989_1 = 108193;
        public const int PE_GT_ESTONIA_1992_TO_ETRF_1989 = 108194;
        public const int PE_GT_ETRF_1989_TO_WGS_1984 = 108195;
        public const int PE_GT_HUNGARIAN_1972_TO_ETRF_1989_1 = 108196;
        public const int PE_GT_IRENET95_TO_ETRF_1989 = 108197;
        public const int PE_GT_PULKOVO_1942_TO_ETRF_1989 = 108198;
        public const int PE_GT_RGF_1993_TO_ETRF_1989_1 = 108199;
        public const int PE_GT_OCOTEPEQUE_1935_TO_CR05 = 108200;
        public const int PE_GT_NGO_1948_TO_WGS_1984 = 108201;
        public const int PE_GT_S_JTSK_TO_PULKOVO_1942 = 108202;
        /// <summary>
        /// DHDN_TO_WGS_1984 _3X to _7X fill 108206 to 108210 (108203 plus the number).
        /// </summary>
        public const int PE_GT_DHDN_TO_WGS_1984_3X = 108206;
        public const int PE_GT_DHDN_TO_WGS_1984_4X = 108207;
        public const int PE_GT_DHDN_TO_WGS_1984_5X = 108208;
        public const int PE_GT_DHDN_TO_WGS_1984_6X = 108209;
        public const int PE_GT_DHDN_TO_WGS_1984_7X = 108210;
        /// <summary>
        /// OBSERV_METEOR_1965 appears in both directions: WGS_1984_TO_OBSERV_METEOR_1965_1 at
        /// 108211, OBSERV_METEOR_1965_TO_WGS_1984_2 at 108234 and WGS_1984_TO_OBSERV_METEOR_1965_2
        /// at 108235. OBSERV_METEOR_1939 is a different name.
        /// </summary>
        public const int PE_GT_WGS_1984_TO_OBSERV_METEOR_1965_1 = 108211;
        public const int PE_GT_SWEREF99_TO_RT90 = 108212;
        public const int PE_GT_WGS_1984_TO_RT90 = 108213;
        public const int PE_GT_ISN_1993_TO_ISN_2004 = 108214;
        public const int PE_GT_ISN_2004_TO_ISN_1993 = 108216;
        public const int PE_GT_LA_CANOA_TO_SIRGAS = 108217;
        /// <summary>
        /// PALESTINE_1923_TO_WGS_1984 holds _1 at 1074, _2 at 8650, _1X at 108220 and _2X at
        /// 108232, so the X endings are separate values from the plain suffixes.
        /// </summary>
        public const int PE_GT_PALESTINE_1923_TO_WGS_1984_1X = 108220;
        /// <summary>
        /// LISBOA_HAYFORD maps to DATUM_73 at 108222 and 108223 and to LISBOA_BESSEL at 108224 and
        /// 108225, one pair per target.
        /// </summary>
        public const int PE_GT_LISBOA_HAYFORD_TO_DATUM_73_1 = 108222;
        public const int PE_GT_LISBOA_HAYFORD_TO_DATUM_73_2 = 108223;
        public const int PE_GT_LISBOA_HAYFORD_TO_LISBOA_BESSEL_1 = 108224;
        public const int PE_GT_LISBOA_HAYFORD_TO_LISBOA_BESSEL_2 = 108225;
        /// <summary>
        /// KKJ holds ETRS_1989 and WGS_1984 values at 1638, 1639, 10098 and 10099, and also
        /// KKJ_TO_EUREF_FIN at 108229. EUREF_FIN maps on to ETRS_1989 and WGS_1984 at 108226 and
        /// 108227, and no member holds 108228.
        /// </summary>
        public const int PE_GT_EUREF_FIN_TO_ETRS_1989 = 108226;
        public const int PE_GT_EUREF_FIN_TO_WGS_1984 = 108227;
        public const int PE_GT_KKJ_TO_EUREF_FIN = 108229;
        public const int PE_GT_PALESTINE_1923_TO_WGS_1984_2X = 108232;
        public const int PE_GT_JORDAN_TO_WGS_1984 = 108233;
        public const int PE_GT_OBSERV_METEOR_1965_TO_WGS_1984_2 = 108234;
        public const int PE_GT_WGS_1984_TO_OBSERV_METEOR_1965_2 = 108235;
        /// <summary>
        /// AMERSFOORT_TO_WGS_1984_4X (108237) and _4 (4833) are separate values. The closing
        /// block's _3X, on the other hand, is a second name for _3 at 15934.
        /// </summary>
        public const int PE_GT_AMERSFOORT_TO_WGS_1984_4X = 108237;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_1_3PAR = 108240;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_2_3PAR = 108241;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_3_3PAR = 108242;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_4_3PAR = 108243;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_5_3PAR = 108244;
        public const int PE_GT_GRACIOSA_1948_TO_PTRA08_6_3PAR = 108245;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_1_7PAR = 108246;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_2_7PAR = 108247;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_3_7PAR = 108248;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_4_7PAR = 108249;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_5_7PAR = 108250;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_6_7PAR = 108251;
        /// <summary>
        /// From 108259 to 108269 the names target WGS_1984 with no numeric suffix, except
        /// ESTONIA_1937_TO_WGS_1984_NGA.
        /// </summary>
        public const int PE_GT_DOS_1968_TO_WGS_1984 = 108259;
        public const int PE_GT_ESTONIA_1937_TO_WGS_1984_NGA = 108261;
        public const int PE_GT_FORT_THOMAS_1955_TO_WGS_1984 = 108262;
        public const int PE_GT_GUX_1_TO_WGS_1984 = 108263;
        public const int PE_GT_HERMANNSKOGEL_TO_WGS_1984 = 108264;
        public const int PE_GT_VOIROL_UNIFIE_1960_GRAD_TO_WGS_1984 = 108265;
        public const int PE_GT_LC5_1961_TO_WGS_1984 = 108268;
        public const int PE_GT_S_ASIA_SINGAPORE_TO_WGS_1984 = 108269;
        public const int PE_GT_ESTONIA_1937_TO_ETRS_1989 = 108272;
        public const int PE_GT_ED_1950_TO_WGS_1984_9 = 108275;
        /// <summary>
        /// D48_TO_ETRS_1989 and D48_TO_WGS_1984 without region words are 108276 and 108277, next to
        /// VOIROL_1875_GRAD and MERCHICH_DEGREE at 108278 and 108279.
        /// </summary>
        public const int PE_GT_D48_TO_ETRS_1989 = 108276;
        public const int PE_GT_D48_TO_WGS_1984 = 108277;
        public const int PE_GT_VOIROL_1875_GRAD_TO_WGS_1984 = 108278;
        /// <summary>
        /// MERCHICH_DEGREE_TO_WGS_1984 (108279) and MERCHICH_TO_WGS_1984 (1166) are separate
        /// values.
        /// </summary>
        public const int PE_GT_MERCHICH_DEGREE_TO_WGS_1984 = 108279;
        public const int PE_GT_ITRF_2000_TO_WGS_1984 = 108280;
        public const int PE_GT_ITRF_2000_TO_NAD_1983_HARN = 108281;
        public const int PE_GT_WGS_1984_ITRF00_TO_NAD_1983_HARN = 108282;
        public const int PE_GT_OCOTEPEQUE_1935_TO_WGS_1984_RN = 108283;
        public const int PE_GT_OCOTEPEQUE_1935_TO_WGS_1984_3PAR = 108284;
        /// <summary>
        /// MONREF_1997 maps to MSK_1942 and PULKOVO_1942, two values each, at 108286 to 108289; no
        /// member holds 108285.
        /// </summary>
        public const int PE_GT_MONREF_1997_TO_MSK_1942_1 = 108286;
        public const int PE_GT_MONREF_1997_TO_MSK_1942_2 = 108287;
        public const int PE_GT_MONREF_1997_TO_PULKOVO_1942_1 = 108288;
        public const int PE_GT_MONREF_1997_TO_PULKOVO_1942_2 = 108289;
        public const int PE_GT_MAGNA_TO_SIRGAS = 108290;
        public const int PE_GT_NAD_1983_TO_HARN_OW = 108291;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_1_3PAR = 108292;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_2_3PAR = 108293;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_3_3PAR = 108294;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_4_3PAR = 108295;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_5_3PAR = 108296;
        public const int PE_GT_GRACIOSA_1948_TO_WGS_1984_6_3PAR = 108297;
        public const int PE_GT_NAD_1983_TO_HARN_IM = 108298;
        /// <summary>
        /// The SAIPAN names hold 108299 (GUAM_1963 to WGS_1984), 108300 (NAD_1983_HARN to WGS_1984)
        /// and 108304 (GUAM_1963 to NAD_1983_HARN).
        /// </summary>
        public const int PE_GT_GUAM_1963_TO_WGS_1984_SAIPAN = 108299;
        public const int PE_GT_NAD_1983_HARN_TO_WGS_1984_SAIPAN = 108300;
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS_NTV2_MARITIMES = 108302;
        public const int PE_GT_POHNPEI_TO_WGS_1984 = 108303;
        public const int PE_GT_GUAM_1963_TO_NAD_1983_HARN_SAIPAN = 108304;
        public const int PE_GT_GUAM_1963_TO_NAD_1983_HARN_ROTA = 108305;
        public const int PE_GT_OLD_HAWAIIAN_TO_NAD_1983_HARN_HI = 108306;
        public const int PE_GT_NAD_1983_HARN_PACP00_MARP00_TO_WGS_1984 = 108307;
        /// <summary>
        /// From 108308 to 108329 the D48 names come in pairs with the same ending: ETRS_1989 on the
        /// even value and WGS_1984 on the next odd one. For example D48_TO_ETRS_1989_GORENJSKA is
        /// 108318 and D48_TO_WGS_1984_GORENJSKA is 108319.
        /// </summary>
        public const int PE_GT_D48_TO_ETRS_1989_2007 = 108308;
        public const int PE_GT_D48_TO_WGS_1984_2007 = 108309;
        public const int PE_GT_D48_TO_ETRS_1989_ZAH_SLO = 108310;
        public const int PE_GT_D48_TO_WGS_1984_ZAH_SLO = 108311;
        public const int PE_GT_D48_TO_ETRS_1989_SV_SLO = 108312;
        public const int PE_GT_D48_TO_WGS_1984_SV_SLO = 108313;
        public const int PE_GT_D48_TO_ETRS_1989_JV_SLO = 108314;
        public const int PE_GT_D48_TO_WGS_1984_JV_SLO = 108315;
        public const int PE_GT_D48_TO_ETRS_1989_STAJERSKA = 108316;
        public const int PE_GT_D48_TO_WGS_1984_STAJERSKA = 108317;
        public const int PE_GT_D48_TO_ETRS_1989_GORENJSKA = 108318;
        public const int PE_GT_D48_TO_WGS_1984_GORENJSKA = 108319;
        public const int PE_GT_D48_TO_ETRS_1989_OSR_SLO = 108320;
        public const int PE_GT_D48_TO_WGS_1984_OSR_SLO = 108321;
        public const int PE_GT_D48_TO_ETRS_1989_DOLENJSKA = 108322;
        public const int PE_GT_D48_TO_WGS_1984_DOLENJSKA = 108323;
        public const int PE_GT_D48_TO_ETRS_1989_JUZ_SLO = 108324;
        public const int PE_GT_D48_TO_WGS_1984_JUZ_SLO = 108325;
        public const int PE_GT_D48_TO_ETRS_1989_PRIMORSKA = 108326;
        public const int PE_GT_D48_TO_WGS_1984_PRIMORSKA = 108327;
        public const int PE_GT_D48_TO_ETRS_1989_POMURJE = 108328;
        public const int PE_GT_D48_TO_WGS_1984_POMURJE = 108329;
        public const int PE_GT_OLD_HAWAIIAN_INTL_1924_TO_WGS_1984_MEAN = 108330;
        public const int PE_GT_OLD_HAWAIIAN_INTL_1924_TO_WGS_1984_HAWAII = 108331;
        public const int PE_GT_OLD_HAWAIIAN_INTL_1924_TO_WGS_1984_KAUAI = 108332;
        public const int PE_GT_OLD_HAWAIIAN_INTL_1924_TO_WGS_1984_MAUI = 108333;
        public const int PE_GT_OLD_HAWAIIAN_INTL_1924_TO_WGS_1984_OAHU = 108334;
        public const int PE_GT_ED_1950_TO_WGS_1984_NGA_7PAR = 108335;
        public const int PE_GT_OSGB_1936_TO_WGS_1984_NGA_7PAR = 108336;
        public const int PE_GT_HONG_KONG_1980_TO_ITRF_1996 = 108337;
        /// <summary>
        /// From 108338 to 108340 the GRAD names lead from a longer name to the same name without
        /// _GRAD, for CARTHAGE, VOIROL_1875 and VOIROL_1879.
        /// </summary>
        public const int PE_GT_CARTHAGE_GRAD_TO_CARTHAGE = 108338;
        public const int PE_GT_VOIROL_1875_GRAD_TO_VOIROL_1875 = 108339;
        public const int PE_GT_VOIROL_1879_GRAD_TO_VOIROL_1879 = 108340;
        /// <summary>
        /// From 108341 to 108352 the OBSERV_METEOR_1939 names use the four runs of three seen for
        /// PORTO_SANTO_1936, shifted by 181: PTRA08 7PAR at 108340 plus n, PTRA08 3PAR at 108343
        /// plus n, WGS_1984 7PAR at 108346 plus n, WGS_1984 3PAR at 108349 plus n.
        /// </summary>
        public const int PE_GT_OBSERV_METEOR_1939_TO_PTRA08_1_7PAR = 108341;
        public const int PE_GT_OBSERV_METEOR_1939_TO_PTRA08_2_7PAR = 108342;
        public const int PE_GT_OBSERV_METEOR_1939_TO_PTRA08_3_7PAR = 108343;
        public const int PE_GT_OBSERV_METEOR_1939_TO_PTRA08_1_3PAR = 108344;
        public const int PE_GT_OBSERV_METEOR_1939_TO_PTRA08_2_3PAR = 108345;
        public const int PE_GT_OBSERV_METEOR_1939_TO_PTRA08_3_3PAR = 108346;
        public const int PE_GT_OBSERV_METEOR_1939_TO_WGS_1984_1_7PAR = 108347;
        public const int PE_GT_OBSERV_METEOR_1939_TO_WGS_1984_2_7PAR = 108348;
        public const int PE_GT_OBSERV_METEOR_1939_TO_WGS_1984_3_7PAR = 108349;
        public const int PE_GT_OBSERV_METEOR_1939_TO_WGS_1984_1_3PAR = 108350;
        public const int PE_GT_OBSERV_METEOR_1939_TO_WGS_1984_2_3PAR = 108351;
        public const int PE_GT_OBSERV_METEOR_1939_TO_WGS_1984_3_3PAR = 108352;
        /// <summary>
        /// From 108353 to 108357 the names target NAD_1983_2011, from ITRF_2000, WGS_1984_ITRF00,
        /// NAD_1983_HARN, NAD_1983_NSRS2007 and NAD_1983_CORS96 in that order.
        /// </summary>
        public const int PE_GT_ITRF_2000_TO_NAD_1983_2011 = 108353;
        public const int PE_GT_WGS_1984_ITRF00_TO_NAD_1983_2011 = 108354;
        public const int PE_GT_NAD_1983_HARN_TO_NAD_1983_2011 = 108355;
        public const int PE_GT_NAD_1983_NSRS2007_TO_NAD_1983_2011 = 108356;
        public const int PE_GT_NAD_1983_CORS96_TO_NAD_1983_2011 = 108357;
        public const int PE_GT_ED_1950_TO_ETRS_1989_NTV2_CATALONIA = 108358;
        public const int PE_GT_ED_1950_TO_WGS_1984_NTV2_CATALONIA = 108359;
        public const int PE_GT_AGD_1984_TO_GDA_1994_NTV2_QUEENSLAND = 108453;
        public const int PE_GT_AMERSFOORT_TO_WGS_1984_2008_MB = 108457;
        /// <summary>
        /// RGNC_1991_TO_IGN72_GRANDE_TERRE_NTV2 and RGNC_1991_TO_NEA74_NOUMEA_NTV2 are 108471 and
        /// 108472; no member holds 108454 to 108456 or 108458 to 108470.
        /// </summary>
        public const int PE_GT_RGNC_1991_TO_IGN72_GRANDE_TERRE_NTV2 = 108471;
        public const int PE_GT_RGNC_1991_TO_NEA74_NOUMEA_NTV2 = 108472;
        /// <summary>
        /// ED_1950_TO_WGS_1984_32 is the largest value in the class and sits far above its
        /// neighbours by suffix, _31 at 1810 and _33 at 1985.
        /// </summary>
        public const int PE_GT_ED_1987_TO_WGS_1984_2 = 108856;
        public const int PE_GT_ED_1950_TO_WGS_1984_32 = 108857;

        /// <summary>
        /// The names from here to the end of the class reuse values already given above.
        /// NAD_1983_CSRS98_TO_WGS_1984 equals NAD_1983_CSRS_TO_WGS_1984, so either name compares
        /// equal to 1473.
        /// </summary>
        public const int PE_GT_NAD_1983_CSRS98_TO_WGS_1984 = 1473;
        /// <summary>
        /// QATAR_TO_WGS_1984 equals QATAR_1974_TO_WGS_1984_1.
        /// </summary>
        public const int PE_GT_QATAR_TO_WGS_1984 = 1561;
        /// <summary>
        /// NZGD_1949_TO_NZGD_2000_3PAR equals NZGD_1949_TO_NZGD_2000_1.
        /// </summary>
        public const int PE_GT_NZGD_1949_TO_NZGD_2000_3PAR = 1566;
        /// <summary>
        /// NZGD_1949_TO_NZGD_2000_NTV2 equals NZGD_1949_TO_NZGD_2000_3, not _2.
        /// </summary>
        public const int PE_GT_NZGD_1949_TO_NZGD_2000_NTV2 = 1568;
        /// <summary>
        /// AGD_1984_TO_GDA_1994_NTV2_WESTERN equals AGD_1984_TO_GDA_1994_4.
        /// </summary>
        public const int PE_GT_AGD_1984_TO_GDA_1994_NTV2_WESTERN = 1593;
        /// <summary>
        /// AGD_1966_TO_GDA_1994_NTV2_SOUTHEAST equals AGD_1966_TO_GDA_1994_10.
        /// </summary>
        public const int PE_GT_AGD_1966_TO_GDA_1994_NTV2_SOUTHEAST = 1596;
        /// <summary>
        /// NZGD_1949_TO_NZGD_2000_7PAR equals NZGD_1949_TO_NZGD_2000_2, so the three NZGD names
        /// here map to 1566, 1568 and 1701.
        /// </summary>
        public const int PE_GT_NZGD_1949_TO_NZGD_2000_7PAR = 1701;
        /// <summary>
        /// AMERSFOORT_TO_ETRF_1989 equals AMERSFOORT_TO_ETRS_1989, even though the names differ in
        /// the target's last letter.
        /// </summary>
        public const int PE_GT_AMERSFOORT_TO_ETRF_1989 = 1751;
        /// <summary>
        /// ATS_1977_TO_NAD_1983_CSRS98_NTV2_NB equals ATS_1977_TO_NAD_1983_CSRS_NTV2_NB.
        /// </summary>
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS98_NTV2_NB = 1841;
        /// <summary>
        /// NAD_1983_CSRS98_TO_WGS_1984_1 equals NAD_1983_CSRS_TO_WGS_1984_1.
        /// </summary>
        public const int PE_GT_NAD_1983_CSRS98_TO_WGS_1984_1 = 1842;
        /// <summary>
        /// NAD_1983_TO_NAD_1983_CSRS98_1 equals NAD_1983_TO_NAD_1983_CSRS_1.
        /// </summary>
        public const int PE_GT_NAD_1983_TO_NAD_1983_CSRS98_1 = 1843;
        /// <summary>
        /// NAD_1927_TO_NAD_1983_CSRS98_1 equals NAD_1927_TO_NAD_1983_CSRS_1.
        /// </summary>
        public const int PE_GT_NAD_1927_TO_NAD_1983_CSRS98_1 = 1844;
        /// <summary>
        /// NAD_1927_CGQ77_TO_NAD_1983_CSRS98 equals NAD_1927_CGQ77_TO_NAD_1983_CSRS.
        /// </summary>
        public const int PE_GT_NAD_1927_CGQ77_TO_NAD_1983_CSRS98 = 1845;
        /// <summary>
        /// This name and the next two all equal ATS_1977_TO_NAD_1983_CSRS_2, so 1846 carries four
        /// names in all, and code that reads the value back cannot tell which one was used.
        /// </summary>
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS98_2 = 1846;
        /// <summary>
        /// The NTV2_PEI ending has no counterpart in the first block; this name still equals
        /// ATS_1977_TO_NAD_1983_CSRS_2.
        /// </summary>
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS98_NTV2_PEI = 1846;
        /// <summary>
        /// Same value as the two names above, with CSRS in place of CSRS98.
        /// </summary>
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS_NTV2_PEI = 1846;
        /// <summary>
        /// NAD_1927_TO_NAD_1983_CSRS98_2 equals NAD_1927_TO_NAD_1983_CSRS_2.
        /// </summary>
        public const int PE_GT_NAD_1927_TO_NAD_1983_CSRS98_2 = 1847;
        /// <summary>
        /// NAD_1983_TO_NAD_1983_CSRS98_2 equals NAD_1983_TO_NAD_1983_CSRS_2.
        /// </summary>
        public const int PE_GT_NAD_1983_TO_NAD_1983_CSRS98_2 = 1848;
        /// <summary>
        /// NAD_1983_TO_NAD_1983_CSRS98_3 equals NAD_1983_TO_NAD_1983_CSRS_3.
        /// </summary>
        public const int PE_GT_NAD_1983_TO_NAD_1983_CSRS98_3 = 1849;
        /// <summary>
        /// ATS_1977_TO_NAD_1983_CSRS98_NTV2_NS equals ATS_1977_TO_NAD_1983_CSRS_NTV2_NS.
        /// </summary>
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS98_NTV2_NS = 1850;
        /// <summary>
        /// TAHAA_TO_WGS_1984_1 equals TAHAA_1954_TO_WGS_1984_1; the name without the year is only a
        /// second name for it.
        /// </summary>
        public const int PE_GT_TAHAA_TO_WGS_1984_1 = 1913;
        /// <summary>
        /// TAHITI_TO_WGS_1984_1 equals TAHITI_1952_TO_WGS_1984_1, not the TAHITI_1979 names.
        /// </summary>
        public const int PE_GT_TAHITI_TO_WGS_1984_1 = 1924;
        /// <summary>
        /// PITON_DES_NEIGES_TO_RGR_1992_1 equals REUNION_1947_TO_RGR_1992_1, so these two
        /// differently named sources share one value.
        /// </summary>
        public const int PE_GT_PITON_DES_NEIGES_TO_RGR_1992_1 = 1926;
        /// <summary>
        /// NAD_1983_CSRS98_TO_WGS_1984_2 equals NAD_1983_CSRS_TO_WGS_1984_2.
        /// </summary>
        public const int PE_GT_NAD_1983_CSRS98_TO_WGS_1984_2 = 1946;
        /// <summary>
        /// NAD_1983_TO_NAD_1983_CSRS98_4 equals NAD_1983_TO_NAD_1983_CSRS_4.
        /// </summary>
        public const int PE_GT_NAD_1983_TO_NAD_1983_CSRS98_4 = 1950;
        /// <summary>
        /// RGR_1992_TO_PITON_DES_NEIGES_1 equals RGR_1992_TO_REUNION_1947_1, the reverse of the
        /// pair two entries above.
        /// </summary>
        public const int PE_GT_RGR_1992_TO_PITON_DES_NEIGES_1 = 1964;
        /// <summary>
        /// PE_GT_PRS_1992_To_WGS_1984_1 differs from PE_GT_PRS_1992_TO_WGS_1984_1 only in the case
        /// of To. C# identifiers are case-sensitive, so both compile as separate members with the
        /// same value.
        /// </summary>
        public const int PE_GT_PRS_1992_To_WGS_1984_1 = 15708;
        /// <summary>
        /// REUNION_TO_WGS_1984_NGA equals REUNION_1947_TO_WGS_1984_2.
        /// </summary>
        public const int PE_GT_REUNION_TO_WGS_1984_NGA = 15751;
        /// <summary>
        /// PE_GT_K0_1949_TO_WGS_1984_1 equals KERGUELEN_ISLAND_1949_TO_WGS_1984_1.
        /// </summary>
        public const int PE_GT_K0_1949_TO_WGS_1984_1 = 15850;
        /// <summary>
        /// AMERSFOORT_TO_WGS_1984_3X equals AMERSFOORT_TO_WGS_1984_3, unlike _4X, which holds its
        /// own value.
        /// </summary>
        public const int PE_GT_AMERSFOORT_TO_WGS_1984_3X = 15934;
        /// <summary>
        /// S_JTSK_TO_WGS_1984_3 equals S_JTSK_TO_WGS_1984_NGA. It is the only _3 WGS_1984 name for
        /// S_JTSK, and its value is above _4 (4836) and _5 (5239).
        /// </summary>
        public const int PE_GT_S_JTSK_TO_WGS_1984_3 = 15965;
        /// <summary>
        /// ATS_1977_TO_NAD_1983_CSRS98_NTV2_MARITIMES equals
        /// ATS_1977_TO_NAD_1983_CSRS_NTV2_MARITIMES, and it is the last and largest of the reused
        /// values.
        /// </summary>
        public const int PE_GT_ATS_1977_TO_NAD_1983_CSRS98_NTV2_MARITIMES = 108302;
    }
}
