/*
 * Holds the vertical coordinate system class, plus the records, constants and methods that support
 * vertical datums and height transformations. The supporting pieces are a builtin datum row that
 * turns into a factory object, integer codes for vertical datums, and an entry describing a chain
 * of geographic transformations. It also has a registry of vertical transformation methods and two
 * such methods, a constant height offset and a geoid grid lookup. Each method is exposed as a
 * static vector that binds its forward, inverse, constants and defaults delegates. The geoid
 * method either decodes preloaded constant arrays or opens a named grid file, reads its fixed
 * header through PeVtmGEOIDHdr, hands the header to PeVtm.std_transform and then closes the file.
 * PeVertcs is built from arguments or from parsed text, with parameters kept in sixteen slots
 * chosen by their PeParmList index, and it supports deep clone, Delete, equality, string output
 * and unit conversion.
 */
using System;
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /// <summary>
    /// A builtin table row for a datum, holding its code, its name and the code of its spheroid;
    /// toObj turns the row into a factory datum object.
    /// </summary>
    internal class PeDBbuiltinDatum : PeDBbuiltinObject
    {
        /// <summary>
        /// Spheroid code, not a spheroid object; toObj copies it unchanged into the factory
        /// object's macro spheroid field.
        /// </summary>
        internal int mSpheroid;

        internal PeDBbuiltinDatum(int code, string name, int spheroid)
        {
            mCode = code;
            mName = name;
            mSpheroid = spheroid;
        }

        internal override PeFactoryObj toObj()
        {
            PeFactoryObjDatum datum = new PeFactoryObjDatum();
            // The authority name and version come from the code range that contains mCode, looked
            // up with the fixed selector 32, so the header's code carries the authority of that
            // range.
            PeFactoryCodeRangeEntry range = PeFactoryCodeRanges.getRange(32, mCode);

            datum.mHdr.setName(mName);
            datum.mHdr.setCode(mCode, range.getAuthName(), range.getAuthVersion());
            datum.mMacroSpheroid = mSpheroid;

            return datum;
        }
    }

}

namespace ESRI.ArcGIS.PE
{
    using Macros = ESRI.ArcGIS.PE.PeMacros;

    /// <summary>
    /// Public integer codes for vertical datums; they are plain constants, so lookups by value do
    /// not depend on their order in this list.
    /// </summary>
    public class PeVDatumDefs
    {
        public const int PE_VERTD_MSL = 5100;			/* mean sea level */
        public const int PE_VERTD_OD_NEWLYN = 5101;		/* such as EPSG:5701; Ordnance Datum of Newlyn (England and Wales only) */
        public const int PE_VERTD_NGVD_1929 = 5102;		/* National Geodetic Vertical Datum of 1929*/
        public const int PE_VERTD_NAVD_1988 = 5103;		/* North American Vertical Datum of 1988*/
        public const int PE_VERTD_YELLOW_SEA_1956 = 5104;
        public const int PE_VERTD_BALTIC_SEA = 5105;
        public const int PE_VERTD_CASPIAN_SEA = 5106;
        public const int PE_VERTD_NAP = 5109;			/* such as EPSG:5709; Normaal Amsterdams Peil*/
        public const int PE_VERTD_OOSTENDE = 5110;		/* such as EPSG:5710; Oostendse Waterpassing*/
        public const int PE_VERTD_AHD = 5111;		/* Australian Height Datum*/
        public const int PE_VERTD_AHD_TASMANIA = 5112;	/* Australian Height Datum - Tasmania*/
        public const int PE_VERTD_SEA_LEVEL = 5113;		/* local mean sea level*/
        public const int PE_VERTD_CGVD_1928 = 5114;		/* such as EPSG:5114, Canadian Geodetic Vertical Datum 1928*/
        public const int PE_VERTD_PIRAEUS_HARBOUR_1986 = 5115;	/*Hellenic Datum*/
        public const int PE_VERTD_HELSINKI_1960 = 5116;
        public const int PE_VERTD_RH70 = 5117;
        public const int PE_VERTD_NGF_LALLEMAND = 5118;
        public const int PE_VERTD_NGF_IGN69 = 5119;
        public const int PE_VERTD_NGF_IGN78 = 5120;
        public const int PE_VERTD_MAPUTO = 5121;
        public const int PE_VERTD_JAPAN_STD_LEVEL_DATUM_1949 = 5122;
        public const int PE_VERTD_PDO_HEIGHT_DATUM_1993 = 5123;
        public const int PE_VERTD_FAHUD_HEIGHT_DATUM = 5124;	/* such as EPSG:5124 Fahud Height Datum FHD-47 */
        public const int PE_VERTD_HA_TIEN_1960 = 5125;		/* such as EPSG:5125 Ha Tien Height Datum 1960 */
        public const int PE_VERTD_HON_DAU_1992 = 5126;		/* such as EPSG:5126 Hon Dau 1992 */
        public const int PE_VERTD_LN_1902 = 5127;
        public const int PE_VERTD_LHN95 = 5128;
        public const int PE_VERTD_EVRF_2000 = 5129;
        public const int PE_VERTD_MALIN_HEAD = 5130;
        public const int PE_VERTD_BELFAST = 5131;
        public const int PE_VERTD_DANSK_NORMAL_NUL = 5132;
        public const int PE_VERTD_AIOC_1995 = 5133;		/* such as EPSG:5133 AIOC 1995 */
        public const int PE_VERTD_BLACK_SEA = 5134;		/* such as EPSG:5134 Black Sea */
        public const int PE_VERTD_HONG_KONG_PRINCIPAL_DATUM = 5135;
        public const int PE_VERTD_HONG_KONG_CHART_DATUM = 5136;
        public const int PE_VERTD_YELLOW_SEA_1985 = 5137;
        public const int PE_VERTD_OD_NEWLYN_ORKNEY_ISLES = 5138;
        public const int PE_VERTD_FAIR_ISLE = 5139;
        public const int PE_VERTD_LERWICK = 5140;
        public const int PE_VERTD_FOULA = 5141;
        public const int PE_VERTD_SULE_SKERRY = 5142;
        public const int PE_VERTD_NORTH_RONA = 5143;
        public const int PE_VERTD_STORNOWAY = 5144;
        public const int PE_VERTD_ST_KILDA = 5145;
        public const int PE_VERTD_FLANNAN_ISLES = 5146;
        public const int PE_VERTD_ST_MARYS = 5147;
        public const int PE_VERTD_DOUGLAS = 5148;
        public const int PE_VERTD_FAO = 5149;           /* Food and Agriculture Organization */
        public const int PE_VERTD_BANDAR_ABBAS = 5150;
        public const int PE_VERTD_NGNC = 5151;
        public const int PE_VERTD_POOLBEG = 5152;
        public const int PE_VERTD_NGG_1977 = 5153;
        public const int PE_VERTD_IGN_1987 = 5154;
        public const int PE_VERTD_IGN_1988 = 5155;
        public const int PE_VERTD_IGN_1989 = 5156;
        public const int PE_VERTD_AUCKLAND = 5157;
        public const int PE_VERTD_BLUFF = 5158;
        public const int PE_VERTD_DUNEDIN = 5159;
        public const int PE_VERTD_GISBORNE = 5160;
        public const int PE_VERTD_LYTTLETON = 5161;
        public const int PE_VERTD_MOTURIKI = 5162;
        public const int PE_VERTD_NAPIER = 5163;
        public const int PE_VERTD_NELSON = 5164;
        public const int PE_VERTD_ONE_TREE_POINT = 5165;
        public const int PE_VERTD_TARARU = 5166;
        public const int PE_VERTD_TARANAKI = 5167;
        public const int PE_VERTD_WELLINGTON = 5168;
        public const int PE_VERTD_CHATHAM_ISLAND = 5169;
        public const int PE_VERTD_STEWART_ISLAND = 5170;
        /// <summary>
        /// Codes in the 1000s range are interleaved with the 5100s here; the position of a constant
        /// in the list has no effect on its value.
        /// </summary>
        public const int PE_VERTD_EGM2008_GEOID = 1027;/* such as EPSG:1027, EGM2008 geoid heights referenced to ellipsoidal (geodetic) coordinates */
        public const int PE_VERTD_FAO_1979 = 1028;
        public const int PE_VERTD_N2000 = 1030;
        public const int PE_VERTD_NZVD_2009 = 1039;
        public const int PE_VERTD_DUNEDIN_BLUFF_1960 = 1040;
        public const int PE_VERTD_INCHEON = 1049;
        public const int PE_VERTD_TRIESTE = 1050;
        public const int PE_VERTD_GENOA = 1051;
        public const int PE_VERTD_SRI_LANKA_VERTICAL_DATUM = 1054;
        public const int PE_VERTD_FAROE_ISLANDS_VR_2009 = 1059;/* such as EPSG:1059, Faroe Islands Vertical Reference 2009 */
        public const int PE_VERTD_EGM96_GEOID = 5171; /* such as EPSG:5171, EGM96 geoid heights referenced to ellipsoidal (geodetic) coordinates */
        public const int PE_VERTD_NG_L = 5172;		/*such as EPSG:5172 NG_L (Baku)*/
        public const int PE_VERTD_ANTALYA = 5173;
        public const int PE_VERTD_NN54 = 5174;
        public const int PE_VERTD_DURRES = 5175;
        public const int PE_VERTD_GHA = 5176;
        public const int PE_VERTD_NVN99 = 5177;
        public const int PE_VERTD_CASCAIS = 5178;
        public const int PE_VERTD_CONSTANTA = 5179;
        public const int PE_VERTD_ALICANTE = 5180;
        public const int PE_VERTD_DHHN92 = 5181;
        public const int PE_VERTD_DHHN85 = 5182;
        public const int PE_VERTD_SNN76 = 5183;
        public const int PE_VERTD_BALTIC_1982 = 5184;	/*see also 5185*/
        public const int PE_VERTD_BALTIC_1980 = 5185;	/*see also 5184*/
        public const int PE_VERTD_KUWAIT_PWD = 5186;
        public const int PE_VERTD_KOC_WELL_DATUM = 5187;
        public const int PE_VERTD_KOC_CONSTRUCTION_DATUM = 5188;
        public const int PE_VERTD_NGC_1948 = 5189;
        public const int PE_VERTD_DANGER_1950 = 5190;
        public const int PE_VERTD_MAYOTTE_1950 = 5191;
        public const int PE_VERTD_MARTINIQUE_1955 = 5192;
        public const int PE_VERTD_GUADELOUPE_1951 = 5193;
        public const int PE_VERTD_LAGOS_1955 = 5194;
        public const int PE_VERTD_NGPF = 5195;		/* such as EPSG:5195, French Polynesia */
        public const int PE_VERTD_IGN_1966 = 5196;	/* such as EPSG:5196, NW France */
        public const int PE_VERTD_MOOREA_SAU_1981 = 5197;
        public const int PE_VERTD_RAIATEA_SAU_2001 = 5198;
        public const int PE_VERTD_MAUPITI_SAU_2001 = 5199;
        public const int PE_VERTD_HUAHINE_SAU_2001 = 5200;
        public const int PE_VERTD_TAHAA_SAU_2001 = 5201;
        public const int PE_VERTD_BORA_BORA_SAU_2001 = 5202;
        public const int PE_VERTD_EGM84_GEOID = 5203;
        public const int PE_VERTD_IGLD_1955 = 5204;
        public const int PE_VERTD_IGLD_1985 = 5205;
        public const int PE_VERTD_DANSK_VERT_REF_1990 = 5206;
        public const int PE_VERTD_CROATIAN_VRS_1971 = 5207; /* such as EPSG:5207, Croatian Vertical Reference System 1971 */
        /// <summary>
        /// This value is 5215 although it sits between 5207 and 5208.
        /// </summary>
        public const int PE_VERTD_EUROPEAN_VRF_2007 = 5215;
        public const int PE_VERTD_RH2000 = 5208;
        public const int PE_VERTD_RH1900 = 5209;
        public const int PE_VERTD_IGN_1988_LS = 5210; /* such as EPSG:5210, Luxembourg 1988 [sondeo] */
        public const int PE_VERTD_IGN_1988_MG = 5211; /* such as EPSG:5211, Belgium 1988 [mareografico] */
        public const int PE_VERTD_IGN_1992_LD = 5212; /* such as EPSG:5212, Luxembourg 1992 [diff] */
        public const int PE_VERTD_IGN_1988_SB = 5213; /* such as EPSG:5213, Belgium 1988 [sondeo] */
        public const int PE_VERTD_IGN_1988_SM = 5214; /* such as EPSG:5214, France 1988 [sondeo] */
        public const int PE_VERTD_WGS_1984_GEOID = 105100; /* such as EPSG:105100 WGS_1984_GEOID user defined vertical grid with CRS of WGS 1984 */
        /// <summary>
        /// Same value as PE_VERTD_NGF_LALLEMAND, so the two names can be used interchangeably and
        /// compare equal.
        /// </summary>
        public const int PE_VERTD_NGF_LALLE = 5118;
    }

    /// <summary>
    /// One candidate chain of geographic transformations: m_steps transformations, each stored with
    /// a direction in m_entries, along with an intersect mode, a percent and an accuracy. The
    /// fields are set only from inside the assembly; outside code reads them through the getters.
    /// </summary>
    public class PeGTlistExtendedEntry
    {
        /// <summary>
        /// clone and Delete index m_entries from 0 to m_steps - 1 without checking its length, so
        /// m_entries must hold at least m_steps non-null entries whenever m_steps is above zero.
        /// </summary>
        internal int m_steps;
        internal int m_intersect_mode;
        internal double m_percent;
        internal double m_accuracy;
        internal PeGTlistExtendedGTs[] m_entries;

        internal PeGTlistExtendedEntry()
        {
            m_steps = 0;
            m_intersect_mode = 0;
            m_percent = 0;
            m_accuracy = 0;
            m_entries = null;
        }

        /// <summary>
        /// Deep copy: every step's PeGeogtran is cloned, so the copy owns its transformations and
        /// can be Deleted without affecting the source.
        /// </summary>
        internal PeGTlistExtendedEntry clone()
        {
            PeGTlistExtendedEntry src = this;
            PeGTlistExtendedEntry dest = null;

            if (src != null)
            {
                dest = new PeGTlistExtendedEntry();

                dest.m_steps = src.m_steps;
                dest.m_intersect_mode = src.m_intersect_mode;
                dest.m_percent = src.m_percent;
                dest.m_accuracy = src.m_accuracy;

                // The new array is sized exactly m_steps, so a source with zero steps and a null
                // array yields an empty array rather than null.
                dest.m_entries = new PeGTlistExtendedGTs[dest.m_steps];

                for (int i = 0; i < dest.m_steps; i++)
                {
                    dest.m_entries[i] = new PeGTlistExtendedGTs();
                    // Each source step must have a non-null m_geogtran, because it is cloned here
                    // without a check.
                    dest.m_entries[i].m_geogtran = (PeGeogtran)src.m_entries[i].m_geogtran.clone();
                    dest.m_entries[i].m_direction = src.m_entries[i].m_direction;
                }
            }

            return dest;
        }

        /// <summary>
        /// Calls Delete on each step's transformation and then drops the array. Afterwards
        /// getEntries returns null, but m_steps keeps its old count.
        /// </summary>
        public void Delete()
        {
            PeGTlistExtendedEntry src = this;
            if (src != null)
            {
                for (int i = 0; i < src.m_steps; i++)
                {
                    src.m_entries[i].m_geogtran.Delete();
                    src.m_entries[i].m_geogtran = null;
                }
                src.m_entries = null;
                src = null;
            }
        }

        /// <summary>
        /// Deletes every entry of the array in turn; a null list does nothing, but a null element
        /// inside a non-null list is dereferenced.
        /// </summary>
        public static void Delete(PeGTlistExtendedEntry[] list)
        {
            if (list != null)
            {
                for (int i = 0; i < list.Length; i++)
                {
                    list[i].Delete();
                }
            }
            list = null;
        }

        public int getSteps()
        {
            return m_steps;
        }

        public int getIntersectMode()
        {
            return m_intersect_mode;
        }

        public double getPercent()
        {
            return m_percent;
        }

        public double getAccuracy()
        {
            return m_accuracy;
        }

        public PeGTlistExtendedGTs[] getEntries()
        {
            return m_entries;
        }
    }

    /// <summary>
    /// Static registry of the vertical transformation methods, in a fixed order, with nine entries.
    /// Each element is the static vector of a method class; C# runs that class's static initializer
    /// before the field is read, so the entries are already built when this array is filled.
    /// </summary>
    internal class PeVTMethListTable
    {
        internal static PeVTMethListEntry[] mList =  {
                                                     PeVtmVTGridFile.vector,
                                                     PeVtmVerticalOffset.vector,
                                                     PeVtmVerticalOffsetandSlope.vector,
                                                     PeVtmVERTCON.vector,
                                                     PeVtmEGM96.vector,
                                                     PeVtmGEOID.vector,
                                                     PeVtmEGM96NaturalSpline.vector,
                                                     PeVtmEGM84.vector,
                                                     PeVtmEGM84NaturalSpline.vector
                                                 };
    }

    /// <summary>
    /// The parameter synonym list is a zero-length array, so getList never returns null, and any
    /// search over it finds no synonym.
    /// </summary>
    public class PeParameterSyns
    {
        private static PeSynonymEntry[] list = new PeSynonymEntry[0];

        public static PeSynonymEntry[] getList()
        {
            return list;
        }
    }

    /// <summary>
    /// Vertical transformation that shifts each height by a constant taken from parm[0]; it needs
    /// no grid data.
    /// </summary>
    internal class PeVtmVerticalOffset
    {
        /// <summary>
        /// The constants delegate is null because this method loads nothing from a file; the
        /// defaults delegate fills the single parameter slot it relies on.
        /// </summary>
        internal static PeVTMethListEntry vector = new PeVTMethListEntry(129616, "ESRI", "10.1.0", "Vertical_Offset",
                                                                            new PeVTMethodFunction(forward),
                                                                            new PeVTMethodFunction(inverse),
                                                                            null,
                                                                            new PeVTDefaultsFunction(defaults)
                                                                            );

        /// <summary>
        /// Updates the first n entries of h in place. Only parm[0], the two axis directions, the
        /// direction flag, n and h take part; coord and the other arguments are left untouched.
        /// </summary>
        private static int transform(double[] sph,
                                        double unit_factor,
                                        double longitude,
                                        double axis1_direction,
                                        double axis2_direction,
                                        double[] parm,
                                        string dataset_name,
                                        int[] iconst,
                                        float[] fconst,
                                        double[] dconst,
                                        int transform_direction,        /* 0 = forward, 1 = inverse */
                                        int n,
                                        double[,] coord,
                                        double[] h)
        {
            // Although the local is named scale, it is added to the height rather than multiplied.
            double scale = parm[0];

            int count = 0;

            // Forward flips the height by axis1, adds the offset, then flips by axis2; inverse
            // undoes this in reverse order. Example: h=10, axis1=1, axis2=-1, parm[0]=5 gives
            // forward (10+5)*-1 = -15, and inverse (-15*-1 - 5)*1 = 10.
            for (int i = 0; i < n; i++)
            {
                switch (transform_direction)
                {
                    case 0: // forward                          
                        h[i] = (h[i] * axis1_direction + scale) * axis2_direction;

                        count++;
                        break;
                    case 1: // inverse
                        h[i] = (h[i] * axis2_direction - scale) * axis1_direction;
                        count++;
                        break;

                    // Any direction other than 0 or 1 leaves h unchanged and adds nothing to
                    // count.
                    default:
                        break;
                }
            }
            // Returns how many heights were changed: n for a valid direction, and 0 for an invalid
            // direction or when n is zero or negative.
            return count;
        }

        /// <summary>
        /// Forward entry point bound into the vector; it runs transform with direction 0.
        /// </summary>
        internal static int forward(double[] sph,
                                       double unit_factor,
                                       double longitude,
                                       double axis1_direction,
                                       double axis2_direction,
                                       double[] parm,
                                       string dataset_name,
                                       int[] iconst,
                                       float[] fconst,
                                       double[] dconst,
                                       int n,
                                       double[,] coord,
                                       double[] h)
        {
            return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name,
                            iconst, fconst, dconst, 0, n, coord, h);
        }

        /// <summary>
        /// Inverse entry point bound into the vector; it runs transform with direction 1.
        /// </summary>
        internal static int inverse(double[] sph,
                                    double unit_factor,
                                    double longitude,
                                    double axis1_direction,
                                    double axis2_direction,
                                    double[] parm,
                                    string dataset_name,
                                    int[] iconst,
                                    float[] fconst,
                                    double[] dconst,
                                    int n,
                                    double[,] coord,
                                    double[] h)
        {
            return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name,
                            iconst, fconst, dconst, 1, n, coord, h);
        }

        /// <summary>
        /// Puts the parameter found under code 100060 into slot 0, so parms needs at least one
        /// element; it returns 1.
        /// </summary>
        internal static int defaults(PeParameter[] parms)
        {
            parms[0] = PeParmList.getParameter(100060);

            return 1;
        }
    }

    /// <summary>
    /// Geoid-grid vertical transformation; both directions use interp 1, which the parameter
    /// comment below marks as natural spline.
    /// </summary>
    internal class PeVtmGEOID
    {
        internal static PeVTMethListEntry vector = new PeVTMethListEntry(129665, "ESRI", "10.1.0", "GEOID",
                                                                       new PeVTMethodFunction(forward),
                                                                       new PeVTMethodFunction(inverse),
                                                                       new PeVTConstFunction(constants),
                                                                       new PeVTDefaultsFunction(defaults)
                                                                       );

        /// <summary>
        /// Takes its header from one of two sources, either the preloaded constant arrays or the
        /// grid file named by dataset_name. It returns the count from PeVtm.std_transform, or 0
        /// when the header cannot be built or the file cannot be opened.
        /// </summary>
        private static int transform(double[] sph,
                                        double unit_factor,
                                        double longitude,
                                        double axis1_direction,
                                        double axis2_direction,
                                        double[] parm,
                                        string dataset_name,
                                        int[] iconst,
                                        float[] fconst,
                                        double[] dconst,
                                        int transform_direction,        /* 0 = forward, 1 = inverse */
                                        int interp,                      /* 0 = bilin, 1 = natural spline */
                                        int n,
                                        double[,] coord,
                                        double[] h)
        {
            PeVtmHdr hdr = new PeVtmHdr();

            int count = 0;

            // All three constant arrays must be present to use them; if any one is null, the
            // method falls back to the file even when the others are set.
            if (iconst != null && fconst != null && dconst != null)
            {
                // A result of 0 from from_data means the header was decoded; on any other result
                // count stays 0 and no heights change.
                if (hdr.from_data(iconst, fconst, dconst) == 0)
                {
                    count = PeVtm.std_transform(hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction,
                                                transform_direction, n, coord, h);
                }
            }

            else if ((PeVtmGEOIDHdr.file_open(hdr, dataset_name) == 0))
            {
                /* From here, can't just return, otherwise we leave file open */
                if (PeVtmGEOIDHdr.from_file(hdr, 0) == 0)
                {
                    count = PeVtm.std_transform(hdr, interp, unit_factor, longitude, axis1_direction, axis2_direction,
                                                transform_direction, n, coord, h);
                }
                // Reached whether or not the header read succeeded, so an opened file is closed on
                // both outcomes.
                hdr.close();
            }
            return count;
        }

        internal static int forward(double[] sph,
                                       double unit_factor,
                                       double longitude,
                                       double axis1_direction,
                                       double axis2_direction,
                                       double[] parm,
                                       string dataset_name,
                                       int[] iconst,
                                       float[] fconst,
                                       double[] dconst,
                                       int n,
                                       double[,] coord,
                                       double[] h)
        {
            // Forward entry point: direction 0, interpolation 1.
            return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name,
                            iconst, fconst, dconst, 0, 1, n, coord, h);
        }

        internal static int inverse(double[] sph,
                                    double unit_factor,
                                    double longitude,
                                    double axis1_direction,
                                    double axis2_direction,
                                    double[] parm,
                                    string dataset_name,
                                    int[] iconst,
                                    float[] fconst,
                                    double[] dconst,
                                    int n,
                                    double[,] coord,
                                    double[] h)
        {
            // Inverse entry point: direction 1, interpolation 1.
            return transform(sph, unit_factor, longitude, axis1_direction, axis2_direction, parm, dataset_name,
                            iconst, fconst, dconst, 1, 1, n, coord, h);
        }
        /// <summary>
        /// Opens the named grid, reads its header and builds PeConstants through
        /// hdr.std_load_constants. It returns null if the name is empty, the path cannot be
        /// resolved, the open fails or the header cannot be read; the file is closed whenever it
        /// was opened.
        /// </summary>
        internal static PeConstants constants(string dataset_name)
        {
            PeConstants result = null;
            PeVtmHdr hdr = new PeVtmHdr();

            if (hdr != null && PeVtmGEOIDHdr.file_open(hdr, dataset_name) == 0)
            {
                if (PeVtmGEOIDHdr.from_file(hdr, 0) == 0)
                {
                    result = hdr.std_load_constants();
                }
                hdr.close();
            }

            return result;
        }

        /// <summary>
        /// Puts the parameter found under code 100047 into slot 15, so parms must have at least 16
        /// elements; it returns 1.
        /// </summary>
        internal static int defaults(PeParameter[] parms)
        {
            parms[15] = PeParmList.getParameter(100047);

            return 1;
        }
    }

    /// <summary>
    /// Locates geoid grid files and fills a PeVtmHdr from their fixed-size header.
    /// </summary>
    internal class PeVtmGEOIDHdr
    {
        private const int INT_FIELD_SIZE = 4;
        private const int FLOAT_FIELD_SIZE = 4;
        private const int DOUBLE_FIELD_SIZE = 8;

        /// <summary>
        /// Header size is 4 doubles plus 3 ints, that is 32 + 12 = 44 bytes, matching the seven
        /// fields that from_file reads.
        /// </summary>
        private const int GEOID_HDR_SIZE = (DOUBLE_FIELD_SIZE * 4 + INT_FIELD_SIZE * 3);

        private const String GEOID_SUBDIR = "geoid";
        private const String GEOID_EXT = "bin";

        /// <summary>
        /// Returns -1 for a null or empty name or an unresolved path. Otherwise it resolves the
        /// path from the "vertical" area, the geoid subdirectory, the name and the bin extension,
        /// and returns hdr.open's result; callers treat 0 as success.
        /// </summary>
        internal static int file_open(PeVtmHdr hdr, string dataset_name)
        {
            if (dataset_name == null || (dataset_name.Length == 0))
            {
                return -1;
            }

            //
            // Open and read file described by pathname
            //
            string pathname = PeDataHome.getPath("vertical", GEOID_SUBDIR, dataset_name, GEOID_EXT);
            if (pathname == null)
            {
                return -1;
            }

            return hdr.open(pathname);
        }

        /// <summary>
        /// Reads the seven header fields in order (lat0, lon0, dlat, dlon, then nrows, ncols,
        /// byteflip) from hdr.rfp, so file_open must have succeeded first. An IOException returns
        /// -1 before hdr is touched; other exceptions are not caught here. The type argument ends
        /// up in hdr.file_type.
        /// </summary>
        internal static int from_file(PeVtmHdr hdr, int type)
        {
            //
            // Read header fields from file.
            //
            double lat0, lon0, dlat, dlon;
            int nrows, ncols, byteflip;
            try
            {
                lat0 = hdr.rfp.ReadDouble();
                lon0 = hdr.rfp.ReadDouble();
                dlat = hdr.rfp.ReadDouble();
                dlon = hdr.rfp.ReadDouble();
                nrows = hdr.rfp.ReadInt32();
                ncols = hdr.rfp.ReadInt32();
                byteflip = hdr.rfp.ReadInt32();
            }
            catch (System.IO.IOException)
            {
                return -1;
            }

            //
            // File is made up of doubles, but check anyway.
            //
            bool get_byteswapping = false;

            // A byteflip value above 10 marks the header as being in the opposite byte order. For
            // example, a stored 1 read in the other order appears as 16777216. The six geometry
            // fields are then swapped, but byteflip itself is not.
            if (byteflip > 10)
            {
                get_byteswapping = true;
                lat0 = PeSwap.pe_swap8_dbl(lat0);
                lon0 = PeSwap.pe_swap8_dbl(lon0);
                dlat = PeSwap.pe_swap8_dbl(dlat);
                dlon = PeSwap.pe_swap8_dbl(dlon);
                nrows = PeSwap.pe_swap4_int(nrows);
                ncols = PeSwap.pe_swap4_int(ncols);
            }

            //
            // Calculate reclen and extents.
            //
            default_hdr(hdr, type);          /* Sets to known state.*/
            hdr.ncols = ncols;
            hdr.nrows = nrows;
            // One float per column, so a row is ncols * 4 bytes; for example, 1441 columns give
            // 5764 bytes.
            hdr.reclen = (ncols * FLOAT_FIELD_SIZE);
            hdr.qbyteflip = get_byteswapping;
            hdr.lonmin = lon0;
            // Extents are measured to the last grid node, hence the factor ncols - 1. For example,
            // lon0=-180, dlon=0.25 and ncols=1441 give lonmax=180 and a central meridian cm=0.
            hdr.lonmax = lon0 + dlon * (ncols - 1);
            hdr.latmin = lat0;
            hdr.latmax = lat0 + dlat * (nrows - 1);
            hdr.delta_lon = dlon;
            hdr.delta_lat = dlat;
            hdr.cm = (hdr.lonmax + hdr.lonmin) / 2;
            return 0;
        }

        /// <summary>
        /// Puts hdr into a known state: no values loaded, a 44-byte header, a 4-byte left pad,
        /// scale 1.0, 9999.0 marking empty cells, and "geoid" as info. A null hdr is ignored.
        /// </summary>
        internal static void default_hdr(PeVtmHdr hdr, int type)
        {
            if (hdr != null)
            {
                hdr.pathname = "";
                hdr.info = GEOID_SUBDIR;
                hdr.fvals = null;
                hdr.ncols = 0;
                hdr.nrows = 0;
                hdr.hdrlen = GEOID_HDR_SIZE;
                hdr.reclen = 0;
                hdr.qbyteflip = false;
                hdr.is_std = false;
                hdr.l_pad = FLOAT_FIELD_SIZE;
                hdr.r_pad = 0;
                hdr.file_type = type;
                hdr.lat_dir = 1;
                hdr.mode = 1;
                hdr.version = 0;
                hdr.reserved = 0;
                hdr.lonmin = 0.0;
                hdr.lonmax = 0.0;
                hdr.latmin = 0.0;
                hdr.latmax = 0.0;
                hdr.delta_lon = 0.0;
                hdr.delta_lat = 0.0;
                hdr.scale = 1.0;
                hdr.cm = 0.0;
                hdr.empty = 9999.0;
            }
        }
    }

    /// <summary>
    /// Vertical coordinate system: a name held in the header, a horizontal or vertical datum, up to
    /// sixteen parameters indexed by their PeParmList slot, a linear unit, and an optional
    /// authority and metadata. The object owns these members; clone copies them and Delete releases
    /// them.
    /// </summary>
    public class PeVertcs : PeObject
    {
        private PeAuthority mAuthority;
        private PeMetadata mMetadata;
        private PeHVDatum mHVDatum;
        private PeParameter[] mParameters;
        private PeLinunit mLinunit;

        /// <summary>
        /// Shared reset used by the constructors and before parse; the header is created with type
        /// code 8 and every member starts as null.
        /// </summary>
        private void init()
        {
            mHdr = new PeHeader(8);
            mAuthority = null;
            mMetadata = null;
            mHVDatum = null;
            mParameters = null;
            mLinunit = null;
        }

        internal PeVertcs()
        {
            init();
        }

        /// <summary>
        /// The name must be shorter than 80 characters (79 passes) and may be null; the datum, the
        /// unit and the parameters array are required. The name goes through the vertcs synonym
        /// list and the status becomes 1. The arguments are stored by reference, not copied. clone,
        /// Delete, isEqual and toString index 16 parameter slots, so the array should have at least
        /// 16 elements.
        /// </summary>
        public PeVertcs(String name, PeHVDatum hvdatum, PeParameter[] parameters, PeLinunit linunit)
        {
            if (name != null && name.Length >= 80)
                throw new PeProjectionException("PeVertcs()", 354, name);

            if (hvdatum == null)
                throw new PeProjectionException("PeVertcs()", 337);

            if (linunit == null)
                throw new PeProjectionException("PeVertcs()", 323);

            if (parameters == null)
                throw new PeProjectionException("PeVertcs()", 330);

            init();

            mHdr.setName(PeSynonym.lookup(name, PeVertcsSyns.getList()));
            mHdr.setStatus(1);

            mAuthority = null;
            mHVDatum = hvdatum;
            mParameters = parameters;
            mLinunit = linunit;
        }

        /*
         * This routine will return null on error.
         */
        public static PeVertcs fromArgs(String name, PeHVDatum hvdatum, PeParameter[] parameters, PeLinunit linunit)
        {
            // Any PeProjectionException thrown by the constructor becomes a null result; other
            // exceptions still propagate.
            PeVertcs result = null;
            try
            {
                result = new PeVertcs(name, hvdatum, parameters, linunit);
            }
            catch (PeProjectionException)
            {
                result = null;
            }
            return result;
        }

        /*
         * This routine will return null on error.
         */
        public static PeVertcs fromString(String str)
        {
            // A null string is turned into a PeProjectionException so that it ends up as a null
            // result. If tokenizing with the "vertcs" root returns nonzero, no object is built and
            // the result stays null.
            PeVertcs result = null;
            try
            {
                if (str == null)
                    throw new PeProjectionException("PeVertcs.fromString()", 456);

                PeTokenList list = new PeTokenList();
                if (list.parse(str, "vertcs") == 0)
                {
                    result = new PeVertcs();
                    result.parse(list, 0);
                    list.Delete();
                }
            }
            catch (PeProjectionException)
            {
                result = null;
            }
            return result;
        }

        /*----------------------------------------------------------------------------------*/
        /*
         * Polymorphics inherited from PeObject
         */

        /*
         * Duplicates a vertcs complete with dynamic members.
         */
        public override PeObject clone()
        {
            // Deep copy: authority and metadata may be null and stay null, while the datum and the
            // unit are cloned unconditionally. All 16 parameter slots are copied as clones or
            // nulls.
            PeVertcs result = new PeVertcs();
            result.mHdr = (mHdr.clone());
            result.mAuthority = (mAuthority == null) ? null : (PeAuthority)mAuthority.clone();
            result.mMetadata = (mMetadata == null) ? null : (PeMetadata)mMetadata.clone();
            result.mHVDatum = (PeHVDatum)mHVDatum.clone();
            result.mLinunit = (PeLinunit)mLinunit.clone();

            result.mParameters = new PeParameter[16];
            for (int i = 0; i < 16; i++)
            {
                if (mParameters[i] == null)
                {
                    result.mParameters[i] = null;
                }
                else
                {
                    result.mParameters[i] = (PeParameter)mParameters[i].clone();
                }
            }

            return result;
        }

        /*
         * Frees all dynamic members of the vertcs.
         */
        public override void Delete()
        {
            // Releases the header first and then each member that is present, including every
            // parameter slot; afterwards mHdr is null and the object is no longer usable.
            mHdr.Delete();
            mHdr = null;
            if (mAuthority != null)
            {
                mAuthority.Delete();
            }
            mAuthority = null;
            if (mMetadata != null)
            {
                mMetadata.Delete();
            }
            mMetadata = null;
            if (mHVDatum != null)
            {
                mHVDatum.Delete();
            }
            mHVDatum = null;
            if (mLinunit != null)
            {
                mLinunit.Delete();
            }
            mLinunit = null;
            for (int i = 0; i < 16; i++)
            {
                if (mParameters[i] != null)
                {
                    mParameters[i].Delete();
                }
                mParameters[i] = null;
            }
        }

        /*
         * Compares to see if the passed object is an instance of a vertcs
         * and then applies the typed isEqual to the object.
         */
        public override bool isEqual(PeObject peobj)
        {
            // Delegates to the typed overload only when peobj is a PeVertcs; any other type gives
            // false.
            return (peobj != null && peobj is PeVertcs && isEqual((PeVertcs)peobj));
        }

        /*
         * isEqual function for vertical coordinate system objects
         */
        public bool isEqual(PeVertcs vertcs)
        {
            // First compares the 16 parameter slots, where presence must match and each present
            // pair must be equal. It then compares the name, the datum and the unit. Authority and
            // metadata are not part of equality; a null argument gives false.
            if (vertcs != null)
            {
                for (int i = 0; i < 16; i++)
                {
                    if ((mParameters[i] == null && vertcs.mParameters[i] != null) ||
                        (mParameters[i] != null && vertcs.mParameters[i] == null))
                        return false;

                    if ((mParameters[i] != null) && !mParameters[i].isEqual(vertcs.mParameters[i]))
                        return false;
                }

                return PeString.equals(getName(), vertcs.getName()) &&
                       mHVDatum.isEqual(vertcs.mHVDatum) &&
                       mLinunit.isEqual(vertcs.mLinunit);
            }
            return false;
        }

        public override String toString()
        {
            return toString(0);
        }

        /// <summary>
        /// Bit value 2 adds the authority and passes the mode through to nested parts unchanged.
        /// Bit value 1 adds the authority but clears the two low bits first, so nested parts are
        /// written without theirs. For example, mode 1 writes the children with mode 0, and mode 3
        /// keeps 3 because the bit 2 test comes first.
        /// </summary>
        public override String toString(int mode)
        {
            PeAuthority local_authority = null;
            int m = mode;

            if ((m & 2) != 0)
            {
                local_authority = getAuth();
            }
            else if ((m & 1) != 0)
            {
                local_authority = getAuth();
                m &= ~3;
            }

            // Output has the form VERTCS["name",datum,parameters...,unit,metadata,authority], with
            // the last two present only when set.
            String result = "vertcs".ToUpper() + "[\"" + getName() + "\"," +
                               mHVDatum.toString(m);

            // Parameters are written in slot order, not in the order they appeared in the parsed
            // text.
            for (int i = 0; i < 16; i++)
            {
                if (mParameters[i] != null)
                {
                    result = result + "," + mParameters[i].toString(m);
                }
            }

            result = result + "," + mLinunit.toString(m);

            if (mMetadata != null)
            {
                result = result + "," + mMetadata.toString(m);
            }

            if (local_authority != null)
            {
                result = result + "," + local_authority.toString(m);
            }

            result += "]";

            return result;
        }

        /*
         * The return value of this function must NOT be deallocated by the calling function.
         */
        public override PeAuthority getAuth()
        {
            // Lazily builds the authority from the header's code when that code is positive and
            // caches it. If construction fails, mAuthority stays null, so the next call tries
            // again; a code of zero or less gives null.
            if (mAuthority != null)
            {
                return mAuthority;
            }

            if (mHdr.getCode() > 0)
            {
                try
                {
                    mAuthority = new PeAuthority(mHdr);
                }
                catch (PeProjectionException)
                {
                    mAuthority = null;
                }
                return mAuthority;
            }

            return null;
        }

        public override void setAuth(PeAuthority authority)
        {
            // The previous authority is Deleted, and this object then owns the given one; passing
            // null clears it.
            if (mAuthority != null)
            {
                mAuthority.Delete();
            }
            mAuthority = authority;
        }

        public PeHVDatum getHVDatum()
        {
            return mHVDatum;
        }

        public PeParameter[] getParameters()
        {
            return mParameters;
        }

        public PeLinunit getUnit()
        {
            return mLinunit;
        }

        public PeMetadata getMetadata()
        {
            return mMetadata;
        }

        public void setMetadata(PeMetadata metadata)
        {
            // A null argument is ignored and the existing metadata is kept; otherwise the old
            // metadata is Deleted and the new one is owned.
            if (metadata != null)
            {
                if (mMetadata != null)
                {
                    mMetadata.Delete();
                }
                mMetadata = metadata;
            }
        }

        /*
         * Clone a vertical coordinate system changing the linear unit of measure as specified.
         * If "linunit" is null, no conversion occurs, but a vertical coordinate system is still
         * returned.  If a new linunit with a different unit factor is given, a new vertical
         * coordinate system is returned.  If the conversion from old to new cannot be handled,
         * null is returned.
         *
         * NOTE: This performs a clone by value on the dynamic members, so the dynamic members
         *       do NOT point to the original dynamic members (i.e. linunit, parameters)
         *       of the original PeVertcs object.
         */
        public PeVertcs cloneAlterUnit(PeLinunit linunit)
        {
            // Returns null when the name is null or empty, whatever the unit. A null linunit, or a
            // unit with an equal factor by PE_EQ, gives a plain clone. Otherwise the listed
            // parameter slots are rescaled by old factor divided by new factor and a new object is
            // built.
            int i;
            bool convert = false;
            double old_unit_factor, new_unit_factor;
            double factor = 0.0;
            double value;

            string name;
            PeLinunit new_linunit;
            PeHVDatum new_hvdatum;
            PeVertcs new_projcs = null;
            PeParameter[] new_parms = new PeParameter[16];

            // parm_count and parm_index list the slots holding linear values to rescale; here that
            // is only slot 0.
            int parm_count = 1;
            int[] parm_index = new int[1] { 0 };

            if (getName() != null && getName().Length > 0)
            {
                try
                {
                    if (linunit == null)
                    {
                        // no new unit given, so simply return a clone

                        new_projcs = (PeVertcs)clone();
                        return new_projcs;
                    }

                    old_unit_factor = mLinunit.getUnitFactor();
                    new_unit_factor = linunit.getUnitFactor();

                    // A conversion is necessary only if the source and target unit factors
                    // are not equal.  The conversion factor is always the ratio of the unit factors.

                    if (Macros.PE_EQ(old_unit_factor, new_unit_factor) == false)
                    {
                        convert = true;
                        // Example: an old factor of 1.0 and a new factor of 0.3048 give about
                        // 3.28084, so a slot-0 value of 10 becomes about 32.8084.
                        factor = old_unit_factor / new_unit_factor;
                    }

                    if (convert == true)
                    {
                        // copy name and hvdatum
                        name = getName();
                        new_hvdatum = (PeHVDatum)mHVDatum.clone();

                        // deep copy of parameters
                        for (i = 0; i < 16; i++)
                        {
                            if (mParameters[i] != null)
                            {
                                new_parms[i] = (PeParameter)mParameters[i].clone(); // already zero'ed out in the constructors
                            }
                        }

                        // modify the converted parameters by the conversion factor
                        for (i = 0; i < parm_count; i++)
                        {
                            int index = parm_index[i];

                            // The check uses the source slot; new_parms[index] was cloned from it
                            // above, so it is non-null here too.
                            if (mParameters[index] != null)
                            {
                                value = mParameters[index].getValue() * factor;
                                new_parms[index].setValue(value);
                            }
                        }

                        // link in the new linunit reference
                        new_linunit = (PeLinunit)linunit.clone();

                        // Built through the public constructor, so the name goes through the
                        // synonym lookup again, the status becomes 1, and the authority and
                        // metadata are not carried over.
                        new_projcs = new PeVertcs(name, new_hvdatum, new_parms, new_linunit);
                    }
                    else
                    {
                        new_projcs = (PeVertcs)clone();
                    }
                }
                catch (PeProjectionException)
                {
                    new_projcs = null;
                }
            }

            return new_projcs;
        }

        /// <summary>
        /// Parses the vertcs subtree that starts at token start and returns the index just past it.
        /// Children are consumed one at a time, each child's parse returning the next index.
        /// Members are assigned only after every check passes, so a throw leaves this object in its
        /// init state; a successful parse sets the status to 2.
        /// </summary>
        internal int parse(PeTokenList tl, int start)
        {
            PeAuthority auth = null;
            PeMetadata metadata = null;
            PeHVDatum hvdatum = null;
            PeLinunit linunit = null;
            PeParameter[] parms = null;
            string name = null;
            int level;
            int end;
            int length;
            int i;
            int j = 0;

            if (start >= tl.getSize())
                throw new PeProjectionException("PeVertcs.parse()", 462, PeConvert.itoa(start));

            parms = new PeParameter[16];
            for (i = 0; i < 16; i++)
            {
                parms[i] = null;
            }

            level = tl.getLevel(start);

            i = start + 1;
            for (; i < tl.getSize(); ++i)
            {
                // The subtree ends at the first token at the starting level or shallower. For
                // example, levels [0 vertcs, 1 name, 1 vdatum, 2 …, 1 unit, 2 …, 0 next] put end
                // at "next".
                if (tl.getLevel(i) <= level) break;
            }
            end = i;
            length = end - start;

            // Fewer than two tokens means there is no name after the keyword.
            if (length < 2)
                throw new PeProjectionException("PeVertcs.parse()", 459);

            if (!PeString.equals(tl.getString(start), "vertcs"))
                throw new PeProjectionException("PeVertcs.parse()", 466, "vertcs");

            start++;
            // The name must be a direct child of the keyword, not a deeper token.
            if (tl.getLevel(start) > level + 1)
                throw new PeProjectionException("PeVertcs.parse()", 465);

            name = tl.getString(start);
            start++;

            for (i = start; i < end; i = j)
            {
                // Each child must be at least one level below the keyword.
                if (tl.getLevel(i) < level + 1)
                    throw new PeProjectionException("PeVertcs.parse()", 460);
                if (PeString.equals(tl.getString(i), "authority"))
                {
                    if (auth != null)
                        throw new PeProjectionException("PeVertcs.parse()", 403);
                    auth = new PeAuthority();
                    j = auth.parse(tl, i);
                }
                else if (PeString.equals(tl.getString(i), "metadata"))
                {
                    if (metadata != null)
                        throw new PeProjectionException("PeVertcs.parse()", 472);
                    metadata = new PeMetadata();
                    j = metadata.parse(tl, i);
                }
                else if (PeString.equals(tl.getString(i), "datum"))
                {
                    // datum and vdatum fill the same slot, so having both, or either one twice, is
                    // rejected.
                    if (hvdatum != null)
                        throw new PeProjectionException("PeVertcs.parse()", 408);
                    hvdatum = new PeDatum();
                    j = ((PeDatum)hvdatum).parse(tl, i);
                }
                else if (PeString.equals(tl.getString(i), "vdatum"))
                {
                    if (hvdatum != null)
                        throw new PeProjectionException("PeVertcs.parse()", 408);
                    hvdatum = new PeVDatum();
                    j = ((PeVDatum)hvdatum).parse(tl, i);
                }
                else if (PeString.equals(tl.getString(i), "unit") || PeString.equals(tl.getString(i), "linunit"))
                {
                    if (linunit != null)
                        throw new PeProjectionException("PeVertcs.parse()", 409);
                    linunit = new PeLinunit();
                    j = linunit.parse(tl, i);
                }
                else if (PeString.equals(tl.getString(i), "parameter"))
                {
                    PeParameter p = new PeParameter();
                    j = p.parse(tl, i);
                    String parm_name = p.getName();
                    // A parameter must be known to PeParmList and have the 8 bit set in its type.
                    // Its slot is the entry's mIndex, which must fall within 0 to 15, and a second
                    // parameter in the same slot is rejected.
                    PeParmListEntry pcslist = PeParmList.getEntry(parm_name);
                    if (pcslist == null)
                    {
                        throw new PeProjectionException("PeVertcs.parse()", 423);
                    }
                    if ((pcslist.mType & 8) == 0)
                    {
                        throw new PeProjectionException("PeVertcs.parse()", 424);
                    }
                    int index = pcslist.mIndex;
                    if (parms[index] != null)
                        throw new PeProjectionException("PeVertcs.parse()", 411, parm_name);
                    else
                        parms[index] = p;

                }
                else
                {
                    // An unrecognized keyword is skipped with its whole subtree, so j lands on the
                    // next sibling or on end.
                    for (j = i + 1; j < end; ++j)
                        if (tl.getLevel(j) <= tl.getLevel(i)) break;
                }
            }

            // The datum and the linear unit are required; the parameters, authority and metadata
            // are optional.
            if (hvdatum == null)
                throw new PeProjectionException("PeVertcs.parse()", 437);
            if (linunit == null)
                throw new PeProjectionException("PeVertcs.parse()", 438);

            mHdr.setName(PeSynonym.lookup(name, PeVertcsSyns.getList()));
            mHdr.setStatus(2);
            mAuthority = auth;
            mMetadata = metadata;
            mHVDatum = hvdatum;
            mLinunit = linunit;
            mParameters = parms;

            return end;
        }
    }
}
