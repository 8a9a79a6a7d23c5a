namespace ESRI.ArcGIS.PE
{
  using System;

  /// <summary>
  /// Enum of all build-in vertical coordinate system definitions defined by PE in PeDBbuiltinVCsDef.cs.
  /// PE defines height and depth coordinate systems for vertical transformations, so that height 
  /// and depth representations can be represented in their natural units within ArcGIS Desktop.
  /// See <see cref='PeVertcsDefComponent'/> for example code to find this list of build-ins using PE.dll on any platform. 
  /// </summary>
  public class PeVertcsDefs
  {
    /// <summary>
    /// EGM 2008 height-1
    /// </summary>
    public const int PE_VCS_EGM2008_GEOID = 3855;
    /// <summary>
    /// FAO 1979 height-1
    /// </summary>
    public const int PE_VCS_FAO_1979 = 3886;
    /// <summary>
    /// Norwegian Height System 2000 height-1
    /// </summary>
    public const int PE_VCS_N2000 = 3900;
    /// <summary>
    /// New Zealand Vertical Datum 2009 height-1
    /// </summary>
    public const int PE_VCS_NZVD2009 = 4440;
    /// <summary>
    /// Dunedin-Bluff 1960 height-1
    /// </summary>
    public const int PE_VCS_DUNEDIN_BLUFF_1960 = 4458;
    /// <summary>
    /// Incheon 1962 height-1
    /// </summary>
    public const int PE_VCS_INCHEON_HT = 5193;
    /// <summary>
    /// Trieste height-1
    /// </summary>
    public const int PE_VCS_TRIESTE_HT = 5195;
    /// <summary>
    /// Genoa 1942 height-1
    /// </summary>
    public const int PE_VCS_GENOA_HT = 5214;
    /// <summary>
    /// SLVD height-1
    /// </summary>
    public const int PE_VCS_SLVD_HT = 5237;
    /// <summary>
    /// FVR09 height-1
    /// </summary>
    public const int PE_VCS_FVR09_HT = 5317;
    /// <summary>
    /// French Polynesia 1962 height-1
    /// </summary>
    public const int PE_VCS_NGPF = 5600;
    /// <summary>
    /// IGN 1966 height-1
    /// </summary>
    public const int PE_VCS_IGN_1966 = 5601;
    /// <summary>
    /// Moorea SAU 1981 height-1
    /// </summary>
    public const int PE_VCS_MOOREA_SAU_1981 = 5602;
    /// <summary>
    /// Raiatea SAU 2001 height-1
    /// </summary>
    public const int PE_VCS_RAIATEA_SAU_2001 = 5603;
    /// <summary>
    /// Maupiti SAU 2001 height-1
    /// </summary>
    public const int PE_VCS_MAUPITI_SAU_2001 = 5604;
    /// <summary>
    /// Huahine SAU 2001 height-1
    /// </summary>
    public const int PE_VCS_HUAHINE_SAU_2001 = 5605;
    /// <summary>
    /// Taha'a SAU 2001 height-1
    /// </summary>
    public const int PE_VCS_TAHAA_SAU_2001 = 5606;
    /// <summary>
    /// Bora Bora SAU 2001 height-1
    /// </summary>
    public const int PE_VCS_BORA_BORA_SAU_2001 = 5607;
    /// <summary>
    /// IGLD 1955 height-1
    /// </summary>
    public const int PE_VCS_IGLD_1955 = 5608;
    /// <summary>
    /// IGLD 1985 height-1
    /// </summary>
    public const int PE_VCS_IGLD_1985 = 5609;
    /// <summary>
    /// HVRS 1971 height-1
    /// </summary>
    public const int PE_VCS_HVRS_1971 = 5610;
    /// <summary>
    /// Caspian Sea height-1
    /// </summary>
    public const int PE_VCS_CASPIAN_HEIGHT = 5611;
    /// <summary>
    /// Baltic Sea depth height-1
    /// </summary>
    public const int PE_VCS_BALTIC_DEPTH = 5612;
    /// <summary>
    /// RH2000 height-1
    /// </summary>
    public const int PE_VCS_RH2000 = 5613;
    /// <summary>
    /// KOC-clear water depth ft height-1
    /// </summary>
    public const int PE_VCS_KOC_WD_DEPTH_FT = 5614;
    /// <summary>
    /// RH1900 height-1
    /// </summary>
    public const int PE_VCS_RH1900 = 5615;
    /// <summary>
    /// IGN 1988 LS height-1
    /// </summary>
    public const int PE_VCS_IGN_1988_LS = 5616;
    /// <summary>
    /// IGN 1988 MG height-1
    /// </summary>
    public const int PE_VCS_IGN_1988_MG = 5617;
    /// <summary>
    /// IGN 1992 LD height-1
    /// </summary>
    public const int PE_VCS_IGN_1992_LD = 5618;
    /// <summary>
    /// IGN 1988 SB height-1
    /// </summary>
    public const int PE_VCS_IGN_1988_SB = 5619;
    /// <summary>
    /// IGN 1988 SM height-1
    /// </summary>
    public const int PE_VCS_IGN_1988_SM = 5620;
    /// <summary>
    /// EVRF 2007 height-1
    /// </summary>
    public const int PE_VCS_EVRF_2007 = 5621;
    /// <summary>
    /// Newlyn 1915 height-1
    /// </summary>
    public const int PE_VCS_NEWLYN= 5701;
    /// <summary>
    /// NGVD 29 height-1
    /// </summary>
    public const int PE_VCS_NGVD_1929= 5702;
    /// <summary>
    /// NAVD 88 height-1
    /// </summary>
    public const int PE_VCS_NAVD_1988= 5703;
    /// <summary>
    /// Baltic Sea depth 1957-1 height-1
    /// </summary>
    public const int PE_VCS_BALTIC = 5705;
    /// <summary>
    /// Caspian Sea height-1
    /// </summary>
    public const int PE_VCS_CASPIAN = 5706;
    /// <summary>
    /// Normaal Amsterdams Peil height-1
    /// </summary>
    public const int PE_VCS_NAP= 5709;
    /// <summary>
    /// Oostende height-1
    /// </summary>
    public const int PE_VCS_OOSTENDE = 5710;
    /// <summary>
    /// Australian height-1
    /// </summary>
    public const int PE_VCS_AHD = 5711;
    /// <summary>
    /// Tasmanian height-1
    /// </summary>
    public const int PE_VCS_AHD_TASMANIA = 5712;
    /// <summary>
    /// Canadian height-1
    /// </summary>
    public const int PE_VCS_CGVD_1928 = 5713;
    /// <summary>
    /// Mean sea level by tide gauges height-1
    /// </summary>
    public const int PE_VCS_MSL_HEIGHT = 5714;
    /// <summary>
    /// Mean sea level by tide gauges depth-1
    /// </summary>
    public const int PE_VCS_MSL_DEPTH = 5715;
    /// <summary>
    /// Piraeus height-1
    /// </summary>
    public const int PE_VCS_PIRAEUS = 5716;
    /// <summary>
    /// N60 height-1
    /// </summary>
    public const int PE_VCS_N60 = 5717;
    /// <summary>
    /// Rikets Hojdsystem 1970 height-1
    /// </summary>
    public const int PE_VCS_RH70 = 5718;
    /// <summary>
    /// France Lallemand height-1
    /// </summary>
    public const int PE_VCS_NGF_LALLEMAND = 5719;
    /// <summary>
    /// France IGN 1969 height-1
    /// </summary>
    public const int PE_VCS_NGF_IGN69 = 5720;
    /// <summary>
    /// France_IGN_1978 height-1
    /// </summary>
    public const int PE_VCS_NGF_IGN78 = 5721;
    /// <summary>
    /// Mozambique 1957 height-1
    /// </summary>
    public const int PE_VCS_MAPUTO = 5722;
    /// <summary>
    /// Japanese height-1
    /// </summary>
    public const int PE_VCS_JAPAN_STD_LEVEL_DATUM_1949 = 5723;
    /// <summary>
    /// PDO Height Datum 1993 height-1
    /// </summary>
    public const int PE_VCS_PDO_HEIGHT_DATUM_1993 = 5724;
    /// <summary>
    /// Fahud Height Datum height-1
    /// </summary>
    public const int PE_VCS_FAHUD_HEIGHT_DATUM_1993 = 5725;
    /// <summary>
    /// Vietnam heights height-1
    /// </summary>
    public const int PE_VCS_HA_TIEN_1960 = 5726;
    /// <summary>
    /// Vietnam heights height-1
    /// </summary>
    public const int PE_VCS_HON_DAU_1992 = 5727;
    /// <summary>
    /// LN 1902 height-1
    /// </summary>
    public const int PE_VCS_LN_1902 = 5728;
    /// <summary>
    /// LHN95 height-1
    /// </summary>
    public const int PE_VCS_LHN95 = 5729;
    /// <summary>
    /// European Vertical Reference System 2000 height-1
    /// </summary>
    public const int PE_VCS_EVRS_2000 = 5730;
    /// <summary>
    /// Ireland height-1
    /// </summary>
    public const int PE_VCS_MALIN_HEAD = 5731;
    /// <summary>
    /// Northen Ireland height-1
    /// </summary>
    public const int PE_VCS_BELFAST = 5732;
    /// <summary>
    /// Denmark height-1
    /// </summary>
    public const int PE_VCS_DANSK_NORMAL_NUL = 5733;
    /// <summary>
    /// Approximate Interpolated Ocean Chart 1995 depth-1
    /// </summary>
    public const int PE_VCS_AIOC95_DEPTH = 5734;
    /// <summary>
    /// Black Sea height-1
    /// </summary>
    public const int PE_VCS_BLACK_SEA = 5735;
    /// <summary>
    /// Yellow Sea 1956 height-1
    /// </summary>
    public const int PE_VCS_YELLOW_SEA_1956 = 5736;
    /// <summary>
    /// 1985 WQ National Height Datum height-1
    /// </summary>
    public const int PE_VCS_YELLOW_SEA_1985 = 5737;
    /// <summary>
    /// Hong Kong Principal Datum height-1
    /// </summary>
    public const int PE_VCS_HONG_KONG_PRINCIPAL_DATUM = 5738;
    /// <summary>
    /// Hong Kong Chart Datum height-1
    /// </summary>
    public const int PE_VCS_HONG_KONG_CHART_DATUM = 5739;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_NEWLYN_ORKNEY_ISLES = 5740;
    /// <summary>
    /// UK height-1
    /// </summary>
    public const int PE_VCS_FAIR_ISLE = 5741;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_LERWICK = 5742;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_FOULA = 5743;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_SULE_SKERRY = 5744;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_NORTH_RONA = 5745;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_STORNOWAY = 5746;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_ST_KILDA = 5747;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_FLANNAN_ISLES = 5748;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_ST_MARYS = 5749;
    /// <summary>
    /// Mean sea level referenced to nearby benchmarks height-1
    /// </summary>
    public const int PE_VCS_DOUGLAS = 5750;
    /// <summary>
    /// Food and Agriculture Organization of the United Nations height-1
    /// </summary>
    public const int PE_VCS_FAO = 5751;
    /// <summary>
    /// Iranian height-1
    /// </summary>
    public const int PE_VCS_BANDAR_ABBAS = 5752;
    /// <summary>
    /// New Caledonian height-1
    /// </summary>
    public const int PE_VCS_NGNC = 5753;
    /// <summary>
    /// Poolbeg Ireland height-1
    /// </summary>
    public const int PE_VCS_POOLBEG = 5754;
    /// <summary>
    /// Guyane Française 1977 height-1
    /// </summary>
    public const int PE_VCS_NGG_1977 = 5755;
    /// <summary>
    /// French Is_1987 height-1
    /// </summary>
    public const int PE_VCS_IGN_1987 = 5756;
    /// <summary>
    /// New Caledonian 1988 height-1
    /// </summary>
    public const int PE_VCS_IGN_1988 = 5757;
    /// <summary>
    /// New Caledonian 1989 height-1
    /// </summary>
    public const int PE_VCS_IGN_1989 = 5758;
    /// <summary>
    /// Mean sea level referenced to Auckland benchmarks height-1
    /// </summary>
    public const int PE_VCS_AUCKLAND = 5759;
    /// <summary>
    /// Mean sea level reference to Bluff benchmarks height-1
    /// </summary>
    public const int PE_VCS_BLUFF = 5760;
    /// <summary>
    /// Mean sea level reference to Dunedin benchmarks height-1
    /// </summary>
    public const int PE_VCS_DUNEDIN = 5761;
    /// <summary>
    /// Mean sea level reference to Gisborne benchmarks height-1
    /// </summary>
    public const int PE_VCS_GISBORNE= 5762;
    /// <summary>
    /// Mean sea level reference to Lyttelton benchmarks height-1
    /// </summary>
    public const int PE_VCS_LYTTLETON= 5763;
    /// <summary>
    /// Mean sea level reference to Moturiki benchmarks height-1
    /// </summary>
    public const int PE_VCS_MOTURIKI = 5764;
    /// <summary>
    /// Mean sea level reference to Napier benchmarks height-1
    /// </summary>
    public const int PE_VCS_NAPIER = 5765;
    /// <summary>
    /// Mean sea level reference to Nelson benchmarks height-1
    /// </summary>
    public const int PE_VCS_NELSON= 5766;
    /// <summary>
    /// Mean sea level reference to One Tree Point benchmarks height-1
    /// </summary>
    public const int PE_VCS_ONE_TREE_POINT = 5767;
    /// <summary>
    /// Mean sea level referenced to Tararu benchmarks height-1
    /// </summary>
    public const int PE_VCS_TARARU = 5768;
    /// <summary>
    /// Mean sea level refrenced to Taranaki benchmarks height-1
    /// </summary>
    public const int PE_VCS_TARANAKI= 5769;
    /// <summary>
    /// Mean sea level referenced to Wellington benchmarks height-1
    /// </summary>
    public const int PE_VCS_WELLINGTON= 5770;
    /// <summary>
    /// Mean sea level height-1
    /// </summary>
    public const int PE_VCS_CHATHAM_ISLAND = 5771;
    /// <summary>
    /// Mean sea level referenced to Stewart Island benchmarks height-1
    /// </summary>
    public const int PE_VCS_STEWART_ISLAND= 5772;
    /// <summary>
    /// EGM 1996 Geoid height-1
    /// </summary>
    public const int PE_VCS_EGM96_GEOID = 5773;
    /// <summary>
    /// NG-L height-1
    /// </summary>
    public const int PE_VCS_NG_L = 5774;
    /// <summary>
    /// Antalya height-1
    /// </summary>
    public const int PE_VCS_ANTALYA = 5775;
    /// <summary>
    /// Normal Zero or Bucharest height-1
    /// </summary>
    public const int PE_VCS_NN54 = 5776;
    /// <summary>
    /// Durres height-1
    /// </summary>
    public const int PE_VCS_DURRES = 5777;
    /// <summary>
    /// GHA height-1
    /// </summary>
    public const int PE_VCS_GHA = 5778;
    /// <summary>
    /// Normal Nullane 1999 height-1
    /// </summary>
    public const int PE_VCS_NVN99 = 5779;
    /// <summary>
    /// Cascais 1940 height-1
    /// </summary>
    public const int PE_VCS_CASCAIS = 5780;
    /// <summary>
    /// Constanta height-1
    /// </summary>
    public const int PE_VCS_CONSTANTA = 5781;
    /// <summary>
    /// Alicante 1962 height-1
    /// </summary>
    public const int PE_VCS_ALICANTE = 5782;
    /// <summary>
    /// Normal height zero of DHHN 1992 height-1
    /// </summary>
    public const int PE_VCS_DHHN92 = 5783;
    /// <summary>
    /// Normal height zero of DHHN 1985 height-1
    /// </summary>
    public const int PE_VCS_DHHN85 = 5784;
    /// <summary>
    /// S.N.N. 1976 height-1
    /// </summary>
    public const int PE_VCS_SNN76 = 5785;
    /// <summary>
    /// Baltic Sea Depth 1982 height-1
    /// </summary>
    public const int PE_VCS_BALTIC_1982 = 5786;
    /// <summary>
    /// EOMA 1980 height-1
    /// </summary>
    public const int PE_VCS_EOMA_1980 = 5787;
    /// <summary>
    /// Kuwait Chart Datum height-1
    /// </summary>
    public const int PE_VCS_KUWAIT_PWD = 5788;
    /// <summary>
    /// Kuwait well datum height-1
    /// </summary>
    public const int PE_VCS_KOC_WELL_DATUM = 5789;
    /// <summary>
    /// Kuwait Oil Construction datum height-1
    /// </summary>
    public const int PE_VCS_KOC_CONSTRUCTION_DATUM = 5790;
    /// <summary>
    /// New_Caledonia_1948 height-1
    /// </summary>
    public const int PE_VCS_NGC_1948 = 5791;
    /// <summary>
    /// Danger_1950 height-1
    /// </summary>
    public const int PE_VCS_DANGER_1950 = 5792;
    /// <summary>
    /// Mayotte_1950 height-1
    /// </summary>
    public const int PE_VCS_MAYOTTE_1950 = 5793;
    /// <summary>
    /// Martinique_1955 height-1
    /// </summary>
    public const int PE_VCS_MARTINIQUE_1955 = 5794;
    /// <summary>
    /// Guadeloupe_1951 height-1
    /// </summary>
    public const int PE_VCS_GUADELOUPE_1951 = 5795;
    /// <summary>
    /// Lagos_1955 height-1
    /// </summary>
    public const int PE_VCS_LAGOS_1955 = 5796;
    /// <summary>
    /// AIOC95 height-1
    /// </summary>
    public const int PE_VCS_AIOC95_HEIGHT = 5797;
    /// <summary>
    /// EGM 84 Geoid height-1
    /// </summary>
    public const int PE_VCS_EGM84_GEOID = 5798;
    /// <summary>
    /// DVR90 height-1
    /// </summary>
    public const int PE_VCS_DANSK_VERT_REF_1990 = 5799;
    /// <summary>
    /// WGS 1984 Geoid height-1
    /// </summary>
    public const int PE_VCS_WGS_1984_GEOID = 105700;
    /// <summary>
    /// WGS 1984 height-1
    /// </summary>
    public const int PE_VCS_WGS_1984 = 115700;
    /// <summary>
    /// ETRS 1989 height-1
    /// </summary>
    public const int PE_VCS_ETRS_1989 = 115701;
    /// <summary>
    ///NAD 1983 height-1
    /// </summary>
    public const int PE_VCS_NAD_1983 = 115702;
  }
}
