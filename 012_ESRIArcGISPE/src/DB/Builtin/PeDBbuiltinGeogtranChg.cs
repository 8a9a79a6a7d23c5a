/*
 * Builds a fixed lookup table of 414 integer pairs once and hands the same table to every caller.
 * The static constructor fills a temporary jagged array row by row, then publishes it in one
 * assignment to the private field. getList only returns that field and does no search or copy. In
 * every row the first value is unique and the first values rise strictly from top to bottom. The
 * second values follow no order and some repeat, so the table maps in one direction only.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /// <summary>
    /// Static-only holder: it has no instance state, and the whole table is set up by the static
    /// constructor before getList can return it.
    /// </summary>
    internal class PeDBbuiltinGeogtranChg
    {
        #region private static members
       
         /// <summary>
         /// Holds the finished table, one two-element row per pair, with the first element as the
         /// key and the second as the mapped value. It is written once at the end of the static
         /// constructor and never again here.
         /// </summary>
         private static int[][] list;
        #endregion
        #region internal methods
        /// <summary>
        /// Returns the field itself, not a copy, so each call gets the same array object. A row
        /// changed through one returned reference is seen by every later caller. The runtime runs
        /// the static constructor before this method's first call, so the result is the fully built
        /// 414-row table and not null.
        /// </summary>
        internal static int[][] getList()
        {
             return list;

        }
        #endregion
        /// <summary>
        /// Runs once per application domain, before the first use of getList. If any statement here
        /// throws, the type fails to initialize, and every later access to the class throws a
        /// TypeInitializationException rather than returning a partial table.
        /// </summary>
        static PeDBbuiltinGeogtranChg()
        {
            // The length 414 must equal the highest row index plus one (413 + 1). A row added at
            // index 414 without raising this number throws IndexOutOfRangeException during type
            // initialization. A larger length with no matching row leaves a null entry at the end,
            // and any code that reads both elements of every row would fail on it.
            int[][] tmp =new int[414][];
            // Row layout used throughout: index 0 is the source value and index 1 the value it
            // maps to. The first block, from 1472 up to 1915, sits below the long 8000-series
            // block that follows, which keeps the first column ascending.
            tmp[0]=new int[] {1472,1841};
            tmp[1]=new int[] {1508,1753};
            tmp[2]=new int[] {1510,1766};
            tmp[3]=new int[] {1519,1765};
            tmp[4]=new int[] {1534,1754};
            tmp[5]=new int[] {1548,1877};
            // Not every second value here is near its first value: 1549 maps to 15754, well
            // outside the 17xx and 18xx range of its neighbours.
            tmp[6]=new int[] {1549,15754};
            tmp[7]=new int[] {1571,1751};
            tmp[8]=new int[] {1572,1843};
            tmp[9]=new int[] {1574,1844};
            tmp[10]=new int[] {1576,1845};
            tmp[11]=new int[] {1599,1846};
            tmp[12]=new int[] {1600,1847};
            tmp[13]=new int[] {1601,1848};
            tmp[14]=new int[] {1602,1849};
            tmp[15]=new int[] {1915,15850};
            // From 8000 on, many rows keep a fixed offset: the second value is the first minus
            // 6900, so 8000 gives 1100 and 8040 gives 1140. The offset is only a pattern in the
            // data, and the rows below break it, so each pair must be stored and not computed.
            tmp[16]=new int[] {8000,1100};
            tmp[17]=new int[] {8001,1101};
            tmp[18]=new int[] {8002,1102};
            tmp[19]=new int[] {8003,1103};
            tmp[20]=new int[] {8004,1104};
            tmp[21]=new int[] {8005,1105};
            tmp[22]=new int[] {8006,1106};
            tmp[23]=new int[] {8007,1107};
            tmp[24]=new int[] {8008,1108};
            tmp[25]=new int[] {8009,1109};
            tmp[26]=new int[] {8010,1110};
            tmp[27]=new int[] {8011,1111};
            tmp[28]=new int[] {8012,1112};
            tmp[29]=new int[] {8013,1113};
            tmp[30]=new int[] {8014,1114};
            tmp[31]=new int[] {8015,1115};
            tmp[32]=new int[] {8016,1116};
            tmp[33]=new int[] {8017,1117};
            tmp[34]=new int[] {8018,1118};
            tmp[35]=new int[] {8019,1119};
            tmp[36]=new int[] {8020,1120};
            tmp[37]=new int[] {8021,1121};
            tmp[38]=new int[] {8022,1122};
            tmp[39]=new int[] {8023,1123};
            tmp[40]=new int[] {8024,1124};
            tmp[41]=new int[] {8025,1125};
            tmp[42]=new int[] {8026,1126};
            tmp[43]=new int[] {8027,1127};
            tmp[44]=new int[] {8028,1128};
            tmp[45]=new int[] {8029,1129};
            tmp[46]=new int[] {8030,1130};
            tmp[47]=new int[] {8031,1131};
            tmp[48]=new int[] {8032,1132};
            tmp[49]=new int[] {8033,1133};
            tmp[50]=new int[] {8034,1134};
            tmp[51]=new int[] {8035,1135};
            tmp[52]=new int[] {8036,1136};
            tmp[53]=new int[] {8037,1137};
            tmp[54]=new int[] {8038,1138};
            tmp[55]=new int[] {8039,1139};
            tmp[56]=new int[] {8040,1140};
            // Breaks the minus-6900 pattern: 8041 maps to 108275, not 1141. A formula in place of
            // the table would give the wrong answer for this key.
            tmp[57]=new int[] {8041,108275};
            tmp[58]=new int[] {8042,1142};
            tmp[59]=new int[] {8043,1143};
            tmp[60]=new int[] {8044,1144};
            tmp[61]=new int[] {8045,1145};
            // Keys 8046 and 8047 have no row, so a lookup for either finds no match in this table.
            // The pattern then resumes, with 8048 mapping to 1148.
            tmp[62]=new int[] {8048,1148};
            tmp[63]=new int[] {8049,108195};
            tmp[64]=new int[] {8050,1150};
            tmp[65]=new int[] {8051,1151};
            tmp[66]=new int[] {8052,1152};
            tmp[67]=new int[] {8053,1153};
            tmp[68]=new int[] {8054,1154};
            tmp[69]=new int[] {8055,1155};
            tmp[70]=new int[] {8056,1156};
            tmp[71]=new int[] {8057,1157};
            tmp[72]=new int[] {8058,1158};
            tmp[73]=new int[] {8059,1159};
            tmp[74]=new int[] {8060,1160};
            tmp[75]=new int[] {8061,1161};
            tmp[76]=new int[] {8062,1162};
            tmp[77]=new int[] {8063,1163};
            tmp[78]=new int[] {8064,1164};
            tmp[79]=new int[] {8065,1165};
            tmp[80]=new int[] {8066,1166};
            tmp[81]=new int[] {8067,1167};
            tmp[82]=new int[] {8068,1168};
            tmp[83]=new int[] {8069,1169};
            tmp[84]=new int[] {8070,1170};
            tmp[85]=new int[] {8071,1171};
            tmp[86]=new int[] {8072,1172};
            tmp[87]=new int[] {8073,1173};
            // Key 8094 has no row; the table jumps from 8093 to 8095.
            tmp[88]=new int[] {8074,1174};
            tmp[89]=new int[] {8075,1175};
            tmp[90]=new int[] {8076,1176};
            tmp[91]=new int[] {8077,1177};
            tmp[92]=new int[] {8078,1178};
            tmp[93]=new int[] {8079,1179};
            tmp[94]=new int[] {8080,1180};
            tmp[95]=new int[] {8081,1181};
            tmp[96]=new int[] {8082,1182};
            tmp[97]=new int[] {8083,1183};
            tmp[98]=new int[] {8084,1184};
            tmp[99]=new int[] {8085,1185};
            tmp[100]=new int[] {8086,1186};
            tmp[101]=new int[] {8087,1187};
            tmp[102]=new int[] {8088,1188};
            tmp[103]=new int[] {8089,1189};
            tmp[104]=new int[] {8090,1190};
            tmp[105]=new int[] {8091,1191};
            tmp[106]=new int[] {8092,1192};
            tmp[107]=new int[] {8093,1193};
            tmp[108]=new int[] {8095,1195};
            tmp[109]=new int[] {8096,1196};
            tmp[110]=new int[] {8097,1197};
            tmp[111]=new int[] {8098,1198};
            tmp[112]=new int[] {8099,1199};
            tmp[113]=new int[] {8100,1200};
            tmp[114]=new int[] {8101,1201};
            tmp[115]=new int[] {8102,1202};
            tmp[116]=new int[] {8103,1203};
            tmp[117]=new int[] {8104,1204};
            tmp[118]=new int[] {8105,1205};
            tmp[119]=new int[] {8106,1206};
            tmp[120]=new int[] {8107,1207};
            tmp[121]=new int[] {8108,1208};
            tmp[122]=new int[] {8109,1209};
            // The fixed-offset run ends at 8109: 8110 maps to 1561, and from 8112 the second
            // values start a run at 1864.
            tmp[123]=new int[] {8110,1561};
            tmp[124]=new int[] {8112,1864};
            tmp[125]=new int[] {8113,1865};
            tmp[126]=new int[] {8114,1866};
            tmp[127]=new int[] {8115,1867};
            // Here the second values drop back below those of the rows above: 8137 and 8138 map to
            // 1146 and 1147. The second column is therefore not sorted, and only the first column
            // can be searched by order.
            tmp[128]=new int[] {8116,1868};
            tmp[129]=new int[] {8117,1869};
            tmp[130]=new int[] {8118,1870};
            tmp[131]=new int[] {8119,1871};
            tmp[132]=new int[] {8120,1872};
            // Keys 8142 to 8147 have no rows; the first column skips straight from 8141 to 8148.
            tmp[133]=new int[] {8121,1873};
            tmp[134]=new int[] {8122,1874};
            tmp[135]=new int[] {8123,1875};
            tmp[136]=new int[] {8124,1876};
            tmp[137]=new int[] {8125,1225};
            tmp[138]=new int[] {8126,1226};
            tmp[139]=new int[] {8127,1227};
            tmp[140]=new int[] {8128,1228};
            tmp[141]=new int[] {8129,1229};
            tmp[142]=new int[] {8130,1230};
            tmp[143]=new int[] {8131,1231};
            // This stretch mixes the fixed offset with other targets. For example, 8160 maps to
            // 1764 and 8162 to 1755, while 8164 maps to 1260 (8164 - 6900 = 1264 would not match).
            tmp[144]=new int[] {8132,1232};
            tmp[145]=new int[] {8133,1233};
            tmp[146]=new int[] {8134,1234};
            tmp[147]=new int[] {8135,1235};
            tmp[148]=new int[] {8137,1146};
            tmp[149]=new int[] {8138,1147};
            tmp[150]=new int[] {8139,1236};
            tmp[151]=new int[] {8140,1237};
            tmp[152]=new int[] {8141,1238};
            tmp[153]=new int[] {8148,1245};
            tmp[154]=new int[] {8149,1246};
            tmp[155]=new int[] {8150,1247};
            tmp[156]=new int[] {8151,1248};
            tmp[157]=new int[] {8152,1249};
            tmp[158]=new int[] {8153,1250};
            tmp[159]=new int[] {8154,1251};
            tmp[160]=new int[] {8155,1252};
            tmp[161]=new int[] {8156,1253};
            tmp[162]=new int[] {8157,1254};
            tmp[163]=new int[] {8159,1256};
            tmp[164]=new int[] {8160,1764};
            tmp[165]=new int[] {8162,1755};
            tmp[166]=new int[] {8163,1756};
            tmp[167]=new int[] {8164,1260};
            tmp[168]=new int[] {8165,1757};
            tmp[169]=new int[] {8166,1262};
            tmp[170]=new int[] {8167,1758};
            tmp[171]=new int[] {8168,1264};
            tmp[172]=new int[] {8169,1265};
            tmp[173]=new int[] {8170,1266};
            tmp[174]=new int[] {8172,1759};
            tmp[175]=new int[] {8173,1760};
            tmp[176]=new int[] {8180,1271};
            tmp[177]=new int[] {8181,1272};
            tmp[178]=new int[] {8184,1275};
            tmp[179]=new int[] {8185,1276};
            tmp[180]=new int[] {8187,1277};
            tmp[181]=new int[] {8189,1278};
            tmp[182]=new int[] {8191,1279};
            tmp[183]=new int[] {8193,1280};
            tmp[184]=new int[] {8195,1680};
            tmp[185]=new int[] {8196,1282};
            tmp[186]=new int[] {8197,1274};
            tmp[187]=new int[] {8198,1283};
            tmp[188]=new int[] {8200,1287};
            tmp[189]=new int[] {8201,1288};
            tmp[190]=new int[] {8202,1289};
            tmp[191]=new int[] {8203,1290};
            tmp[192]=new int[] {8204,1291};
            tmp[193]=new int[] {8205,1292};
            tmp[194]=new int[] {8206,1293};
            tmp[195]=new int[] {8207,1284};
            tmp[196]=new int[] {8208,1285};
            tmp[197]=new int[] {8209,1286};
            tmp[198]=new int[] {8210,1294};
            tmp[199]=new int[] {8213,1296};
            tmp[200]=new int[] {8214,1297};
            tmp[201]=new int[] {8216,1298};
            tmp[202]=new int[] {8218,1299};
            tmp[203]=new int[] {8220,1300};
            tmp[204]=new int[] {8222,1301};
            tmp[205]=new int[] {8224,1302};
            tmp[206]=new int[] {8225,1303};
            tmp[207]=new int[] {8226,1304};
            tmp[208]=new int[] {8227,1305};
            tmp[209]=new int[] {8228,1306};
            tmp[210]=new int[] {8229,1307};
            tmp[211]=new int[] {8232,1308};
            // Another 108xxx target inside the 8000-series block: 8233 maps to 108192, and 8235
            // maps to 108198 two rows down.
            tmp[212]=new int[] {8233,108192};
            tmp[213]=new int[] {8235,108198};
            tmp[214]=new int[] {8237,1311};
            tmp[215]=new int[] {8244,1313};
            tmp[216]=new int[] {8246,1314};
            tmp[217]=new int[] {8247,1315};
            tmp[218]=new int[] {8248,1316};
            tmp[219]=new int[] {8249,1317};
            tmp[220]=new int[] {8250,1318};
            tmp[221]=new int[] {8251,1319};
            tmp[222]=new int[] {8252,1320};
            tmp[223]=new int[] {8253,1321};
            tmp[224]=new int[] {8254,1322};
            tmp[225]=new int[] {8255,1323};
            tmp[226]=new int[] {8256,1324};
            tmp[227]=new int[] {8257,1325};
            tmp[228]=new int[] {8258,1326};
            tmp[229]=new int[] {8259,1327};
            tmp[230]=new int[] {8260,1328};
            tmp[231]=new int[] {8261,1329};
            tmp[232]=new int[] {8262,1330};
            tmp[233]=new int[] {8264,108194};
            tmp[234]=new int[] {8265,1332};
            tmp[235]=new int[] {8266,1333};
            tmp[236]=new int[] {8267,1334};
            tmp[237]=new int[] {8278,1446};
            tmp[238]=new int[] {8370,1438};
            tmp[239]=new int[] {8371,1439};
            tmp[240]=new int[] {8372,1440};
            tmp[241]=new int[] {8373,1441};
            tmp[242]=new int[] {8374,1442};
            tmp[243]=new int[] {8375,1443};
            tmp[244]=new int[] {8376,1444};
            tmp[245]=new int[] {8377,1445};
            tmp[246]=new int[] {8395,1458};
            tmp[247]=new int[] {8397,1459};
            tmp[248]=new int[] {8399,1460};
            tmp[249]=new int[] {8405,1463};
            tmp[250]=new int[] {8407,1464};
            tmp[251]=new int[] {8411,1762};
            tmp[252]=new int[] {8413,1469};
            tmp[253]=new int[] {8414,1470};
            tmp[254]=new int[] {8417,1473};
            tmp[255]=new int[] {8419,1474};
            tmp[256]=new int[] {8420,1475};
            tmp[257]=new int[] {8421,1476};
            tmp[258]=new int[] {8422,1477};
            tmp[259]=new int[] {8423,1478};
            tmp[260]=new int[] {8424,1479};
            tmp[261]=new int[] {8425,1480};
            tmp[262]=new int[] {8426,1481};
            tmp[263]=new int[] {8427,1482};
            tmp[264]=new int[] {8428,1483};
            tmp[265]=new int[] {8429,1484};
            tmp[266]=new int[] {8430,1485};
            tmp[267]=new int[] {8431,1486};
            tmp[268]=new int[] {8432,1487};
            // 1753 is also the second value of row 1 (1508), so two keys share one mapped value. A
            // reverse lookup from 1753 is ambiguous, and code that builds a dictionary keyed on
            // the second column would hit a duplicate-key error.
            tmp[269]=new int[] {8433,1488};
            tmp[270]=new int[] {8434,1489};
            // 1766 repeats row 2's value (1510 maps to 1766), a second many-to-one case in this
            // table.
            tmp[271]=new int[] {8435,1490};
            tmp[272]=new int[] {8436,1491};
            tmp[273]=new int[] {8437,1492};
            tmp[274]=new int[] {8438,1493};
            tmp[275]=new int[] {8439,1494};
            tmp[276]=new int[] {8440,1495};
            tmp[277]=new int[] {8441,1496};
            tmp[278]=new int[] {8442,1497};
            tmp[279]=new int[] {8443,1498};
            tmp[280]=new int[] {8444,1499};
            tmp[281]=new int[] {8445,1500};
            tmp[282]=new int[] {8446,1501};
            tmp[283]=new int[] {8447,1502};
            tmp[284]=new int[] {8448,1503};
            tmp[285]=new int[] {8449,1504};
            tmp[286]=new int[] {8450,1505};
            // The first column jumps from 8552 to 15748 and keeps rising. Any row inserted between
            // blocks must keep this strict ascending order of first values, since no other code
            // here sorts the table.
            tmp[287]=new int[] {8451,1506};
            tmp[288]=new int[] {8452,1507};
            tmp[289]=new int[] {8455,1753};
            tmp[290]=new int[] {8456,1509};
            tmp[291]=new int[] {8458,1766};
            // The largest block starts here: keys from 108001 to 108890, with gaps. These keys are
            // the only ones above 100000, so they are placed after the 15xxx rows to keep the
            // column ascending.
            tmp[292]=new int[] {8459,1511};
            tmp[293]=new int[] {8490,1512};
            tmp[294]=new int[] {8491,1513};
            tmp[295]=new int[] {8492,1514};
            tmp[296]=new int[] {8494,1515};
            tmp[297]=new int[] {8495,1516};
            tmp[298]=new int[] {8501,1520};
            tmp[299]=new int[] {8502,1521};
            tmp[300]=new int[] {8503,1522};
            tmp[301]=new int[] {8504,1523};
            tmp[302]=new int[] {8505,1524};
            tmp[303]=new int[] {8506,1525};
            tmp[304]=new int[] {8507,1526};
            tmp[305]=new int[] {8551,1553};
            tmp[306]=new int[] {8552,1554};
            tmp[307]=new int[] {15748,15928};
            tmp[308]=new int[] {15749,15929};
            tmp[309]=new int[] {15768,4835};
            tmp[310]=new int[] {15780,1210};
            tmp[311]=new int[] {15930,4461};
            tmp[312]=new int[] {108001,1241};
            tmp[313]=new int[] {108002,1243};
            tmp[314]=new int[] {108004,1454};
            tmp[315]=new int[] {108005,1457};
            // 1751 appears a third time as a shared target: row 7 (1571) also maps to it. Together
            // with 1753 and 1766, this shows the table maps many keys to one value in places.
            tmp[316]=new int[] {108006,1455};
            tmp[317]=new int[] {108007,1456};
            tmp[318]=new int[] {108008,15824};
            tmp[319]=new int[] {108009,15825};
            tmp[320]=new int[] {108010,15826};
            // Neighbouring keys need not map to neighbouring values: 108218 maps to 15818 and
            // 108219 to 15817, in descending order.
            tmp[321]=new int[] {108011,15827};
            tmp[322]=new int[] {108012,15828};
            tmp[323]=new int[] {108101,1084};
            tmp[324]=new int[] {108103,15483};
            tmp[325]=new int[] {108104,1767};
            tmp[326]=new int[] {108105,1951};
            tmp[327]=new int[] {108131,1566};
            tmp[328]=new int[] {108132,1701};
            tmp[329]=new int[] {108140,1704};
            tmp[330]=new int[] {108141,1706};
            tmp[331]=new int[] {108142,1707};
            tmp[332]=new int[] {108143,1068};
            tmp[333]=new int[] {108144,1705};
            tmp[334]=new int[] {108152,5037};
            tmp[335]=new int[] {108154,5036};
            tmp[336]=new int[] {108191,1751};
            tmp[337]=new int[] {108203,1082};
            tmp[338]=new int[] {108204,1081};
            tmp[339]=new int[] {108205,1080};
            tmp[340]=new int[] {108215,1073};
            tmp[341]=new int[] {108218,15818};
            tmp[342]=new int[] {108219,15817};
            tmp[343]=new int[] {108221,4832};
            tmp[344]=new int[] {108228,10098};
            tmp[345]=new int[] {108230,10099};
            tmp[346]=new int[] {108231,1066};
            tmp[347]=new int[] {108236,15934};
            tmp[348]=new int[] {108238,1244};
            tmp[349]=new int[] {108239,1257};
            tmp[350]=new int[] {108252,4827};
            tmp[351]=new int[] {108253,4836};
            tmp[352]=new int[] {108254,4829};
            tmp[353]=new int[] {108255,15794};
            tmp[354]=new int[] {108256,15799};
            tmp[355]=new int[] {108257,15796};
            tmp[356]=new int[] {108258,15803};
            tmp[357]=new int[] {108260,15798};
            // From here most keys step by one while the mapped values rise with gaps, for example
            // 108853 to 3817 and 108854 to 3830. The order of the second column still comes only
            // from the data.
            tmp[358]=new int[] {108266,15813};
            tmp[359]=new int[] {108267,15808};
            tmp[360]=new int[] {108270,15965};
            tmp[361]=new int[] {108271,15822};
            tmp[362]=new int[] {108273,15838};
            tmp[363]=new int[] {108274,15836};
            tmp[364]=new int[] {108285,15925};
            tmp[365]=new int[] {108301,1850};
            tmp[366]=new int[] {108454,1593};
            tmp[367]=new int[] {108455,1596};
            tmp[368]=new int[] {108456,4831};
            tmp[369]=new int[] {108458,4830};
            tmp[370]=new int[] {108459,4833};
            tmp[371]=new int[] {108460,1568};
            tmp[372]=new int[] {108461,4476};
            tmp[373]=new int[] {108462,4477};
            tmp[374]=new int[] {108463,4478};
            tmp[375]=new int[] {108464,4290};
            tmp[376]=new int[] {108470,15958};
            tmp[377]=new int[] {108473,15960};
            tmp[378]=new int[] {108853,3817};
            tmp[379]=new int[] {108854,3830};
            tmp[380]=new int[] {108855,3894};
            tmp[381]=new int[] {108858,3914};
            tmp[382]=new int[] {108859,3915};
            tmp[383]=new int[] {108860,3916};
            tmp[384]=new int[] {108861,3917};
            tmp[385]=new int[] {108862,3918};
            tmp[386]=new int[] {108863,3919};
            tmp[387]=new int[] {108864,3921};
            tmp[388]=new int[] {108865,3922};
            tmp[389]=new int[] {108866,3923};
            tmp[390]=new int[] {108867,3924};
            tmp[391]=new int[] {108868,3925};
            tmp[392]=new int[] {108869,3926};
            tmp[393]=new int[] {108870,3927};
            tmp[394]=new int[] {108871,3928};
            tmp[395]=new int[] {108872,3962};
            tmp[396]=new int[] {108873,3963};
            tmp[397]=new int[] {108874,3964};
            tmp[398]=new int[] {108875,3965};
            tmp[399]=new int[] {108876,3971};
            tmp[400]=new int[] {108877,3972};
            tmp[401]=new int[] {108878,3990};
            tmp[402]=new int[] {108879,3998};
            tmp[403]=new int[] {108880,4064};
            tmp[404]=new int[] {108881,4065};
            tmp[405]=new int[] {108882,4066};
            tmp[406]=new int[] {108883,4067};
            tmp[407]=new int[] {108884,4068};
            tmp[408]=new int[] {108885,4069};
            // Breaks the local run: 108886 maps to 4834, between 4069 above and 4076 below.
            tmp[409]=new int[] {108886,4834};
            tmp[410]=new int[] {108887,4076};
            tmp[411]=new int[] {108888,4077};
            tmp[412]=new int[] {108889,4078};
            // The last row, index 413; its index must stay one less than the array length set
            // above. 108890 is the largest key in the table.
            tmp[413]=new int[] {108890,4084};
            // Publishes the table only after every row is filled. Assigning tmp in a single step
            // keeps the field from holding a half-built array.
            list = tmp;
        }
    }
}
