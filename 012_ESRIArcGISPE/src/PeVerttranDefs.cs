namespace ESRI.ArcGIS.PE
{
  using System;

  /// <summary>
  /// Enum of all build-in vertical transformations defined by PE in PeDBbuiltinVTDef.cs.
  /// See <see cref='PeVerttranDefComponent'/> for example code to find this list of build-ins using PE.dll on any platform. 
  /// </summary>
  public class PeVerttranDefs
  {
    // definitions from pedbbuiltinvtdef.cs

    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to One Tree Point 1958(OTPDBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_ONE_TREE_POINT_1 = 4441;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Auckland 1946(AUCKBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_AUCKLAND_1 = 4442;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Moturiki 1953(MOTBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_MOTURIKI_1 = 4443;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Nelson 1955(NELSBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_NELSON_1 = 4444;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Gisborne 1926(GISBH)(Poverty Bay Datum of 1926)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_GISBORNE_1 = 4445;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Napier 1962(NAPBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_NAPIER_1 = 4446;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Taranaki(TARBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_TARANAKI_1 = 4447;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Wellington 1953(WELLBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_WELLINGTON_1 = 4448;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Lyttelton 1937(LYTTBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_LYTTLETON_1 = 4449;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Dunedin 1958(DUNBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_DUNEDIN_1 = 4450;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Bluff 1955(BLUFBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_BLUFF_1 = 4451;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Stewart Island 1977(STEWBH)-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_STEWART_ISLAND_1 = 4452;
    /// <summary>
    /// New Zealand Vertical Datum 2009(NZVD2009) to Dunedin (Bluff) 1960-1
    /// </summary>
    public const int PE_VT_NZVD2009_TO_DUNEDIN_BLUFF_1960_1 = 4453;
    /// <summary>
    /// Hungarian Baltic 1971 height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_HVRS_1971_HT_TO_EVRS_2000_HT_1 = 5196;
    /// <summary>
    /// Hungarian Baltic 1971 height to EVRF 2007 height-1
    /// </summary>
    public const int PE_VT_HVRS_1971_HT_TO_EVRF_2007_HT_1 = 5197;
    /// <summary>
    /// Oostende height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_OOSTENDE_HT_TO_EVRS_2000_HT_1 = 5198;
    /// <summary>
    /// Oostende height to EVRF 2007 height-1
    /// </summary>
    public const int PE_VT_OOSTENDE_HT_TO_EVRF_2007_HT_1 = 5199;
    /// <summary>
    /// Baltic Sea Depth 1982 height to EVRF 2007 height-1
    /// </summary>
    public const int PE_VT_BALTIC_1982_HT_TO_EVRF_2007_HT_1 = 5200;
    /// <summary>
    /// Baltic Sea Depth 1957 height to EVRS 2000 height-4
    /// </summary>
    public const int PE_VT_BALTIC_HT_TO_EVRS_2000_HT_4 = 5201;
    /// <summary>
    /// Baltic Sea Depth 1957 height to EVRF 2007 height-1
    /// </summary>
    public const int PE_VT_BALTIC_HT_TO_EVRF_2007_HT_1 = 5202;
    /// <summary>
    /// Baltic Sea Depth 1957 height to EVRF 2007 height-2
    /// </summary>
    public const int PE_VT_BALTIC_HT_TO_EVRF_2007_HT_2 = 5203;
    /// <summary>
    /// Baltic Sea Depth 1957 height to EVRF 2007 height-3
    /// </summary>
    public const int PE_VT_BALTIC_HT_TO_EVRF_2007_HT_3 = 5204;
    /// <summary>
    /// Constanta height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_CONSTANTA_HT_TO_EVRS_2000_HT_1 = 5205;
    /// <summary>
    /// Constanta height to EVRF 2007 height-1
    /// </summary>
    public const int PE_VT_CONSTANTA_HT_TO_EVRF_2007_HT_1 = 5206;/// <summary>
    /// LN 1902 height to EVRF 2007 height-1
    /// </summary>
    public const int PE_VT_LN_1902_HT_TO_EVRF_2007_HT_1 = 5207;
    /// <summary>
    /// RH2000 height to EVRF 2007 height-1
    /// </summary>
    public const int PE_VT_RH2000_HT_TO_EVRF_2007_HT_1 = 5208;
    /// <summary>
    /// Baltic Sea Depth 1957 height to EVRS 2000 height-5
    /// </summary>
    public const int PE_VT_BALTIC_HT_TO_EVRS_2000_HT_5 = 5209;
    /// <summary>
    /// Baltic Sea Depth 1957-4 to European Vertical Reference Frame 2007
    /// </summary>
    public const int PE_VT_BALTIC_HT_TO_EVRF_2007_HT_4 = 5210;
    /// <summary>
    /// Normal height zero of DHHN92 to European Vertical Reference Frame 2007 height-1
    /// </summary>
    public const int PE_VT_DHHN92_HT_TO_EVRF_2007_HT_1 = 5211;
    /// <summary>
    /// Normal Height Zero of DHHN85 to European Vertical Reference Frame 2007 height-1
    /// </summary>
    public const int PE_VT_DHHN85_HT_TO_EVRF_2007_HT_1 = 5212;
    /// <summary>
    /// Genoa 1942 height to European Vertical Reference System 2000 height-1
    /// </summary>
    public const int PE_VT_GENOA_HT_TO_EVRS_2000_HT_1 = 5213;
    /// <summary>
    /// Genoa 1942 height to EVRF 2007 height-1
    /// </summary>
    public const int PE_VT_GENOA_HT_TO_EVRF_2007_HT_1 = 5215;
    /// <summary>
    /// Genoa 1942 height to EVRS 2000 height-2
    /// </summary>
    public const int PE_VT_GENOA_HT_TO_EVRS_2000_HT_2 = 5216;
    /// <summary>
    /// Genoa 1942 height to EVRF 2007 height-2
    /// </summary>
    public const int PE_VT_GENOA_HT_TO_EVRF_2007_HT_2 = 5217;
    /// <summary>
    /// Baltic Sea Depth to Caspian Sea Height-1
    /// </summary>
    public const int PE_VT_BALTIC_TO_CASPIAN_1 = 5400;
    /// <summary>
    /// Baltic Sea Depth to AIOC95 Depth-1
    /// </summary>
    public const int PE_VT_BALTIC_TO_AIOC95_DEPTH_1 = 5402;
    /// <summary>
    /// AIOC95 Depth to Caspian Sea Height-1
    /// </summary>
    public const int PE_VT_AIOC95_DEPTH_TO_CASPIAN_1 = 5403;
    /// <summary>
    /// Baltic Sea Depth to Black Sea Height-1
    /// </summary>
    public const int PE_VT_BALTIC_TO_BLACK_SEA_1 = 5404;
    /// <summary>
    /// Hong Kong Principal Datum to Hong Kong Chart Datum-1
    /// </summary>
    public const int PE_VT_HONG_KONG_PRINCIPAL_TO_HONG_KONG_CHART_1 = 5405;
    /// <summary>
    /// Belfast Height Datum to Malin Head Height Datum-1
    /// </summary>
    public const int PE_VT_BELFAST_TO_MALIN_HEAD_1 = 5406;
    /// <summary>
    /// Poolbeg Height Datum to Malin Head Height Datum-1
    /// </summary>
    public const int PE_VT_POOLBEG_TO_MALIN_HEAD_1 = 5407;
    /// <summary>
    /// Poolbeg Height Datum to Belfast Height Datum-1
    /// </summary>
    public const int PE_VT_POOLBEG_TO_BELFAST_1 = 5408;
    /// <summary>
    /// NGVD29 to NAVD88 NAD27 Zone 1 (West) Conus height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_NAD27_1_WEST = 5409;
    /// <summary>
    /// NGVD29 to NAVD88 NAD27 Zone 2 (Central) Conus height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_NAD27_2_CENTRAL = 5410;
    /// <summary>
    /// NGVD29 to NAVD88 NAD27 Zone 3 (East) Conus height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_NAD27_3_EAST = 5411;
    /// <summary>
    /// Kuwait Oil Company Chart Datum to Kuwait Chart Datum-1
    /// </summary>
    public const int PE_VT_KOC_CD_TO_KUWAIT_PWD_1 = 5412;
    /// <summary>
    /// Kuwait Oil Company Chart Datum to Kuwait Oil Company Well Datum-1
    /// </summary>
    public const int PE_VT_KOC_CD_TO_KOC_WD_1 = 5413;
    /// <summary>
    /// Kuwait Oil Company Well Datum to Kuwait Chart Datum-1
    /// </summary>
    public const int PE_VT_KOC_WD_TO_KUWAIT_PWD_1 = 5414;
    /// <summary>
    /// GHA height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_GHA_TO_EVRS_2000_1 = 5415;
    /// <summary>
    /// Baltic Sea Depth 1982 height to European Vertical Reference System 2000-1
    /// </summary>
    public const int PE_VT_BALTIC_1982_TO_EVRS_2000_1 = 5416;
    /// <summary>
    /// Depth of DNN height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_DNN_TO_EVRS_2000_1 = 5417;
    /// <summary>
    /// Baltic Sea depth 1957 to European Vertical Reference System 2000-1
    /// </summary>
    public const int PE_VT_BALTIC_TO_EVRS_2000_1 = 5418;
    /// <summary>
    /// Normal Height System of 1969 (IGN 69) to European Vertical Reference System 2000-1
    /// </summary>
    public const int PE_VT_NGF_IGN69_TO_EVRS_2000_1 = 5419;
    /// <summary>
    /// Normal Height Zero of DHHN92 to European Vertical Reference System 2000-1
    /// </summary>
    public const int PE_VT_DHHN92_TO_EVRS_2000_1 = 5420;
    /// <summary>
    /// Normal Height Zero of DHHN85 to European Vertical Reference System 2000-1
    /// </summary>
    public const int PE_VT_DHHN85_TO_EVRS_2000_1 = 5421;
    /// <summary>
    /// S.N.N. 1976 height to  European Vertical Reference System 2000-1 height
    /// </summary>
    public const int PE_VT_SNN76_TO_EVRS_2000_1 = 5422;
    /// <summary>
    /// EOMA 1980 height Z to European Vertical Reference System 2000-1 height
    /// </summary>
    public const int PE_VT_EOMA_1980_TO_EVRS_2000_1 = 5424;
    /// <summary>
    /// Normaal Amsterdams Peil height to European Vertical Reference System 2000-1
    /// </summary>
    public const int PE_VT_NAP_TO_EVRS_2000_1 = 5425;
    /// <summary>
    /// 1954 Normal Zero of Bucharest height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_NN54_TO_EVRS_2000_1 = 5426;
    /// <summary>
    /// Cascais 1940 height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_CASCAIS_TO_EVRS_2000_1 = 5427;
    /// <summary>
    /// NVN99 height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_NVN99_TO_EVRS_2000_1 = 5428;
    /// <summary>
    /// Alicante 1962 height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_ALICANTE_TO_EVRS_2000_1 = 5429;
    /// <summary>
    /// Rikets Hojdsystem 1970 height to EVRS 2000-1
    /// </summary>
    public const int PE_VT_RH70_TO_EVRS_2000_1 = 5430;
    /// <summary>
    /// LN 1902 height to European Vertical Reference System 2000-1
    /// </summary>
    public const int PE_VT_LN_1902_TO_EVRS_2000_1 = 5431;
    /// <summary>
    /// N60 height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_N60_TO_EVRS_2000_1 = 5432;
    /// <summary>
    /// Baltic Sea depth 1957-3 to European Vertical Reference System 2000 
    /// </summary>
    public const int PE_VT_BALTIC_TO_EVRS_2000_3 = 5435;
    /// <summary>
    /// Baltic Sea Depth 1957 height to EVRS 2000 height-1
    /// </summary>
    public const int PE_VT_BALTIC_HT_TO_EVRS_2000_HT_1 = 5436;
    /// <summary>
    /// Baltic Sea depth 1957-2 to European Vertical Reference System 2000 
    /// </summary>
    public const int PE_VT_BALTIC_TO_EVRS_2000_2 = 5437;
    /// <summary>
    /// WGS 1984 to EGM 1996 Geoid-1
    /// </summary>
    public const int PE_VT_WGS_1984_TO_EGM_1996_GEOID_1 = 10084;
    /// <summary>
    ///WGS 1984 to EGM 1984 Geoid -1
    /// </summary>
    public const int PE_VT_WGS_1984_TO_EGM_1984_GEOID_1 = 15781;
    /// <summary>
    /// NGVD29 to NAVD88 NAD27 ECW height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_NAD27_ECW = 110009;
    /// <summary>
    /// NGVD29 to NAVD88 NAD83 Zone East height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_NAD83_EAST = 110010;
    /// <summary>
    /// NGVD29 to NAVD88 NAD83 ECW height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_NAD83_ECW = 110011; 
    /// <summary>
    /// NGVD29 to NAVD88 NAD83 Zone Central height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_NAD83_CENTRAL = 110012;
    /// <summary>
    /// NGVD29 to NAVD88 NAD83 Zone West height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_NAD83_WEST = 110013; 
    /// <summary>
    /// NGVD29 to NAVD88 NAD83 HARN Zone East height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_HARN_EAST = 110014;
    /// <summary>
    /// NGVD29 to NAVD88 NAD83 HARN ECW height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_HARN_ECW = 110015; 
    /// <summary>
    /// NGVD29 to NAVD88 NAD83 HARN Zone Central height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_HARN_CENTRAL = 110016;
    /// <summary>
    /// NGVD29 to NAVD88 NAD83 HARN Zone West height-1
    /// </summary>
    public const int PE_VT_NGVD29_TO_NAVD88_HARN_WEST = 110017;
    /// <summary>
    /// Newlyn 1915 to European Vertical Reference System 2000 height-1
    /// </summary>
    public const int PE_VT_NEWLYN_TO_EVRS_2000_1 = 110083;
    /// <summary>
    /// WGS 1984 to EGM 1996 Geoid-2
    /// </summary>
    public const int PE_VT_WGS_1984_TO_EGM_1996_GEOID_2 = 110084;
    /// <summary>
    /// WGS 1984 to EGM 1984 Geoid -2
    /// </summary>
    public const int PE_VT_WGS_1984_TO_EGM_1984_GEOID_2 = 110085;

  }
}
