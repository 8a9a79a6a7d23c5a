/*
 * Named integer codes for spheroids, one public const per spheroid and no behaviour. The values
 * fall into separate numeric blocks: a low block between 7001 and 7058, and a high block above
 * 107000 split into a short group, an MN group at 107700–107786, a WI group at 107800–107858 and
 * an XT group at 107900–107970. The low block and the short high group have gaps in their
 * numbering, while the MN, WI and XT groups run without gaps. Every value in the file is distinct.
 */
using ESRI.ArcGIS;

namespace ESRI.ArcGIS.PE
{
/// <summary>
/// Because these are const fields, C# copies each value into every assembly that uses it at compile
/// time. A number changed here only reaches other assemblies after they are rebuilt, and codes
/// already stored in data keep the old value.
/// </summary>
public class PeSpheroidDefs
{
/// <summary>
/// The low block runs from 7001 to 7016 without gaps. Later gaps mean that a range test alone does
/// not prove a constant exists: PeFactoryCodeRangeEntry.checkCode with minimum 7001 and maximum
/// 7058 returns true for 7017, although no constant here has that value.
/// </summary>
public const int PE_S_AIRY_1830 = 7001;
public const int PE_S_AIRY_MOD = 7002;
public const int PE_S_AUSTRALIAN = 7003;
public const int PE_S_BESSEL_1841 = 7004;
public const int PE_S_BESSEL_MOD = 7005;
public const int PE_S_BESSEL_NAMIBIA = 7006;
public const int PE_S_CLARKE_1858 = 7007;
public const int PE_S_CLARKE_1866 = 7008;
public const int PE_S_CLARKE_1866_MICH = 7009;
public const int PE_S_CLARKE_1880_BENOIT = 7010;
public const int PE_S_CLARKE_1880_IGN = 7011;
public const int PE_S_CLARKE_1880_RGS = 7012;
public const int PE_S_CLARKE_1880_ARC = 7013;
public const int PE_S_CLARKE_1880_SGA = 7014;
public const int PE_S_EVEREST_ADJ_1937 = 7015;
public const int PE_S_EVEREST_DEF_1967 = 7016;
/// <summary>
/// 7017 is skipped, since PE_S_EVEREST_DEF_1967 is 7016 and this one is 7018. Code that walks the
/// block by adding one must tolerate missing numbers.
/// </summary>
public const int PE_S_EVEREST_MOD = 7018;
/// <summary>
/// From here the values again rise by one, through PE_S_GRS_1967 at 7036.
/// </summary>
public const int PE_S_GRS_1980 = 7019;
public const int PE_S_HELMERT_1906 = 7020;
public const int PE_S_INDONESIAN = 7021;
public const int PE_S_INTERNATIONAL_1924 = 7022;
public const int PE_S_INTERNATIONAL_1967 = 7023;
public const int PE_S_KRASOVSKY_1940 = 7024;
public const int PE_S_NWL_9D = 7025;
public const int PE_S_NWL_10D = 7026;
public const int PE_S_PLESSIS_1817 = 7027;
public const int PE_S_STRUVE_1860 = 7028;
public const int PE_S_WAR_OFFICE = 7029;
public const int PE_S_WGS_1984 = 7030;
public const int PE_S_GEM_10C = 7031;
public const int PE_S_OSU_86F = 7032;
public const int PE_S_OSU_91A = 7033;
/// <summary>
/// PE_S_CLARKE_1880 at 7034 is a separate code from the six suffixed CLARKE_1880 variants at 7010
/// to 7014 and 7055, and none of them share a value.
/// </summary>
public const int PE_S_CLARKE_1880 = 7034;
/// <summary>
/// PE_S_SPHERE (7035) and the other sphere constants at 7048, 7052, 7057, 107008, 107009 and 107037
/// are all distinct codes, so comparing against one of them does not match the others.
/// </summary>
public const int PE_S_SPHERE = 7035;
public const int PE_S_GRS_1967 = 7036;
/// <summary>
/// After 7036 the numbering jumps to 7041, so 7037 to 7040 have no constant; 7041 to 7045 then
/// follow without gaps.
/// </summary>
public const int PE_S_ATS_1977 = 7041;
public const int PE_S_EVEREST_1830 = 7042;
public const int PE_S_WGS_1972 = 7043;
public const int PE_S_EVEREST_DEF_1962 = 7044;
public const int PE_S_EVEREST_DEF_1975 = 7045;
/// <summary>
/// 7046 and 7047 are skipped. From here the low block continues one by one to 7058, where it ends.
/// </summary>
public const int PE_S_SPHERE_GRS_1980_AUTHALIC = 7048;
public const int PE_S_XIAN_1980 = 7049;
public const int PE_S_GRS_1967_TRUNC = 7050;
public const int PE_S_DANISH_1876 = 7051;
public const int PE_S_SPHERE_CLARKE_1866_AUTHALIC = 7052;
public const int PE_S_HOUGH_1960 = 7053;
public const int PE_S_PZ_1990 = 7054;
public const int PE_S_CLARKE_1880_IFT = 7055;
public const int PE_S_EVEREST_MOD_1969 = 7056;
public const int PE_S_SPHERE_INTL_1924_AUTHALIC = 7057;
/// <summary>
/// PE_S_HUGHES_1980 at 7058 is the highest value in the low block, and the next constant starts the
/// high block at 107001.
/// </summary>
public const int PE_S_HUGHES_1980 = 7058;
/// <summary>
/// The short high group is not contiguous: it holds 107001 to 107004, then 107007 to 107009, then
/// 107037 and 107038.
/// </summary>
public const int PE_S_WGS_1966 = 107001;
public const int PE_S_FISCHER_1960 = 107002;
public const int PE_S_FISCHER_1968 = 107003;
public const int PE_S_FISCHER_MOD = 107004;
/// <summary>
/// 107005 and 107006 have no constant, which is why PE_S_FISCHER_MOD (107004) is followed directly
/// by 107007.
/// </summary>
public const int PE_S_WALBECK = 107007;
public const int PE_S_SPHERE_AI = 107008;
public const int PE_S_SPHERE_EMEP = 107009;
/// <summary>
/// The numbering jumps from 107009 to 107037 here, and 107037 and 107038 are the last values below
/// the MN group.
/// </summary>
public const int PE_S_SPHERE_WGS_1984_MAJOR_AUXILIARY = 107037;
public const int PE_S_CGCS2000 = 107038;
/// <summary>
/// The MN group covers 107700 to 107786 with no gaps, 87 constants in all, so every integer in that
/// span names exactly one constant here.
/// </summary>
public const int PE_S_GRS_1980_ADJ_MN_ANOKA = 107700;
public const int PE_S_GRS_1980_ADJ_MN_BECKER = 107701;
public const int PE_S_GRS_1980_ADJ_MN_BELTRAMI_N = 107702;
public const int PE_S_GRS_1980_ADJ_MN_BELTRAMI_S = 107703;
public const int PE_S_GRS_1980_ADJ_MN_BENTON = 107704;
public const int PE_S_GRS_1980_ADJ_MN_BIG_STONE = 107705;
public const int PE_S_GRS_1980_ADJ_MN_BLUE_EARTH = 107706;
public const int PE_S_GRS_1980_ADJ_MN_BROWN = 107707;
public const int PE_S_GRS_1980_ADJ_MN_CARLTON = 107708;
public const int PE_S_GRS_1980_ADJ_MN_CARVER = 107709;
/// <summary>
/// Some names are split into parts that each get their own consecutive code, as with CASS_N at
/// 107710 and CASS_S at 107711, so code that matches one part does not match the other.
/// </summary>
public const int PE_S_GRS_1980_ADJ_MN_CASS_N = 107710;
public const int PE_S_GRS_1980_ADJ_MN_CASS_S = 107711;
public const int PE_S_GRS_1980_ADJ_MN_CHIPPEWA = 107712;
public const int PE_S_GRS_1980_ADJ_MN_CHISAGO = 107713;
public const int PE_S_GRS_1980_ADJ_MN_COOK_N = 107714;
public const int PE_S_GRS_1980_ADJ_MN_COOK_S = 107715;
public const int PE_S_GRS_1980_ADJ_MN_COTTONWOOD = 107716;
public const int PE_S_GRS_1980_ADJ_MN_CROW_WING = 107717;
public const int PE_S_GRS_1980_ADJ_MN_DAKOTA = 107718;
public const int PE_S_GRS_1980_ADJ_MN_DODGE = 107719;
public const int PE_S_GRS_1980_ADJ_MN_DOUGLAS = 107720;
public const int PE_S_GRS_1980_ADJ_MN_FARIBAULT = 107721;
public const int PE_S_GRS_1980_ADJ_MN_FILLMORE = 107722;
public const int PE_S_GRS_1980_ADJ_MN_FREEBORN = 107723;
public const int PE_S_GRS_1980_ADJ_MN_GOODHUE = 107724;
public const int PE_S_GRS_1980_ADJ_MN_GRANT = 107725;
public const int PE_S_GRS_1980_ADJ_MN_HENNEPIN = 107726;
public const int PE_S_GRS_1980_ADJ_MN_HOUSTON = 107727;
public const int PE_S_GRS_1980_ADJ_MN_ISANTI = 107728;
public const int PE_S_GRS_1980_ADJ_MN_ITASCA_N = 107729;
public const int PE_S_GRS_1980_ADJ_MN_ITASCA_S = 107730;
public const int PE_S_GRS_1980_ADJ_MN_JACKSON = 107731;
public const int PE_S_GRS_1980_ADJ_MN_KANABEC = 107732;
public const int PE_S_GRS_1980_ADJ_MN_KANDIYOHI = 107733;
public const int PE_S_GRS_1980_ADJ_MN_KITTSON = 107734;
public const int PE_S_GRS_1980_ADJ_MN_KOOCHICHING = 107735;
public const int PE_S_GRS_1980_ADJ_MN_LAC_QUI_PARLE = 107736;
public const int PE_S_GRS_1980_ADJ_MN_LAKE_OF_THE_WOODS_N = 107737;
public const int PE_S_GRS_1980_ADJ_MN_LAKE_OF_THE_WOODS_S = 107738;
public const int PE_S_GRS_1980_ADJ_MN_LE_SUEUR = 107739;
public const int PE_S_GRS_1980_ADJ_MN_LINCOLN = 107740;
public const int PE_S_GRS_1980_ADJ_MN_LYON = 107741;
/// <summary>
/// The names are not in strict character order at this point: MCLEOD (107742) comes before MAHNOMEN
/// (107743), so a list sorted by constant name departs from code order here.
/// </summary>
public const int PE_S_GRS_1980_ADJ_MN_MCLEOD = 107742;
public const int PE_S_GRS_1980_ADJ_MN_MAHNOMEN = 107743;
public const int PE_S_GRS_1980_ADJ_MN_MARSHALL = 107744;
public const int PE_S_GRS_1980_ADJ_MN_MARTIN = 107745;
public const int PE_S_GRS_1980_ADJ_MN_MEEKER = 107746;
public const int PE_S_GRS_1980_ADJ_MN_MORRISON = 107747;
public const int PE_S_GRS_1980_ADJ_MN_MOWER = 107748;
public const int PE_S_GRS_1980_ADJ_MN_MURRAY = 107749;
public const int PE_S_GRS_1980_ADJ_MN_NICOLLET = 107750;
public const int PE_S_GRS_1980_ADJ_MN_NOBLES = 107751;
public const int PE_S_GRS_1980_ADJ_MN_NORMAN = 107752;
public const int PE_S_GRS_1980_ADJ_MN_OLMSTED = 107753;
public const int PE_S_GRS_1980_ADJ_MN_OTTERTAIL = 107754;
public const int PE_S_GRS_1980_ADJ_MN_PENNINGTON = 107755;
public const int PE_S_GRS_1980_ADJ_MN_PINE = 107756;
public const int PE_S_GRS_1980_ADJ_MN_PIPESTONE = 107757;
public const int PE_S_GRS_1980_ADJ_MN_POLK = 107758;
public const int PE_S_GRS_1980_ADJ_MN_POPE = 107759;
public const int PE_S_GRS_1980_ADJ_MN_RAMSEY = 107760;
public const int PE_S_GRS_1980_ADJ_MN_RED_LAKE = 107761;
public const int PE_S_GRS_1980_ADJ_MN_REDWOOD = 107762;
public const int PE_S_GRS_1980_ADJ_MN_RENVILLE = 107763;
public const int PE_S_GRS_1980_ADJ_MN_RICE = 107764;
public const int PE_S_GRS_1980_ADJ_MN_ROCK = 107765;
public const int PE_S_GRS_1980_ADJ_MN_ROSEAU = 107766;
/// <summary>
/// ST_LOUIS has three parts, N, C and S, at 107767, 107768 and 107769, in that order rather than
/// the N-then-S pairs used elsewhere.
/// </summary>
public const int PE_S_GRS_1980_ADJ_MN_ST_LOUIS_N = 107767;
public const int PE_S_GRS_1980_ADJ_MN_ST_LOUIS_C = 107768;
public const int PE_S_GRS_1980_ADJ_MN_ST_LOUIS_S = 107769;
public const int PE_S_GRS_1980_ADJ_MN_SCOTT = 107770;
public const int PE_S_GRS_1980_ADJ_MN_SHERBURNE = 107771;
public const int PE_S_GRS_1980_ADJ_MN_SIBLEY = 107772;
public const int PE_S_GRS_1980_ADJ_MN_STEARNS = 107773;
public const int PE_S_GRS_1980_ADJ_MN_STEELE = 107774;
public const int PE_S_GRS_1980_ADJ_MN_STEVENS = 107775;
public const int PE_S_GRS_1980_ADJ_MN_SWIFT = 107776;
public const int PE_S_GRS_1980_ADJ_MN_TODD = 107777;
public const int PE_S_GRS_1980_ADJ_MN_TRAVERSE = 107778;
public const int PE_S_GRS_1980_ADJ_MN_WABASHA = 107779;
public const int PE_S_GRS_1980_ADJ_MN_WADENA = 107780;
public const int PE_S_GRS_1980_ADJ_MN_WASECA = 107781;
public const int PE_S_GRS_1980_ADJ_MN_WATONWAN = 107782;
public const int PE_S_GRS_1980_ADJ_MN_WINONA = 107783;
public const int PE_S_GRS_1980_ADJ_MN_WRIGHT = 107784;
public const int PE_S_GRS_1980_ADJ_MN_YELLOW_MEDICINE = 107785;
/// <summary>
/// PE_S_GRS_1980_ADJ_MN_ST_LOUIS at 107786 is a separate code from the three ST_LOUIS parts above.
/// It sits at the end of the group instead of beside them, after YELLOW_MEDICINE at 107785, so the
/// highest code of the group is not the last name alphabetically.
/// </summary>
public const int PE_S_GRS_1980_ADJ_MN_ST_LOUIS = 107786;
/// <summary>
/// The WI group covers 107800 to 107858 without gaps, 59 constants in all, and 107787 to 107799,
/// between the MN and WI groups, have no constant.
/// </summary>
public const int PE_S_GRS_1980_ADJ_WI_AL = 107800;
public const int PE_S_GRS_1980_ADJ_WI_BA = 107801;
public const int PE_S_GRS_1980_ADJ_WI_BF = 107802;
public const int PE_S_GRS_1980_ADJ_WI_BR = 107803;
public const int PE_S_GRS_1980_ADJ_WI_BU = 107804;
public const int PE_S_GRS_1980_ADJ_WI_BN = 107805;
public const int PE_S_GRS_1980_ADJ_WI_CP = 107806;
public const int PE_S_GRS_1980_ADJ_WI_CK = 107807;
public const int PE_S_GRS_1980_ADJ_WI_CO = 107808;
public const int PE_S_GRS_1980_ADJ_WI_CR = 107809;
public const int PE_S_GRS_1980_ADJ_WI_DN = 107810;
public const int PE_S_GRS_1980_ADJ_WI_DR = 107811;
public const int PE_S_GRS_1980_ADJ_WI_DG = 107812;
public const int PE_S_GRS_1980_ADJ_WI_DU = 107813;
public const int PE_S_GRS_1980_ADJ_WI_EC = 107814;
public const int PE_S_GRS_1980_ADJ_WI_FN = 107815;
public const int PE_S_GRS_1980_ADJ_WI_FR = 107816;
public const int PE_S_GRS_1980_ADJ_WI_GT = 107817;
public const int PE_S_GRS_1980_ADJ_WI_IA = 107818;
public const int PE_S_GRS_1980_ADJ_WI_IR = 107819;
public const int PE_S_GRS_1980_ADJ_WI_JA = 107820;
public const int PE_S_GRS_1980_ADJ_WI_LC = 107821;
public const int PE_S_GRS_1980_ADJ_WI_LG = 107822;
public const int PE_S_GRS_1980_ADJ_WI_LN = 107823;
public const int PE_S_GRS_1980_ADJ_WI_MA = 107824;
public const int PE_S_GRS_1980_ADJ_WI_MN = 107825;
public const int PE_S_GRS_1980_ADJ_WI_ME = 107826;
public const int PE_S_GRS_1980_ADJ_WI_MR = 107827;
public const int PE_S_GRS_1980_ADJ_WI_OC = 107828;
public const int PE_S_GRS_1980_ADJ_WI_ON = 107829;
public const int PE_S_GRS_1980_ADJ_WI_PK = 107830;
public const int PE_S_GRS_1980_ADJ_WI_PT = 107831;
public const int PE_S_GRS_1980_ADJ_WI_PR = 107832;
public const int PE_S_GRS_1980_ADJ_WI_RC = 107833;
public const int PE_S_GRS_1980_ADJ_WI_RK = 107834;
public const int PE_S_GRS_1980_ADJ_WI_RS = 107835;
public const int PE_S_GRS_1980_ADJ_WI_SC = 107836;
public const int PE_S_GRS_1980_ADJ_WI_SK = 107837;
public const int PE_S_GRS_1980_ADJ_WI_SW = 107838;
public const int PE_S_GRS_1980_ADJ_WI_SH = 107839;
public const int PE_S_GRS_1980_ADJ_WI_TA = 107840;
public const int PE_S_GRS_1980_ADJ_WI_TR = 107841;
public const int PE_S_GRS_1980_ADJ_WI_VR = 107842;
public const int PE_S_GRS_1980_ADJ_WI_VI = 107843;
public const int PE_S_GRS_1980_ADJ_WI_WW = 107844;
public const int PE_S_GRS_1980_ADJ_WI_WB = 107845;
public const int PE_S_GRS_1980_ADJ_WI_WA = 107846;
public const int PE_S_GRS_1980_ADJ_WI_WK = 107847;
public const int PE_S_GRS_1980_ADJ_WI_WP = 107848;
public const int PE_S_GRS_1980_ADJ_WI_WS = 107849;
public const int PE_S_GRS_1980_ADJ_WI_WD = 107850;
/// <summary>
/// From 107851 to 107858 each name joins two to four two-letter parts, none of which appears alone
/// among the earlier WI names. Each of these is its own code, for example WI_AD_JN is 107851.
/// </summary>
public const int PE_S_GRS_1980_ADJ_WI_AD_JN = 107851;
public const int PE_S_GRS_1980_ADJ_WI_GR_LF = 107852;
public const int PE_S_GRS_1980_ADJ_WI_GL_MQ = 107853;
public const int PE_S_GRS_1980_ADJ_WI_DD_JF = 107854;
public const int PE_S_GRS_1980_ADJ_WI_PP_PC = 107855;
public const int PE_S_GRS_1980_ADJ_WI_CL_FL_OG_WN = 107856;
public const int PE_S_GRS_1980_ADJ_WI_KN_MW_OZ_RA = 107857;
public const int PE_S_GRS_1980_ADJ_WI_KW_MT_SG = 107858;
/// <summary>
/// The XT group covers 107900 to 107970 without gaps, 71 constants ending at PE_S_XT_CHARON_2000,
/// and 107859 to 107899 have no constant.
/// </summary>
public const int PE_S_XT_MERCURY_2000 = 107900;
/// <summary>
/// Names that differ only in their numeric suffix are distinct codes: VENUS_1985 and VENUS_2000 are
/// 107901 and 107902, and MARS_1979 and MARS_2000 are 107904 and 107905.
/// </summary>
public const int PE_S_XT_VENUS_1985 = 107901;
public const int PE_S_XT_VENUS_2000 = 107902;
public const int PE_S_XT_MOON_2000 = 107903;
public const int PE_S_XT_MARS_1979 = 107904;
public const int PE_S_XT_MARS_2000 = 107905;
public const int PE_S_XT_DEIMOS_2000 = 107906;
public const int PE_S_XT_PHOBOS_2000 = 107907;
public const int PE_S_XT_JUPITER_2000 = 107908;
public const int PE_S_XT_ADRASTEA_2000 = 107909;
public const int PE_S_XT_AMALTHEA_2000 = 107910;
public const int PE_S_XT_ANANKE_2000 = 107911;
public const int PE_S_XT_CALLISTO_2000 = 107912;
public const int PE_S_XT_CARME_2000 = 107913;
public const int PE_S_XT_ELARA_2000 = 107914;
public const int PE_S_XT_EUROPA_2000 = 107915;
public const int PE_S_XT_GANYMEDE_2000 = 107916;
public const int PE_S_XT_HIMALIA_2000 = 107917;
public const int PE_S_XT_IO_2000 = 107918;
public const int PE_S_XT_LEDA_2000 = 107919;
public const int PE_S_XT_LYSITHEA_2000 = 107920;
public const int PE_S_XT_METIS_2000 = 107921;
public const int PE_S_XT_PASIPHAE_2000 = 107922;
public const int PE_S_XT_SINOPE_2000 = 107923;
public const int PE_S_XT_THEBE_2000 = 107924;
public const int PE_S_XT_SATURN_2000 = 107925;
public const int PE_S_XT_ATLAS_2000 = 107926;
public const int PE_S_XT_CALYPSO_2000 = 107927;
public const int PE_S_XT_DIONE_2000 = 107928;
public const int PE_S_XT_ENCELADUS_2000 = 107929;
public const int PE_S_XT_EPIMETHEUS_2000 = 107930;
public const int PE_S_XT_HELENE_2000 = 107931;
public const int PE_S_XT_HYPERION_2000 = 107932;
public const int PE_S_XT_IAPETUS_2000 = 107933;
public const int PE_S_XT_JANUS_2000 = 107934;
public const int PE_S_XT_MIMAS_2000 = 107935;
public const int PE_S_XT_PAN_2000 = 107936;
public const int PE_S_XT_PANDORA_2000 = 107937;
public const int PE_S_XT_PHOEBE_2000 = 107938;
public const int PE_S_XT_PROMETHEUS_2000 = 107939;
public const int PE_S_XT_RHEA_2000 = 107940;
public const int PE_S_XT_TELESTO_2000 = 107941;
public const int PE_S_XT_TETHYS_2000 = 107942;
public const int PE_S_XT_TITAN_2000 = 107943;
public const int PE_S_XT_URANUS_2000 = 107944;
public const int PE_S_XT_ARIEL_2000 = 107945;
public const int PE_S_XT_BELINDA_2000 = 107946;
public const int PE_S_XT_BIANCA_2000 = 107947;
public const int PE_S_XT_CORDELIA_2000 = 107948;
public const int PE_S_XT_CRESSIDA_2000 = 107949;
public const int PE_S_XT_DESDEMONA_2000 = 107950;
public const int PE_S_XT_JULIET_2000 = 107951;
public const int PE_S_XT_MIRANDA_2000 = 107952;
public const int PE_S_XT_OBERON_2000 = 107953;
public const int PE_S_XT_OPHELIA_2000 = 107954;
public const int PE_S_XT_PORTIA_2000 = 107955;
public const int PE_S_XT_PUCK_2000 = 107956;
public const int PE_S_XT_ROSALIND_2000 = 107957;
public const int PE_S_XT_TITANIA_2000 = 107958;
public const int PE_S_XT_UMBRIEL_2000 = 107959;
public const int PE_S_XT_NEPTUNE_2000 = 107960;
public const int PE_S_XT_DESPINA_2000 = 107961;
public const int PE_S_XT_GALATEA_2000 = 107962;
public const int PE_S_XT_LARISSA_2000 = 107963;
public const int PE_S_XT_NAIAD_2000 = 107964;
public const int PE_S_XT_NEREID_2000 = 107965;
public const int PE_S_XT_PROTEUS_2000 = 107966;
public const int PE_S_XT_THALASSA_2000 = 107967;
public const int PE_S_XT_TRITON_2000 = 107968;
public const int PE_S_XT_PLUTO_2000 = 107969;
public const int PE_S_XT_CHARON_2000 = 107970;



}

}
