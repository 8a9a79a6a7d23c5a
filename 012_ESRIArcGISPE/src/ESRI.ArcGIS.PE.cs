namespace ESRI.ArcGIS.PE
{
    /// <summary>
    /// A convenience class containing well defined geographic coordinate system codes.
    /// </summary>
    public class PeGeogcsDefs
	{
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SPHERE_INTL_1924_AUTHALIC
        /// </summary>
        public const int PE_GCS_SPHERE_INTL_1924_AUTHALIC = 4053;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SPHERE_AI
        /// </summary>
        public const int PE_GCS_SPHERE_AI = 37008;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FISCHER_1960
        /// </summary>
        public const int PE_GCS_FISCHER_1960 = 37002;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FISCHER_1968
        /// </summary>
        public const int PE_GCS_FISCHER_1968 = 37003;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FISCHER_MOD
        /// </summary>
        public const int PE_GCS_FISCHER_MOD = 37004;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HOUGH_1960
        /// </summary>
        public const int PE_GCS_HOUGH_1960 = 37005;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_MOD_1969
        /// </summary>
        public const int PE_GCS_EVEREST_MOD_1969 = 37006;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_WALBECK
        /// </summary>
        public const int PE_GCS_WALBECK = 37007;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OLD_HAWAIIAN
        /// </summary>
        public const int PE_GCS_OLD_HAWAIIAN = 4135;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OLD_HAWAIIAN_INTL_1924
        /// </summary>
        public const int PE_GCS_OLD_HAWAIIAN_INTL_1924 = 104138;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST_LAWRENCE_ISLAND
        /// </summary>
        public const int PE_GCS_ST_LAWRENCE_ISLAND = 4136;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST_PAUL_ISLAND
        /// </summary>
        public const int PE_GCS_ST_PAUL_ISLAND = 4137;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST_GEORGE_ISLAND
        /// </summary>
        public const int PE_GCS_ST_GEORGE_ISLAND = 4138;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PUERTO_RICO
        /// </summary>
        public const int PE_GCS_PUERTO_RICO = 4139;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ISRAEL
        /// </summary>
        public const int PE_GCS_ISRAEL = 4141;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LOCODJO_1965
        /// </summary>
        public const int PE_GCS_LOCODJO_1965 = 4142;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ABIDJAN_1987
        /// </summary>
        public const int PE_GCS_ABIDJAN_1987 = 4143;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KALIANPUR_1937
        /// </summary>
        public const int PE_GCS_KALIANPUR_1937 = 4144;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KALIANPUR_1962
        /// </summary>
        public const int PE_GCS_KALIANPUR_1962 = 4145;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KALIANPUR_1975
        /// </summary>
        public const int PE_GCS_KALIANPUR_1975 = 4146;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HANOI_1972
        /// </summary>
        public const int PE_GCS_HANOI_1972 = 4147;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HARTEBEESTHOEK94
        /// </summary>
        public const int PE_GCS_HARTEBEESTHOEK94 = 4148;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CH1903
        /// </summary>
        public const int PE_GCS_CH1903 = 4149;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CH1903_PLUS
        /// </summary>
        public const int PE_GCS_CH1903_PLUS = 4150;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CHTRF_1995
        /// </summary>
        public const int PE_GCS_CHTRF_1995 = 4151;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN = 4152;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RASSADIRAN
        /// </summary>
        public const int PE_GCS_RASSADIRAN = 4153;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ED_1950_ED77
        /// </summary>
        public const int PE_GCS_ED_1950_ED77 = 4154;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DABOLA_1981
        /// </summary>
        public const int PE_GCS_DABOLA_1981 = 4155;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_S_JTSK
        /// </summary>
        public const int PE_GCS_S_JTSK = 4156;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MOUNT_DILLON
        /// </summary>
        public const int PE_GCS_MOUNT_DILLON = 4157;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAPARIMA_1955
        /// </summary>
        public const int PE_GCS_NAPARIMA_1955 = 4158;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EUROPEAN_LIBYAN_1979
        /// </summary>
        public const int PE_GCS_EUROPEAN_LIBYAN_1979 = 4159;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CHOS_MALAL_1914
        /// </summary>
        public const int PE_GCS_CHOS_MALAL_1914 = 4160;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PAMPA_DEL_CASTILLO
        /// </summary>
        public const int PE_GCS_PAMPA_DEL_CASTILLO = 4161;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KOREAN_1985
        /// </summary>
        public const int PE_GCS_KOREAN_1985 = 4162;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_YEMEN_NGN_1996
        /// </summary>
        public const int PE_GCS_YEMEN_NGN_1996 = 4163;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SOUTH_YEMEN
        /// </summary>
        public const int PE_GCS_SOUTH_YEMEN = 4164;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BISSAU
        /// </summary>
        public const int PE_GCS_BISSAU = 4165;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KOREAN_1995
        /// </summary>
        public const int PE_GCS_KOREAN_1995 = 4166;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NZGD_2000
        /// </summary>
        public const int PE_GCS_NZGD_2000 = 4167;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ACCRA
        /// </summary>
        public const int PE_GCS_ACCRA = 4168;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAMOA_1962
        /// </summary>
        public const int PE_GCS_SAMOA_1962 = 4169;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIRGAS
        /// </summary>
        public const int PE_GCS_SIRGAS = 4170;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGF_1993
        /// </summary>
        public const int PE_GCS_RGF_1993 = 4171;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POSGAR
        /// </summary>
        public const int PE_GCS_POSGAR = 4172;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IRENET95
        /// </summary>
        public const int PE_GCS_IRENET95 = 4173;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIERRA_LEONE_1924
        /// </summary>
        public const int PE_GCS_SIERRA_LEONE_1924 = 4174;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIERRA_LEONE_1968
        /// </summary>
        public const int PE_GCS_SIERRA_LEONE_1968 = 4175;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AUSTRALIAN_ANTARCTIC_1998
        /// </summary>
        public const int PE_GCS_AUSTRALIAN_ANTARCTIC_1998 = 4176;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PULKOVO_1942_ADJ_1983
        /// </summary>
        public const int PE_GCS_PULKOVO_1942_ADJ_1983 = 4178;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PULKOVO_1942_ADJ_1958
        /// </summary>
        public const int PE_GCS_PULKOVO_1942_ADJ_1958 = 4179;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ESTONIA_1997
        /// </summary>
        public const int PE_GCS_ESTONIA_1997 = 4180;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LUXEMBOURG_1930
        /// </summary>
        public const int PE_GCS_LUXEMBOURG_1930 = 4181;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AZORES_OCCIDENTAL_1939
        /// </summary>
        public const int PE_GCS_AZORES_OCCIDENTAL_1939 = 4182;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AZORES_CENTRAL_1948
        /// </summary>
        public const int PE_GCS_AZORES_CENTRAL_1948 = 4183;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AZORES_ORIENTAL_1940
        /// </summary>
        public const int PE_GCS_AZORES_ORIENTAL_1940 = 4184;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MADEIRA_1936
        /// </summary>
        public const int PE_GCS_MADEIRA_1936 = 4185;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OSNI_1952
        /// </summary>
        public const int PE_GCS_OSNI_1952 = 4188;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_BANGLADESH
        /// </summary>
        public const int PE_GCS_EVEREST_BANGLADESH = 37202;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_INDIA_NEPAL
        /// </summary>
        public const int PE_GCS_EVEREST_INDIA_NEPAL = 37203;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OMAN
        /// </summary>
        public const int PE_GCS_OMAN = 37206;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_S_ASIA_SINGAPORE
        /// </summary>
        public const int PE_GCS_S_ASIA_SINGAPORE = 37207;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DOS_1968
        /// </summary>
        public const int PE_GCS_DOS_1968 = 37218;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GUX_1
        /// </summary>
        public const int PE_GCS_GUX_1 = 37221;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CARTHAGE_GRAD
        /// </summary>
        public const int PE_GCS_CARTHAGE_GRAD = 37225;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FORT_THOMAS_1955
        /// </summary>
        public const int PE_GCS_FORT_THOMAS_1955 = 37240;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GRACIOSA_1948
        /// </summary>
        public const int PE_GCS_GRACIOSA_1948 = 37241;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LC5_1961
        /// </summary>
        public const int PE_GCS_LC5_1961 = 37243;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OBSERV_METEOR_1939
        /// </summary>
        public const int PE_GCS_OBSERV_METEOR_1939 = 37245;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAO_BRAZ
        /// </summary>
        public const int PE_GCS_SAO_BRAZ = 37249;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_S42_HUNGARY
        /// </summary>
        public const int PE_GCS_S42_HUNGARY = 37257;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ALASKAN_ISLANDS
        /// </summary>
        public const int PE_GCS_ALASKAN_ISLANDS = 37260;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ANGUILLA_1957
        /// </summary>
        public const int PE_GCS_ANGUILLA_1957 = 4600;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ANTIGUA_1943
        /// </summary>
        public const int PE_GCS_ANTIGUA_1943 = 4601;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DOMINICA_1945
        /// </summary>
        public const int PE_GCS_DOMINICA_1945 = 4602;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GRENADA_1953
        /// </summary>
        public const int PE_GCS_GRENADA_1953 = 4603;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MONTSERRAT_1958
        /// </summary>
        public const int PE_GCS_MONTSERRAT_1958 = 4604;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST_KITTS_1955
        /// </summary>
        public const int PE_GCS_ST_KITTS_1955 = 4605;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST_LUCIA_1955
        /// </summary>
        public const int PE_GCS_ST_LUCIA_1955 = 4606;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST_VINCENT_1945
        /// </summary>
        public const int PE_GCS_ST_VINCENT_1945 = 4607;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1927_DEF_1976
        /// </summary>
        public const int PE_GCS_NAD_1927_DEF_1976 = 4608;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1927_CGQ77
        /// </summary>
        public const int PE_GCS_NAD_1927_CGQ77 = 4609;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XIAN_1980
        /// </summary>
        public const int PE_GCS_XIAN_1980 = 4610;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HONG_KONG_1980
        /// </summary>
        public const int PE_GCS_HONG_KONG_1980 = 4611;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_JGD_2000
        /// </summary>
        public const int PE_GCS_JGD_2000 = 4612;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GUNUNG_SEGARA
        /// </summary>
        public const int PE_GCS_GUNUNG_SEGARA = 4613;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_QND_1995
        /// </summary>
        public const int PE_GCS_QND_1995 = 4614;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PORTO_SANTO_1936
        /// </summary>
        public const int PE_GCS_PORTO_SANTO_1936 = 4615;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SELVAGEM_GRANDE_1938
        /// </summary>
        public const int PE_GCS_SELVAGEM_GRANDE_1938 = 4616;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_CSRS
        /// </summary>
        public const int PE_GCS_NAD_1983_CSRS = 4617;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAD_1969
        /// </summary>
        public const int PE_GCS_SAD_1969 = 4618;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SWEREF99
        /// </summary>
        public const int PE_GCS_SWEREF99 = 4619;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POINT58
        /// </summary>
        public const int PE_GCS_POINT58 = 4620;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FORT_MARIGOT
        /// </summary>
        public const int PE_GCS_FORT_MARIGOT = 4621;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAINTE_ANNE
        /// </summary>
        public const int PE_GCS_SAINTE_ANNE = 4622;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CSG_1967
        /// </summary>
        public const int PE_GCS_CSG_1967 = 4623;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGFG_1995
        /// </summary>
        public const int PE_GCS_RGFG_1995 = 4624;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FORT_DESAIX
        /// </summary>
        public const int PE_GCS_FORT_DESAIX = 4625;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_REUNION
        /// </summary>
        public const int PE_GCS_REUNION = 4626;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_REUNION_1947
        /// </summary>
        public const int PE_GCS_REUNION_1947 = 4626;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PITON_DES_NEIGES
        /// </summary>
        public const int PE_GCS_PITON_DES_NEIGES = 4626;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGR_1992
        /// </summary>
        public const int PE_GCS_RGR_1992 = 4627;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TAHITI_1952
        /// </summary>
        public const int PE_GCS_TAHITI_1952 = 4628;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TAHAA_1954
        /// </summary>
        public const int PE_GCS_TAHAA_1954 = 4629;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGN72_NUKU_HIVA
        /// </summary>
        public const int PE_GCS_IGN72_NUKU_HIVA = 4630;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_COMBANI_1950
        /// </summary>
        public const int PE_GCS_COMBANI_1950 = 4632;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGN56_LIFOU
        /// </summary>
        public const int PE_GCS_IGN56_LIFOU = 4633;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PETRELS_1972
        /// </summary>
        public const int PE_GCS_PETRELS_1972 = 4636;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POINTE_GEOLOGIE_PERROUD_1950
        /// </summary>
        public const int PE_GCS_POINTE_GEOLOGIE_PERROUD_1950 = 4637;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAINT_PIERRE_ET_MIQUELON_1950
        /// </summary>
        public const int PE_GCS_SAINT_PIERRE_ET_MIQUELON_1950 = 4638;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MOP78
        /// </summary>
        public const int PE_GCS_MOP78 = 4639;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGN53_MARE
        /// </summary>
        public const int PE_GCS_IGN53_MARE = 4641;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST84_ILE_DES_PINS
        /// </summary>
        public const int PE_GCS_ST84_ILE_DES_PINS = 4642;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST71_BELEP
        /// </summary>
        public const int PE_GCS_ST71_BELEP = 4643;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NEA74_NOUMEA
        /// </summary>
        public const int PE_GCS_NEA74_NOUMEA = 4644;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGNC_1991
        /// </summary>
        public const int PE_GCS_RGNC_1991 = 4645;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GRAND_COMOROS
        /// </summary>
        public const int PE_GCS_GRAND_COMOROS = 4646;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_REYKJAVIK_1900
        /// </summary>
        public const int PE_GCS_REYKJAVIK_1900 = 4657;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HJORSEY_1955
        /// </summary>
        public const int PE_GCS_HJORSEY_1955 = 4658;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ISN_1993
        /// </summary>
        public const int PE_GCS_ISN_1993 = 4659;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HELLE_1954
        /// </summary>
        public const int PE_GCS_HELLE_1954 = 4660;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LKS_1992
        /// </summary>
        public const int PE_GCS_LKS_1992 = 4661;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGN72_GRANDE_TERRE
        /// </summary>
        public const int PE_GCS_IGN72_GRANDE_TERRE = 4662;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PORTO_SANTO_1995
        /// </summary>
        public const int PE_GCS_PORTO_SANTO_1995 = 4663;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AZORES_ORIENTAL_1995
        /// </summary>
        public const int PE_GCS_AZORES_ORIENTAL_1995 = 4664;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AZORES_CENTRAL_1995
        /// </summary>
        public const int PE_GCS_AZORES_CENTRAL_1995 = 4665;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LISBON_1890
        /// </summary>
        public const int PE_GCS_LISBON_1890 = 4666;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IKBD_1992
        /// </summary>
        public const int PE_GCS_IKBD_1992 = 4667;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EUROPEAN_1979
        /// </summary>
        public const int PE_GCS_EUROPEAN_1979 = 4668;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LKS_1994
        /// </summary>
        public const int PE_GCS_LKS_1994 = 4669;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGM_1995
        /// </summary>
        public const int PE_GCS_IGM_1995 = 4670;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_1879
        /// </summary>
        public const int PE_GCS_VOIROL_1879 = 4671;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CHATHAM_ISLAND_1971
        /// </summary>
        public const int PE_GCS_CHATHAM_ISLAND_1971 = 4672;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CHATHAM_ISLANDS_1979
        /// </summary>
        public const int PE_GCS_CHATHAM_ISLANDS_1979 = 4673;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIRGAS_2000
        /// </summary>
        public const int PE_GCS_SIRGAS_2000 = 4674;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GUAM_1963
        /// </summary>
        public const int PE_GCS_GUAM_1963 = 4675;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VIENTIANE_1982
        /// </summary>
        public const int PE_GCS_VIENTIANE_1982 = 4676;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LAO_1993
        /// </summary>
        public const int PE_GCS_LAO_1993 = 4677;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LAO_1997
        /// </summary>
        public const int PE_GCS_LAO_1997 = 4678;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_JOUIK_1961
        /// </summary>
        public const int PE_GCS_JOUIK_1961 = 4679;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NOUAKCHOTT_1965
        /// </summary>
        public const int PE_GCS_NOUAKCHOTT_1965 = 4680;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GULSHAN_303
        /// </summary>
        public const int PE_GCS_GULSHAN_303 = 4682;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PRS_1992
        /// </summary>
        public const int PE_GCS_PRS_1992 = 4683;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GAN_1970
        /// </summary>
        public const int PE_GCS_GAN_1970 = 4684;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MAGNA
        /// </summary>
        public const int PE_GCS_MAGNA = 4686;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGPF
        /// </summary>
        public const int PE_GCS_RGPF = 4687;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FATU_IVA_1972
        /// </summary>
        public const int PE_GCS_FATU_IVA_1972 = 4688;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGN63_HIVA_OA
        /// </summary>
        public const int PE_GCS_IGN63_HIVA_OA = 4689;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TAHITI_1979
        /// </summary>
        public const int PE_GCS_TAHITI_1979 = 4690;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MOOREA_1987
        /// </summary>
        public const int PE_GCS_MOOREA_1987 = 4691;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MAUPITI_1983
        /// </summary>
        public const int PE_GCS_MAUPITI_1983 = 4692;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAKHL_E_GHANEM
        /// </summary>
        public const int PE_GCS_NAKHL_E_GHANEM = 4693;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POSGAR_1994
        /// </summary>
        public const int PE_GCS_POSGAR_1994 = 4694;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KATANGA_1955
        /// </summary>
        public const int PE_GCS_KATANGA_1955 = 4695;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KASAI_1953
        /// </summary>
        public const int PE_GCS_KASAI_1953 = 4696;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGC_1962_6TH_PARALLEL_S
        /// </summary>
        public const int PE_GCS_IGC_1962_6TH_PARALLEL_S = 4697;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_K0_1949
        /// </summary>
        public const int PE_GCS_K0_1949 = 4698;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KERGUELEN_ISLAND_1949
        /// </summary>
        public const int PE_GCS_KERGUELEN_ISLAND_1949 = 4698;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LE_POUCE_1934
        /// </summary>
        public const int PE_GCS_LE_POUCE_1934 = 4699;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGN_ASTRO_1960
        /// </summary>
        public const int PE_GCS_IGN_ASTRO_1960 = 4700;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGCB_1955
        /// </summary>
        public const int PE_GCS_IGCB_1955 = 4701;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MAURITANIA_1999
        /// </summary>
        public const int PE_GCS_MAURITANIA_1999 = 4702;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MHAST_1951
        /// </summary>
        public const int PE_GCS_MHAST_1951 = 4703;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MHAST_ONSHORE
        /// </summary>
        public const int PE_GCS_MHAST_ONSHORE = 4704;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MHAST_OFFSHORE
        /// </summary>
        public const int PE_GCS_MHAST_OFFSHORE = 4705;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EGYPT_GULF_SUEZ_S_650_TL
        /// </summary>
        public const int PE_GCS_EGYPT_GULF_SUEZ_S_650_TL = 4706;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TERN_ISLAND_1961
        /// </summary>
        public const int PE_GCS_TERN_ISLAND_1961 = 4707;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ANNA_1_1965
        /// </summary>
        public const int PE_GCS_ANNA_1_1965 = 4708;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BEACON_E_1945
        /// </summary>
        public const int PE_GCS_BEACON_E_1945 = 4709;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DOS_71_4
        /// </summary>
        public const int PE_GCS_DOS_71_4 = 4710;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ASTRO_1952
        /// </summary>
        public const int PE_GCS_ASTRO_1952 = 4711;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ASCENSION_ISLAND_1958
        /// </summary>
        public const int PE_GCS_ASCENSION_ISLAND_1958 = 4712;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AYABELLE
        /// </summary>
        public const int PE_GCS_AYABELLE = 4713;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BELLEVUE
        /// </summary>
        public const int PE_GCS_BELLEVUE = 4714;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CAMP_AREA
        /// </summary>
        public const int PE_GCS_CAMP_AREA = 4715;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CANTON_1966
        /// </summary>
        public const int PE_GCS_CANTON_1966 = 4716;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CAPE_CANAVERAL
        /// </summary>
        public const int PE_GCS_CAPE_CANAVERAL = 4717;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SOLOMON_1968
        /// </summary>
        public const int PE_GCS_SOLOMON_1968 = 4718;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EASTER_ISLAND_1967
        /// </summary>
        public const int PE_GCS_EASTER_ISLAND_1967 = 4719;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FIJI_1986
        /// </summary>
        public const int PE_GCS_FIJI_1986 = 4720;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FIJI_1956
        /// </summary>
        public const int PE_GCS_FIJI_1956 = 4721;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ISTS_061_1968
        /// </summary>
        public const int PE_GCS_ISTS_061_1968 = 4722;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GRAND_CAYMAN_1959
        /// </summary>
        public const int PE_GCS_GRAND_CAYMAN_1959 = 4723;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ISTS_073_1969
        /// </summary>
        public const int PE_GCS_ISTS_073_1969 = 4724;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_JOHNSTON_ISLAND_1961
        /// </summary>
        public const int PE_GCS_JOHNSTON_ISLAND_1961 = 4725;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LITTLE_CAYMAN_1961
        /// </summary>
        public const int PE_GCS_LITTLE_CAYMAN_1961 = 4726;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MIDWAY_1961
        /// </summary>
        public const int PE_GCS_MIDWAY_1961 = 4727;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PICO_DE_LAS_NIEVES
        /// </summary>
        public const int PE_GCS_PICO_DE_LAS_NIEVES = 4728;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PITCAIRN_1967
        /// </summary>
        public const int PE_GCS_PITCAIRN_1967 = 4729;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SANTO_DOS_1965
        /// </summary>
        public const int PE_GCS_SANTO_DOS_1965 = 4730;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VITI_LEVU_1916
        /// </summary>
        public const int PE_GCS_VITI_LEVU_1916 = 4731;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_WAKE_ENIWETOK_1960
        /// </summary>
        public const int PE_GCS_WAKE_ENIWETOK_1960 = 4732;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_WAKE_ISLAND_1952
        /// </summary>
        public const int PE_GCS_WAKE_ISLAND_1952 = 4733;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TRISTAN_1968
        /// </summary>
        public const int PE_GCS_TRISTAN_1968 = 4734;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KUSAIE_1951
        /// </summary>
        public const int PE_GCS_KUSAIE_1951 = 4735;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DECEPTION_ISLAND
        /// </summary>
        public const int PE_GCS_DECEPTION_ISLAND = 4736;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KOREA_2000
        /// </summary>
        public const int PE_GCS_KOREA_2000 = 4737;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HONG_KONG_1963
        /// </summary>
        public const int PE_GCS_HONG_KONG_1963 = 4738;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HONG_KONG_1963_67
        /// </summary>
        public const int PE_GCS_HONG_KONG_1963_67 = 4739;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PZ_1990
        /// </summary>
        public const int PE_GCS_PZ_1990 = 4740;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FD_1954
        /// </summary>
        public const int PE_GCS_FD_1954 = 4741;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GDM_2000
        /// </summary>
        public const int PE_GCS_GDM_2000 = 4742;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KARBALA_1979_POLSERVICE
        /// </summary>
        public const int PE_GCS_KARBALA_1979_POLSERVICE = 4743;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAHRWAN_1934
        /// </summary>
        public const int PE_GCS_NAHRWAN_1934 = 4744;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RAUENBERG_DATUM_1983
        /// </summary>
        public const int PE_GCS_RAUENBERG_DATUM_1983 = 4745;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POTSDAM_DATUM_1983
        /// </summary>
        public const int PE_GCS_POTSDAM_DATUM_1983 = 4746;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GREENLAND_1996
        /// </summary>
        public const int PE_GCS_GREENLAND_1996 = 4747;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VANUA_LEVU_1915
        /// </summary>
        public const int PE_GCS_VANUA_LEVU_1915 = 4748;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGNC_1991_93
        /// </summary>
        public const int PE_GCS_RGNC_1991_93 = 4749;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ST87_OUVEA
        /// </summary>
        public const int PE_GCS_ST87_OUVEA = 4750;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KERTAU_RSO
        /// </summary>
        public const int PE_GCS_KERTAU_RSO = 4751;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VITI_LEVU_1912
        /// </summary>
        public const int PE_GCS_VITI_LEVU_1912 = 4752;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FK_1989
        /// </summary>
        public const int PE_GCS_FK_1989 = 4753;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LGD2006
        /// </summary>
        public const int PE_GCS_LGD2006 = 4754;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DGN_1995
        /// </summary>
        public const int PE_GCS_DGN_1995 = 4755;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VN_2000
        /// </summary>
        public const int PE_GCS_VN_2000 = 4756;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SVY21
        /// </summary>
        public const int PE_GCS_SVY21 = 4757;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_JAD_2001
        /// </summary>
        public const int PE_GCS_JAD_2001 = 4758;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_NSRS2007
        /// </summary>
        public const int PE_GCS_NAD_1983_NSRS2007 = 4759;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_WGS_1966
        /// </summary>
        public const int PE_GCS_WGS_1966 = 4760;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HTRS96
        /// </summary>
        public const int PE_GCS_HTRS96 = 4761;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BERMUDA_2000
        /// </summary>
        public const int PE_GCS_BERMUDA_2000 = 4762;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PITCAIRN_2006
        /// </summary>
        public const int PE_GCS_PITCAIRN_2006 = 4763;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RSRGD2000
        /// </summary>
        public const int PE_GCS_RSRGD2000 = 4764;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SLOVENIA_1996
        /// </summary>
        public const int PE_GCS_SLOVENIA_1996 = 4765;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BERN_1898_BERN
        /// </summary>
        public const int PE_GCS_BERN_1898_BERN = 4801;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BOGOTA_BOGOTA
        /// </summary>
        public const int PE_GCS_BOGOTA_BOGOTA = 4802;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LISBON_LISBON
        /// </summary>
        public const int PE_GCS_LISBON_LISBON = 4803;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MAKASSAR_JAKARTA
        /// </summary>
        public const int PE_GCS_MAKASSAR_JAKARTA = 4804;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MGI_FERRO
        /// </summary>
        public const int PE_GCS_MGI_FERRO = 4805;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MONTE_MARIO_ROME
        /// </summary>
        public const int PE_GCS_MONTE_MARIO_ROME = 4806;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NTF_PARIS
        /// </summary>
        public const int PE_GCS_NTF_PARIS = 4807;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PADANG_1884_JAKARTA
        /// </summary>
        public const int PE_GCS_PADANG_1884_JAKARTA = 4808;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BELGE_1950_BRUSSELS
        /// </summary>
        public const int PE_GCS_BELGE_1950_BRUSSELS = 4809;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TANANARIVE_1925_PARIS
        /// </summary>
        public const int PE_GCS_TANANARIVE_1925_PARIS = 4810;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_1875_PARIS
        /// </summary>
        public const int PE_GCS_VOIROL_1875_PARIS = 4811;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_UNIFIE_1960_PARIS
        /// </summary>
        public const int PE_GCS_VOIROL_UNIFIE_1960_PARIS = 4812;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BATAVIA_JAKARTA
        /// </summary>
        public const int PE_GCS_BATAVIA_JAKARTA = 4813;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RT38_STOCKHOLM
        /// </summary>
        public const int PE_GCS_RT38_STOCKHOLM = 4814;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GREEK_ATHENS
        /// </summary>
        public const int PE_GCS_GREEK_ATHENS = 4815;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CARTHAGE_PARIS
        /// </summary>
        public const int PE_GCS_CARTHAGE_PARIS = 4816;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NGO_1948_OSLO
        /// </summary>
        public const int PE_GCS_NGO_1948_OSLO = 4817;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_S_JTSK_FERRO
        /// </summary>
        public const int PE_GCS_S_JTSK_FERRO = 4818;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NORD_SAHARA_1959_PARIS
        /// </summary>
        public const int PE_GCS_NORD_SAHARA_1959_PARIS = 4819;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GUNUNG_SEGARA_JAKARTA
        /// </summary>
        public const int PE_GCS_GUNUNG_SEGARA_JAKARTA = 4820;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_1879_PARIS
        /// </summary>
        public const int PE_GCS_VOIROL_1879_PARIS = 4821;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAO_TOME
        /// </summary>
        public const int PE_GCS_SAO_TOME = 4823;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PRINCIPE
        /// </summary>
        public const int PE_GCS_PRINCIPE = 4824;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ATF_PARIS
        /// </summary>
        public const int PE_GCS_ATF_PARIS = 4901;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NDG_PARIS
        /// </summary>
        public const int PE_GCS_NDG_PARIS = 4902;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MADRID_1870_MADRID
        /// </summary>
        public const int PE_GCS_MADRID_1870_MADRID = 4903;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LISBON_1890_LISBON
        /// </summary>
        public const int PE_GCS_LISBON_1890_LISBON = 4904;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PTRA08
        /// </summary>
        public const int PE_GCS_PTRA08 = 5013;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_S_JTSK_05
        /// </summary>
        public const int PE_GCS_S_JTSK_05 = 5228;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_S_JTSK_05_FERRO
        /// </summary>
        public const int PE_GCS_S_JTSK_05_FERRO = 5229;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SLD99
        /// </summary>
        public const int PE_GCS_SLD99 = 5233;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GDBD2009
        /// </summary>
        public const int PE_GCS_GDBD2009 = 5246;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TUREF
        /// </summary>
        public const int PE_GCS_TUREF = 5252;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DRUKREF_03
        /// </summary>
        public const int PE_GCS_DRUKREF_03 = 5264;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ISN_2004
        /// </summary>
        public const int PE_GCS_ISN_2004 = 5324;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POSGAR_2007
        /// </summary>
        public const int PE_GCS_POSGAR_2007 = 5340;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MARGEN
        /// </summary>
        public const int PE_GCS_MARGEN = 5354;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIRGAS_CHILE
        /// </summary>
        public const int PE_GCS_SIRGAS_CHILE = 5360;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CR05
        /// </summary>
        public const int PE_GCS_CR05 = 5365;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MARCARIO_SOLIS
        /// </summary>
        public const int PE_GCS_MARCARIO_SOLIS = 5371;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PERU96
        /// </summary>
        public const int PE_GCS_PERU96 = 5373;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIRGAS_ROU98
        /// </summary>
        public const int PE_GCS_SIRGAS_ROU98 = 5381;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIRGAS_ES2007_8
        /// </summary>
        public const int PE_GCS_SIRGAS_ES2007_8 = 5393;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OCOTEPEQUE_1935
        /// </summary>
        public const int PE_GCS_OCOTEPEQUE_1935 = 5451;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIBUN_GORGE_1922
        /// </summary>
        public const int PE_GCS_SIBUN_GORGE_1922 = 5464;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PANAMA_COLON_1911
        /// </summary>
        public const int PE_GCS_PANAMA_COLON_1911 = 5467;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGAF09
        /// </summary>
        public const int PE_GCS_RGAF09 = 5489;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CORREGO_ALEGRE_1961
        /// </summary>
        public const int PE_GCS_CORREGO_ALEGRE_1961 = 5524;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAD_1969_96
        /// </summary>
        public const int PE_GCS_SAD_1969_96 = 5527;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PNG94
        /// </summary>
        public const int PE_GCS_PNG94 = 5546;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_REGVEN
        /// </summary>
        public const int PE_GCS_REGVEN = 4189;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POSGAR_1998
        /// </summary>
        public const int PE_GCS_POSGAR_1998 = 4190;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ALBANIAN_1987
        /// </summary>
        public const int PE_GCS_ALBANIAN_1987 = 4191;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DOUALA_1948
        /// </summary>
        public const int PE_GCS_DOUALA_1948 = 4192;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MANOCA_1962
        /// </summary>
        public const int PE_GCS_MANOCA_1962 = 4193;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_QORNOQ_1927
        /// </summary>
        public const int PE_GCS_QORNOQ_1927 = 4194;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SCORESBYSUND_1952
        /// </summary>
        public const int PE_GCS_SCORESBYSUND_1952 = 4195;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AMMASSALIK_1958
        /// </summary>
        public const int PE_GCS_AMMASSALIK_1958 = 4196;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KOUSSERI
        /// </summary>
        public const int PE_GCS_KOUSSERI = 4198;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EGYPT_1930
        /// </summary>
        public const int PE_GCS_EGYPT_1930 = 4199;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PULKOVO_1995
        /// </summary>
        public const int PE_GCS_PULKOVO_1995 = 4200;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ADINDAN
        /// </summary>
        public const int PE_GCS_ADINDAN = 4201;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AGD_1966
        /// </summary>
        public const int PE_GCS_AGD_1966 = 4202;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AGD_1984
        /// </summary>
        public const int PE_GCS_AGD_1984 = 4203;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AIN_EL_ABD_1970
        /// </summary>
        public const int PE_GCS_AIN_EL_ABD_1970 = 4204;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AFGOOYE
        /// </summary>
        public const int PE_GCS_AFGOOYE = 4205;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AGADEZ
        /// </summary>
        public const int PE_GCS_AGADEZ = 4206;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LISBON
        /// </summary>
        public const int PE_GCS_LISBON = 4207;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ARATU
        /// </summary>
        public const int PE_GCS_ARATU = 4208;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ARC_1950
        /// </summary>
        public const int PE_GCS_ARC_1950 = 4209;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ARC_1960
        /// </summary>
        public const int PE_GCS_ARC_1960 = 4210;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BATAVIA
        /// </summary>
        public const int PE_GCS_BATAVIA = 4211;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BARBADOS_1938
        /// </summary>
        public const int PE_GCS_BARBADOS_1938 = 4212;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BEDUARAM
        /// </summary>
        public const int PE_GCS_BEDUARAM = 4213;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BEIJING_1954
        /// </summary>
        public const int PE_GCS_BEIJING_1954 = 4214;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BELGE_1950
        /// </summary>
        public const int PE_GCS_BELGE_1950 = 4215;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BERMUDA_1957
        /// </summary>
        public const int PE_GCS_BERMUDA_1957 = 4216;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BOGOTA
        /// </summary>
        public const int PE_GCS_BOGOTA = 4218;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BUKIT_RIMPAH
        /// </summary>
        public const int PE_GCS_BUKIT_RIMPAH = 4219;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CAMACUPA
        /// </summary>
        public const int PE_GCS_CAMACUPA = 4220;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CAMPO_INCHAUSPE
        /// </summary>
        public const int PE_GCS_CAMPO_INCHAUSPE = 4221;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CAPE
        /// </summary>
        public const int PE_GCS_CAPE = 4222;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CARTHAGE
        /// </summary>
        public const int PE_GCS_CARTHAGE = 4223;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CHUA
        /// </summary>
        public const int PE_GCS_CHUA = 4224;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CORREGO_ALEGRE
        /// </summary>
        public const int PE_GCS_CORREGO_ALEGRE = 4225;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_COTE_D_IVOIRE
        /// </summary>
        public const int PE_GCS_COTE_D_IVOIRE = 4226;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DEIR_EZ_ZOR
        /// </summary>
        public const int PE_GCS_DEIR_EZ_ZOR = 4227;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DOUALA
        /// </summary>
        public const int PE_GCS_DOUALA = 4228;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EGYPT_1907
        /// </summary>
        public const int PE_GCS_EGYPT_1907 = 4229;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ED_1950
        /// </summary>
        public const int PE_GCS_ED_1950 = 4230;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ED_1987
        /// </summary>
        public const int PE_GCS_ED_1987 = 4231;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FAHUD
        /// </summary>
        public const int PE_GCS_FAHUD = 4232;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GANDAJIKA_1970
        /// </summary>
        public const int PE_GCS_GANDAJIKA_1970 = 4233;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GAROUA
        /// </summary>
        public const int PE_GCS_GAROUA = 4234;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GUYANE_FRANCAISE
        /// </summary>
        public const int PE_GCS_GUYANE_FRANCAISE = 4235;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HU_TZU_SHAN
        /// </summary>
        public const int PE_GCS_HU_TZU_SHAN = 4236;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HUNGARIAN_1972
        /// </summary>
        public const int PE_GCS_HUNGARIAN_1972 = 4237;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_INDONESIAN_1974
        /// </summary>
        public const int PE_GCS_INDONESIAN_1974 = 4238;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_INDIAN_1954
        /// </summary>
        public const int PE_GCS_INDIAN_1954 = 4239;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_INDIAN_1975
        /// </summary>
        public const int PE_GCS_INDIAN_1975 = 4240;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_JAMAICA_1875
        /// </summary>
        public const int PE_GCS_JAMAICA_1875 = 4241;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_JAMAICA_1969
        /// </summary>
        public const int PE_GCS_JAMAICA_1969 = 4242;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KALIANPUR_1880
        /// </summary>
        public const int PE_GCS_KALIANPUR_1880 = 4243;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KANDAWALA
        /// </summary>
        public const int PE_GCS_KANDAWALA = 4244;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KERTAU
        /// </summary>
        public const int PE_GCS_KERTAU = 4245;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KOC
        /// </summary>
        public const int PE_GCS_KOC = 4246;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LA_CANOA
        /// </summary>
        public const int PE_GCS_LA_CANOA = 4247;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PSAD_1956
        /// </summary>
        public const int PE_GCS_PSAD_1956 = 4248;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LAKE
        /// </summary>
        public const int PE_GCS_LAKE = 4249;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LEIGON
        /// </summary>
        public const int PE_GCS_LEIGON = 4250;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LIBERIA_1964
        /// </summary>
        public const int PE_GCS_LIBERIA_1964 = 4251;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LOME
        /// </summary>
        public const int PE_GCS_LOME = 4252;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LUZON_1911
        /// </summary>
        public const int PE_GCS_LUZON_1911 = 4253;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HITO_XVIII_1963
        /// </summary>
        public const int PE_GCS_HITO_XVIII_1963 = 4254;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HERAT_NORTH
        /// </summary>
        public const int PE_GCS_HERAT_NORTH = 4255;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MAHE_1971
        /// </summary>
        public const int PE_GCS_MAHE_1971 = 4256;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MAKASSAR
        /// </summary>
        public const int PE_GCS_MAKASSAR = 4257;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ETRS_1989
        /// </summary>
        public const int PE_GCS_ETRS_1989 = 4258;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MALONGO_1987
        /// </summary>
        public const int PE_GCS_MALONGO_1987 = 4259;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MANOCA
        /// </summary>
        public const int PE_GCS_MANOCA = 4260;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MERCHICH
        /// </summary>
        public const int PE_GCS_MERCHICH = 4261;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MASSAWA
        /// </summary>
        public const int PE_GCS_MASSAWA = 4262;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MINNA
        /// </summary>
        public const int PE_GCS_MINNA = 4263;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MHAST
        /// </summary>
        public const int PE_GCS_MHAST = 4264;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MONTE_MARIO
        /// </summary>
        public const int PE_GCS_MONTE_MARIO = 4265;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MPORALOKO
        /// </summary>
        public const int PE_GCS_MPORALOKO = 4266;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1927
        /// </summary>
        public const int PE_GCS_NAD_1927 = 4267;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_MICH
        /// </summary>
        public const int PE_GCS_NAD_MICH = 4268;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983
        /// </summary>
        public const int PE_GCS_NAD_1983 = 4269;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAHRWAN_1967
        /// </summary>
        public const int PE_GCS_NAHRWAN_1967 = 4270;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAPARIMA_1972
        /// </summary>
        public const int PE_GCS_NAPARIMA_1972 = 4271;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NZGD_1949
        /// </summary>
        public const int PE_GCS_NZGD_1949 = 4272;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NGO_1948
        /// </summary>
        public const int PE_GCS_NGO_1948 = 4273;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DATUM_73
        /// </summary>
        public const int PE_GCS_DATUM_73 = 4274;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NTF
        /// </summary>
        public const int PE_GCS_NTF = 4275;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NSWC_9Z_2
        /// </summary>
        public const int PE_GCS_NSWC_9Z_2 = 4276;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OSGB_1936
        /// </summary>
        public const int PE_GCS_OSGB_1936 = 4277;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OSGB_1970_SN
        /// </summary>
        public const int PE_GCS_OSGB_1970_SN = 4278;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OS_SN_1980
        /// </summary>
        public const int PE_GCS_OS_SN_1980 = 4279;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PADANG_1884
        /// </summary>
        public const int PE_GCS_PADANG_1884 = 4280;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PALESTINE_1923
        /// </summary>
        public const int PE_GCS_PALESTINE_1923 = 4281;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POINTE_NOIRE
        /// </summary>
        public const int PE_GCS_POINTE_NOIRE = 4282;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GDA_1994
        /// </summary>
        public const int PE_GCS_GDA_1994 = 4283;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PULKOVO_1942
        /// </summary>
        public const int PE_GCS_PULKOVO_1942 = 4284;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_QATAR
        /// </summary>
        public const int PE_GCS_QATAR = 4285;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_QATAR_1974
        /// </summary>
        public const int PE_GCS_QATAR_1974 = 4285;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_QATAR_1948
        /// </summary>
        public const int PE_GCS_QATAR_1948 = 4286;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_QORNOQ
        /// </summary>
        public const int PE_GCS_QORNOQ = 4287;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LOMA_QUINTANA
        /// </summary>
        public const int PE_GCS_LOMA_QUINTANA = 4288;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AMERSFOORT
        /// </summary>
        public const int PE_GCS_AMERSFOORT = 4289;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAPPER_HILL_1943
        /// </summary>
        public const int PE_GCS_SAPPER_HILL_1943 = 4292;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SCHWARZECK
        /// </summary>
        public const int PE_GCS_SCHWARZECK = 4293;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SEGORA
        /// </summary>
        public const int PE_GCS_SEGORA = 4294;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SERINDUNG
        /// </summary>
        public const int PE_GCS_SERINDUNG = 4295;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SUDAN
        /// </summary>
        public const int PE_GCS_SUDAN = 4296;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TANANARIVE_1925
        /// </summary>
        public const int PE_GCS_TANANARIVE_1925 = 4297;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TIMBALAI_1948
        /// </summary>
        public const int PE_GCS_TIMBALAI_1948 = 4298;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TM65
        /// </summary>
        public const int PE_GCS_TM65 = 4299;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TM75
        /// </summary>
        public const int PE_GCS_TM75 = 4300;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TOKYO
        /// </summary>
        public const int PE_GCS_TOKYO = 4301;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TRINIDAD_1903
        /// </summary>
        public const int PE_GCS_TRINIDAD_1903 = 4302;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TRUCIAL_COAST_1948
        /// </summary>
        public const int PE_GCS_TRUCIAL_COAST_1948 = 4303;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_1875
        /// </summary>
        public const int PE_GCS_VOIROL_1875 = 4304;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_UNIFIE_1960
        /// </summary>
        public const int PE_GCS_VOIROL_UNIFIE_1960 = 4305;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BERN_1938
        /// </summary>
        public const int PE_GCS_BERN_1938 = 4306;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NORD_SAHARA_1959
        /// </summary>
        public const int PE_GCS_NORD_SAHARA_1959 = 4307;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RT38
        /// </summary>
        public const int PE_GCS_RT38 = 4308;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_YACARE
        /// </summary>
        public const int PE_GCS_YACARE = 4309;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_YOFF
        /// </summary>
        public const int PE_GCS_YOFF = 4310;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ZANDERIJ
        /// </summary>
        public const int PE_GCS_ZANDERIJ = 4311;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MGI
        /// </summary>
        public const int PE_GCS_MGI = 4312;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BELGE_1972
        /// </summary>
        public const int PE_GCS_BELGE_1972 = 4313;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DHDN
        /// </summary>
        public const int PE_GCS_DHDN = 4314;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CONAKRY_1905
        /// </summary>
        public const int PE_GCS_CONAKRY_1905 = 4315;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DEALUL_PISCULUI_1933
        /// </summary>
        public const int PE_GCS_DEALUL_PISCULUI_1933 = 4316;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DEALUL_PISCULUI_1970
        /// </summary>
        public const int PE_GCS_DEALUL_PISCULUI_1970 = 4317;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NGN
        /// </summary>
        public const int PE_GCS_NGN = 4318;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KUDAMS
        /// </summary>
        public const int PE_GCS_KUDAMS = 4319;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_WGS_1972
        /// </summary>
        public const int PE_GCS_WGS_1972 = 4322;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_WGS_1972_BE
        /// </summary>
        public const int PE_GCS_WGS_1972_BE = 4324;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_WGS_1984
        /// </summary>
        public const int PE_GCS_WGS_1984 = 4326;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGSPM_2006
        /// </summary>
        public const int PE_GCS_RGSPM_2006 = 4463;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGM_2004
        /// </summary>
        public const int PE_GCS_RGM_2004 = 4470;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CADASTRE_1997
        /// </summary>
        public const int PE_GCS_CADASTRE_1997 = 4475;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MEXICAN_DATUM_1993
        /// </summary>
        public const int PE_GCS_MEXICAN_DATUM_1993 = 4483;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CHINA_2000
        /// </summary>
        public const int PE_GCS_CHINA_2000 = 4490;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NEW_BEIJING
        /// </summary>
        public const int PE_GCS_NEW_BEIJING = 4555;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RRAF_1991
        /// </summary>
        public const int PE_GCS_RRAF_1991 = 4558;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HD1909
        /// </summary>
        public const int PE_GCS_HD1909 = 3819;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TWD_1967
        /// </summary>
        public const int PE_GCS_TWD_1967 = 3821;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TWD_1997
        /// </summary>
        public const int PE_GCS_TWD_1997 = 3824;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_IGRS
        /// </summary>
        public const int PE_GCS_IGRS = 3889;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MGI_1901
        /// </summary>
        public const int PE_GCS_MGI_1901 = 3906;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AIRY_1830
        /// </summary>
        public const int PE_GCS_AIRY_1830 = 4001;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AIRY_MOD
        /// </summary>
        public const int PE_GCS_AIRY_MOD = 4002;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_AUSTRALIAN
        /// </summary>
        public const int PE_GCS_AUSTRALIAN = 4003;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BESSEL_1841
        /// </summary>
        public const int PE_GCS_BESSEL_1841 = 4004;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BESSEL_MOD
        /// </summary>
        public const int PE_GCS_BESSEL_MOD = 4005;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BESSEL_NAMIBIA
        /// </summary>
        public const int PE_GCS_BESSEL_NAMIBIA = 4006;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1858
        /// </summary>
        public const int PE_GCS_CLARKE_1858 = 4007;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1866
        /// </summary>
        public const int PE_GCS_CLARKE_1866 = 4008;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1866_MICH
        /// </summary>
        public const int PE_GCS_CLARKE_1866_MICH = 4009;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1880_BENOIT
        /// </summary>
        public const int PE_GCS_CLARKE_1880_BENOIT = 4010;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1880_IGN
        /// </summary>
        public const int PE_GCS_CLARKE_1880_IGN = 4011;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1880_RGS
        /// </summary>
        public const int PE_GCS_CLARKE_1880_RGS = 4012;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1880_ARC
        /// </summary>
        public const int PE_GCS_CLARKE_1880_ARC = 4013;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1880_SGA
        /// </summary>
        public const int PE_GCS_CLARKE_1880_SGA = 4014;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_ADJ_1937
        /// </summary>
        public const int PE_GCS_EVEREST_ADJ_1937 = 4015;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_DEF_1967
        /// </summary>
        public const int PE_GCS_EVEREST_DEF_1967 = 4016;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_MOD
        /// </summary>
        public const int PE_GCS_EVEREST_MOD = 4018;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GRS_1980
        /// </summary>
        public const int PE_GCS_GRS_1980 = 4019;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HELMERT_1906
        /// </summary>
        public const int PE_GCS_HELMERT_1906 = 4020;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_INDONESIAN
        /// </summary>
        public const int PE_GCS_INDONESIAN = 4021;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_INTERNATIONAL_1924
        /// </summary>
        public const int PE_GCS_INTERNATIONAL_1924 = 4022;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MOLDREF99
        /// </summary>
        public const int PE_GCS_MOLDREF99 = 4023;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KRASOVSKY_1940
        /// </summary>
        public const int PE_GCS_KRASOVSKY_1940 = 4024;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NWL_9D
        /// </summary>
        public const int PE_GCS_NWL_9D = 4025;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PLESSIS_1817
        /// </summary>
        public const int PE_GCS_PLESSIS_1817 = 4027;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_STRUVE_1860
        /// </summary>
        public const int PE_GCS_STRUVE_1860 = 4028;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_WAR_OFFICE
        /// </summary>
        public const int PE_GCS_WAR_OFFICE = 4029;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GEM_10C
        /// </summary>
        public const int PE_GCS_GEM_10C = 4031;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OSU_86F
        /// </summary>
        public const int PE_GCS_OSU_86F = 4032;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OSU_91A
        /// </summary>
        public const int PE_GCS_OSU_91A = 4033;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CLARKE_1880
        /// </summary>
        public const int PE_GCS_CLARKE_1880 = 4034;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SPHERE
        /// </summary>
        public const int PE_GCS_SPHERE = 4035;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GRS_1967
        /// </summary>
        public const int PE_GCS_GRS_1967 = 4036;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_1830
        /// </summary>
        public const int PE_GCS_EVEREST_1830 = 4042;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_DEF_1962
        /// </summary>
        public const int PE_GCS_EVEREST_DEF_1962 = 4044;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EVEREST_DEF_1975
        /// </summary>
        public const int PE_GCS_EVEREST_DEF_1975 = 4045;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RGRDC_2005
        /// </summary>
        public const int PE_GCS_RGRDC_2005 = 4046;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SPHERE_GRS_1980_AUTHALIC
        /// </summary>
        public const int PE_GCS_SPHERE_GRS_1980_AUTHALIC = 4047;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SPHERE_CLARKE_1866_AUTHALIC
        /// </summary>
        public const int PE_GCS_SPHERE_CLARKE_1866_AUTHALIC = 4052;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HUGHES_1980
        /// </summary>
        public const int PE_GCS_HUGHES_1980 = 4054;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SREF98
        /// </summary>
        public const int PE_GCS_SREF98 = 4075;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_REGCAN95
        /// </summary>
        public const int PE_GCS_REGCAN95 = 4081;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GREEK
        /// </summary>
        public const int PE_GCS_GREEK = 4120;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_GGRS_1987
        /// </summary>
        public const int PE_GCS_GGRS_1987 = 4121;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ATS_1977
        /// </summary>
        public const int PE_GCS_ATS_1977 = 4122;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_KKJ
        /// </summary>
        public const int PE_GCS_KKJ = 4123;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_RT90
        /// </summary>
        public const int PE_GCS_RT90 = 4124;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SAMBOJA
        /// </summary>
        public const int PE_GCS_SAMBOJA = 4125;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TETE
        /// </summary>
        public const int PE_GCS_TETE = 4127;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MADZANSUA
        /// </summary>
        public const int PE_GCS_MADZANSUA = 4128;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OBSERVATARIO
        /// </summary>
        public const int PE_GCS_OBSERVATARIO = 4129;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MOZNET
        /// </summary>
        public const int PE_GCS_MOZNET = 4130;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_INDIAN_1960
        /// </summary>
        public const int PE_GCS_INDIAN_1960 = 4131;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_FD_1958
        /// </summary>
        public const int PE_GCS_FD_1958 = 4132;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ESTONIA_1992
        /// </summary>
        public const int PE_GCS_ESTONIA_1992 = 4133;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_PDO_1993
        /// </summary>
        public const int PE_GCS_PDO_1993 = 4134;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ASSUMED_GEOGRAPHIC_1
        /// </summary>
        public const int PE_GCS_ASSUMED_GEOGRAPHIC_1 = 104000;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_INTERNATIONAL_1967
        /// </summary>
        public const int PE_GCS_INTERNATIONAL_1967 = 104023;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ESTONIA_1937
        /// </summary>
        public const int PE_GCS_ESTONIA_1937 = 104101;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_HERMANNSKOGEL
        /// </summary>
        public const int PE_GCS_HERMANNSKOGEL = 104102;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SIERRA_LEONE_1960
        /// </summary>
        public const int PE_GCS_SIERRA_LEONE_1960 = 104103;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LISBOA_BESSEL
        /// </summary>
        public const int PE_GCS_LISBOA_BESSEL = 104105;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_LISBOA_HAYFORD
        /// </summary>
        public const int PE_GCS_LISBOA_HAYFORD = 104106;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_POHNPEI
        /// </summary>
        public const int PE_GCS_POHNPEI = 104109;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_BAB_SOUTH
        /// </summary>
        public const int PE_GCS_BAB_SOUTH = 104112;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MAJURO
        /// </summary>
        public const int PE_GCS_MAJURO = 104113;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1988
        /// </summary>
        public const int PE_GCS_ITRF_1988 = 104115;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1989
        /// </summary>
        public const int PE_GCS_ITRF_1989 = 104116;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1990
        /// </summary>
        public const int PE_GCS_ITRF_1990 = 104117;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1991
        /// </summary>
        public const int PE_GCS_ITRF_1991 = 104118;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1992
        /// </summary>
        public const int PE_GCS_ITRF_1992 = 104119;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1993
        /// </summary>
        public const int PE_GCS_ITRF_1993 = 104120;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1994
        /// </summary>
        public const int PE_GCS_ITRF_1994 = 104121;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1996
        /// </summary>
        public const int PE_GCS_ITRF_1996 = 104122;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_1997
        /// </summary>
        public const int PE_GCS_ITRF_1997 = 104123;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_2000
        /// </summary>
        public const int PE_GCS_ITRF_2000 = 104124;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_OBSERV_METEOR_1965
        /// </summary>
        public const int PE_GCS_OBSERV_METEOR_1965 = 104126;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ROMA_1940
        /// </summary>
        public const int PE_GCS_ROMA_1940 = 104127;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SPHERE_EMEP
        /// </summary>
        public const int PE_GCS_SPHERE_EMEP = 104128;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_EUREF_FIN
        /// </summary>
        public const int PE_GCS_EUREF_FIN = 104129;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_JORDAN
        /// </summary>
        public const int PE_GCS_JORDAN = 104130;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_D48
        /// </summary>
        public const int PE_GCS_D48 = 104131;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MONREF_1997
        /// </summary>
        public const int PE_GCS_MONREF_1997 = 104134;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MSK_1942
        /// </summary>
        public const int PE_GCS_MSK_1942 = 104135;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_1875_GRAD
        /// </summary>
        public const int PE_GCS_VOIROL_1875_GRAD = 104139;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_1879_GRAD
        /// </summary>
        public const int PE_GCS_VOIROL_1879_GRAD = 104140;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CGRS_1993
        /// </summary>
        public const int PE_GCS_CGRS_1993 = 104141;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_2011
        /// </summary>
        public const int PE_GCS_NAD_1983_2011 = 104145;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_SPHERE_WGS_1984_MAJOR_AUXILIARY
        /// </summary>
        public const int PE_GCS_SPHERE_WGS_1984_MAJOR_AUXILIARY = 104199;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_CORS96
        /// </summary>
        public const int PE_GCS_NAD_1983_CORS96 = 104223;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NEPAL_NAGARKOT
        /// </summary>
        public const int PE_GCS_NEPAL_NAGARKOT = 104256;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_2008
        /// </summary>
        public const int PE_GCS_ITRF_2008 = 104257;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ETRF_1989
        /// </summary>
        public const int PE_GCS_ETRF_1989 = 104258;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_PACP00
        /// </summary>
        public const int PE_GCS_NAD_1983_PACP00 = 104259;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_MARP00
        /// </summary>
        public const int PE_GCS_NAD_1983_MARP00 = 104260;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_MERCHICH_DEGREE
        /// </summary>
        public const int PE_GCS_MERCHICH_DEGREE = 104261;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_UNIFIE_1960_DEGREE
        /// </summary>
        public const int PE_GCS_VOIROL_UNIFIE_1960_DEGREE = 104305;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ANOKA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ANOKA = 104700;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_BECKER
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_BECKER = 104701;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_BELTRAMI_N
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_BELTRAMI_N = 104702;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_BELTRAMI_S
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_BELTRAMI_S = 104703;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_BENTON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_BENTON = 104704;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_BIG_STONE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_BIG_STONE = 104705;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_BLUE_EARTH
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_BLUE_EARTH = 104706;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_BROWN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_BROWN = 104707;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_CARLTON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_CARLTON = 104708;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_CARVER
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_CARVER = 104709;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_CASS_N
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_CASS_N = 104710;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_CASS_S
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_CASS_S = 104711;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_CHIPPEWA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_CHIPPEWA = 104712;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_CHISAGO
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_CHISAGO = 104713;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_COOK_N
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_COOK_N = 104714;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_COOK_S
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_COOK_S = 104715;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_COTTONWOOD
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_COTTONWOOD = 104716;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_CROW_WING
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_CROW_WING = 104717;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_DAKOTA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_DAKOTA = 104718;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_DODGE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_DODGE = 104719;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_DOUGLAS
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_DOUGLAS = 104720;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_FARIBAULT
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_FARIBAULT = 104721;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_FILLMORE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_FILLMORE = 104722;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_FREEBORN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_FREEBORN = 104723;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_GOODHUE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_GOODHUE = 104724;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_GRANT
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_GRANT = 104725;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_HENNEPIN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_HENNEPIN = 104726;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_HOUSTON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_HOUSTON = 104727;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ISANTI
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ISANTI = 104728;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ITASCA_N
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ITASCA_N = 104729;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ITASCA_S
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ITASCA_S = 104730;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_JACKSON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_JACKSON = 104731;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_KANABEC
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_KANABEC = 104732;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_KANDIYOHI
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_KANDIYOHI = 104733;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_KITTSON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_KITTSON = 104734;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_KOOCHICHING
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_KOOCHICHING = 104735;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_LAC_QUI_PARLE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_LAC_QUI_PARLE = 104736;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_LAKE_OF_THE_WOODS_N
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_LAKE_OF_THE_WOODS_N = 104737;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_LAKE_OF_THE_WOODS_S
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_LAKE_OF_THE_WOODS_S = 104738;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_LE_SUEUR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_LE_SUEUR = 104739;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_LINCOLN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_LINCOLN = 104740;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_LYON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_LYON = 104741;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_MCLEOD
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_MCLEOD = 104742;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_MAHNOMEN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_MAHNOMEN = 104743;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_MARSHALL
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_MARSHALL = 104744;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_MARTIN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_MARTIN = 104745;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_MEEKER
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_MEEKER = 104746;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_MORRISON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_MORRISON = 104747;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_MOWER
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_MOWER = 104748;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_MURRAY
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_MURRAY = 104749;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_NICOLLET
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_NICOLLET = 104750;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_NOBLES
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_NOBLES = 104751;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_NORMAN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_NORMAN = 104752;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_OLMSTED
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_OLMSTED = 104753;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_OTTERTAIL
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_OTTERTAIL = 104754;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_PENNINGTON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_PENNINGTON = 104755;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_PINE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_PINE = 104756;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_PIPESTONE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_PIPESTONE = 104757;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_POLK
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_POLK = 104758;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_POPE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_POPE = 104759;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_RAMSEY
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_RAMSEY = 104760;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_RED_LAKE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_RED_LAKE = 104761;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_REDWOOD
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_REDWOOD = 104762;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_RENVILLE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_RENVILLE = 104763;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_RICE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_RICE = 104764;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ROCK
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ROCK = 104765;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ROSEAU
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ROSEAU = 104766;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ST_LOUIS_N
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ST_LOUIS_N = 104767;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ST_LOUIS_C
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ST_LOUIS_C = 104768;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ST_LOUIS_S
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ST_LOUIS_S = 104769;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_SCOTT
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_SCOTT = 104770;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_SHERBURNE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_SHERBURNE = 104771;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_SIBLEY
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_SIBLEY = 104772;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_STEARNS
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_STEARNS = 104773;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_STEELE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_STEELE = 104774;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_STEVENS
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_STEVENS = 104775;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_SWIFT
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_SWIFT = 104776;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_TODD
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_TODD = 104777;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_TRAVERSE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_TRAVERSE = 104778;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_WABASHA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_WABASHA = 104779;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_WADENA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_WADENA = 104780;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_WASECA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_WASECA = 104781;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_WATONWAN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_WATONWAN = 104782;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_WINONA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_WINONA = 104783;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_WRIGHT
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_WRIGHT = 104784;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_YELLOW_MEDICINE
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_YELLOW_MEDICINE = 104785;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_MN_ST_LOUIS
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_MN_ST_LOUIS = 104786;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_AD
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_AD = 104800;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_AL
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_AL = 104801;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_BA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_BA = 104802;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_BF
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_BF = 104803;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_BR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_BR = 104804;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_BU
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_BU = 104805;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_BN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_BN = 104806;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_CL
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_CL = 104807;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_CP
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_CP = 104808;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_CK
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_CK = 104809;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_CO
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_CO = 104810;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_CR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_CR = 104811;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_DN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_DN = 104812;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_DD
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_DD = 104813;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_DR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_DR = 104814;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_DG
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_DG = 104815;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_DU
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_DU = 104816;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_EC
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_EC = 104817;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_FN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_FN = 104818;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_FL
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_FL = 104819;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_FR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_FR = 104820;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_GT
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_GT = 104821;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_GR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_GR = 104822;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_GL
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_GL = 104823;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_IA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_IA = 104824;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_IR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_IR = 104825;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_JA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_JA = 104826;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_JF
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_JF = 104827;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_JN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_JN = 104828;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_KN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_KN = 104829;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_KW
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_KW = 104830;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_LC
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_LC = 104831;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_LF
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_LF = 104832;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_LG
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_LG = 104833;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_LN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_LN = 104834;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_MT
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_MT = 104835;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_MA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_MA = 104836;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_MN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_MN = 104837;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_MQ
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_MQ = 104838;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_ME
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_ME = 104839;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_MW
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_MW = 104840;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_MR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_MR = 104841;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_OC
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_OC = 104842;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_ON
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_ON = 104843;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_OG
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_OG = 104844;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_OZ
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_OZ = 104845;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_PP
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_PP = 104846;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_PC
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_PC = 104847;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_PK
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_PK = 104848;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_PT
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_PT = 104849;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_PR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_PR = 104850;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_RA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_RA = 104851;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_RC
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_RC = 104852;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_RK
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_RK = 104853;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_RS
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_RS = 104854;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_SC
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_SC = 104855;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_SK
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_SK = 104856;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_SW
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_SW = 104857;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_SH
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_SH = 104858;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_SG
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_SG = 104859;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_TA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_TA = 104860;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_TR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_TR = 104861;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_VR
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_VR = 104862;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_VI
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_VI = 104863;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_WW
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_WW = 104864;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_WB
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_WB = 104865;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_WA
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_WA = 104866;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_WK
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_WK = 104867;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_WP
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_WP = 104868;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_WS
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_WS = 104869;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_WN
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_WN = 104870;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_HARN_ADJ_WI_WD
        /// </summary>
        public const int PE_GCS_NAD_1983_HARN_ADJ_WI_WD = 104871;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_ITRF_2005
        /// </summary>
        public const int PE_GCS_ITRF_2005 = 104896;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_MERCURY_2000
        /// </summary>
        public const int PE_GCS_XT_MERCURY_2000 = 104900;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_VENUS_1985
        /// </summary>
        public const int PE_GCS_XT_VENUS_1985 = 104901;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_VENUS_2000
        /// </summary>
        public const int PE_GCS_XT_VENUS_2000 = 104902;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_MOON_2000
        /// </summary>
        public const int PE_GCS_XT_MOON_2000 = 104903;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_MARS_1979
        /// </summary>
        public const int PE_GCS_XT_MARS_1979 = 104904;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_MARS_2000
        /// </summary>
        public const int PE_GCS_XT_MARS_2000 = 104905;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_DEIMOS_2000
        /// </summary>
        public const int PE_GCS_XT_DEIMOS_2000 = 104906;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PHOBOS_2000
        /// </summary>
        public const int PE_GCS_XT_PHOBOS_2000 = 104907;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_JUPITER_2000
        /// </summary>
        public const int PE_GCS_XT_JUPITER_2000 = 104908;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_ADRASTEA_2000
        /// </summary>
        public const int PE_GCS_XT_ADRASTEA_2000 = 104909;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_AMALTHEA_2000
        /// </summary>
        public const int PE_GCS_XT_AMALTHEA_2000 = 104910;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_ANANKE_2000
        /// </summary>
        public const int PE_GCS_XT_ANANKE_2000 = 104911;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_CALLISTO_2000
        /// </summary>
        public const int PE_GCS_XT_CALLISTO_2000 = 104912;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_CARME_2000
        /// </summary>
        public const int PE_GCS_XT_CARME_2000 = 104913;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_ELARA_2000
        /// </summary>
        public const int PE_GCS_XT_ELARA_2000 = 104914;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_EUROPA_2000
        /// </summary>
        public const int PE_GCS_XT_EUROPA_2000 = 104915;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_GANYMEDE_2000
        /// </summary>
        public const int PE_GCS_XT_GANYMEDE_2000 = 104916;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_HIMALIA_2000
        /// </summary>
        public const int PE_GCS_XT_HIMALIA_2000 = 104917;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_IO_2000
        /// </summary>
        public const int PE_GCS_XT_IO_2000 = 104918;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_LEDA_2000
        /// </summary>
        public const int PE_GCS_XT_LEDA_2000 = 104919;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_LYSITHEA_2000
        /// </summary>
        public const int PE_GCS_XT_LYSITHEA_2000 = 104920;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_METIS_2000
        /// </summary>
        public const int PE_GCS_XT_METIS_2000 = 104921;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PASIPHAE_2000
        /// </summary>
        public const int PE_GCS_XT_PASIPHAE_2000 = 104922;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_SINOPE_2000
        /// </summary>
        public const int PE_GCS_XT_SINOPE_2000 = 104923;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_THEBE_2000
        /// </summary>
        public const int PE_GCS_XT_THEBE_2000 = 104924;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_SATURN_2000
        /// </summary>
        public const int PE_GCS_XT_SATURN_2000 = 104925;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_ATLAS_2000
        /// </summary>
        public const int PE_GCS_XT_ATLAS_2000 = 104926;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_CALYPSO_2000
        /// </summary>
        public const int PE_GCS_XT_CALYPSO_2000 = 104927;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_DIONE_2000
        /// </summary>
        public const int PE_GCS_XT_DIONE_2000 = 104928;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_ENCELADUS_2000
        /// </summary>
        public const int PE_GCS_XT_ENCELADUS_2000 = 104929;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_EPIMETHEUS_2000
        /// </summary>
        public const int PE_GCS_XT_EPIMETHEUS_2000 = 104930;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_HELENE_2000
        /// </summary>
        public const int PE_GCS_XT_HELENE_2000 = 104931;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_HYPERION_2000
        /// </summary>
        public const int PE_GCS_XT_HYPERION_2000 = 104932;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_IAPETUS_2000
        /// </summary>
        public const int PE_GCS_XT_IAPETUS_2000 = 104933;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_JANUS_2000
        /// </summary>
        public const int PE_GCS_XT_JANUS_2000 = 104934;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_MIMAS_2000
        /// </summary>
        public const int PE_GCS_XT_MIMAS_2000 = 104935;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PAN_2000
        /// </summary>
        public const int PE_GCS_XT_PAN_2000 = 104936;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PANDORA_2000
        /// </summary>
        public const int PE_GCS_XT_PANDORA_2000 = 104937;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PHOEBE_2000
        /// </summary>
        public const int PE_GCS_XT_PHOEBE_2000 = 104938;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PROMETHEUS_2000
        /// </summary>
        public const int PE_GCS_XT_PROMETHEUS_2000 = 104939;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_RHEA_2000
        /// </summary>
        public const int PE_GCS_XT_RHEA_2000 = 104940;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_TELESTO_2000
        /// </summary>
        public const int PE_GCS_XT_TELESTO_2000 = 104941;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_TETHYS_2000
        /// </summary>
        public const int PE_GCS_XT_TETHYS_2000 = 104942;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_TITAN_2000
        /// </summary>
        public const int PE_GCS_XT_TITAN_2000 = 104943;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_URANUS_2000
        /// </summary>
        public const int PE_GCS_XT_URANUS_2000 = 104944;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_ARIEL_2000
        /// </summary>
        public const int PE_GCS_XT_ARIEL_2000 = 104945;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_BELINDA_2000
        /// </summary>
        public const int PE_GCS_XT_BELINDA_2000 = 104946;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_BIANCA_2000
        /// </summary>
        public const int PE_GCS_XT_BIANCA_2000 = 104947;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_CORDELIA_2000
        /// </summary>
        public const int PE_GCS_XT_CORDELIA_2000 = 104948;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_CRESSIDA_2000
        /// </summary>
        public const int PE_GCS_XT_CRESSIDA_2000 = 104949;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_DESDEMONA_2000
        /// </summary>
        public const int PE_GCS_XT_DESDEMONA_2000 = 104950;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_JULIET_2000
        /// </summary>
        public const int PE_GCS_XT_JULIET_2000 = 104951;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_MIRANDA_2000
        /// </summary>
        public const int PE_GCS_XT_MIRANDA_2000 = 104952;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_OBERON_2000
        /// </summary>
        public const int PE_GCS_XT_OBERON_2000 = 104953;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_OPHELIA_2000
        /// </summary>
        public const int PE_GCS_XT_OPHELIA_2000 = 104954;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PORTIA_2000
        /// </summary>
        public const int PE_GCS_XT_PORTIA_2000 = 104955;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PUCK_2000
        /// </summary>
        public const int PE_GCS_XT_PUCK_2000 = 104956;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_ROSALIND_2000
        /// </summary>
        public const int PE_GCS_XT_ROSALIND_2000 = 104957;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_TITANIA_2000
        /// </summary>
        public const int PE_GCS_XT_TITANIA_2000 = 104958;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_UMBRIEL_2000
        /// </summary>
        public const int PE_GCS_XT_UMBRIEL_2000 = 104959;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_NEPTUNE_2000
        /// </summary>
        public const int PE_GCS_XT_NEPTUNE_2000 = 104960;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_DESPINA_2000
        /// </summary>
        public const int PE_GCS_XT_DESPINA_2000 = 104961;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_GALATEA_2000
        /// </summary>
        public const int PE_GCS_XT_GALATEA_2000 = 104962;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_LARISSA_2000
        /// </summary>
        public const int PE_GCS_XT_LARISSA_2000 = 104963;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_NAIAD_2000
        /// </summary>
        public const int PE_GCS_XT_NAIAD_2000 = 104964;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_NEREID_2000
        /// </summary>
        public const int PE_GCS_XT_NEREID_2000 = 104965;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PROTEUS_2000
        /// </summary>
        public const int PE_GCS_XT_PROTEUS_2000 = 104966;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_THALASSA_2000
        /// </summary>
        public const int PE_GCS_XT_THALASSA_2000 = 104967;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_TRITON_2000
        /// </summary>
        public const int PE_GCS_XT_TRITON_2000 = 104968;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_PLUTO_2000
        /// </summary>
        public const int PE_GCS_XT_PLUTO_2000 = 104969;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_XT_CHARON_2000
        /// </summary>
        public const int PE_GCS_XT_CHARON_2000 = 104970;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_DABOLA
        /// </summary>
        public const int PE_GCS_DABOLA = 4155;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_CARTHAGE_DEGREE
        /// </summary>
        public const int PE_GCS_CARTHAGE_DEGREE = 4223;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_VOIROL_1875_DEGREE
        /// </summary>
        public const int PE_GCS_VOIROL_1875_DEGREE = 4304;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_NAD_1983_CSRS98
        /// </summary>
        public const int PE_GCS_NAD_1983_CSRS98 = 4617;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TAHITI
        /// </summary>
        public const int PE_GCS_TAHITI = 4628;
        /// <summary>
        /// Geographic coordinate system code for PE_GCS_TAHAA
        /// </summary>
        public const int PE_GCS_TAHAA = 4629;
    }
}
