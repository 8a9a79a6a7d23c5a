/*
 * Supplies a fixed table of PeDBbuiltinVertcs records, each built from six constructor arguments:
 * an integer code, a name, two more integer codes and two doubles. The table is created once, when
 * the class is first used, and getList hands out that same array without copying it, so every
 * caller reads the same instances. No filtering, sorting or lookup happens here. Whatever code
 * searches these rows depends on the order and the values written in the initializer. Editing a
 * row therefore changes what every caller of getList sees.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /// <summary>
    /// Static holder with no instance state. The initializer below is the only source of its rows,
    /// so adding or changing a record means editing that list. In most rows the fourth argument is
    /// 9001; the exceptions are 5614 with 9002, 5702 with 9003 and 5754 with 9095.
    /// </summary>
    class PeDBbuiltinVertcsDat
    {



        /// <summary>
        /// Rows run in strictly ascending order of their first argument, from 3855 up to 115702,
        /// with no repeats, so a new row should go where its first value fits to keep that order.
        /// The third argument may repeat. 5612 and 5705 share 5105, 5611 and 5706 share 5106, 5714
        /// and 5715 share 5100, and 5734 and 5797 share 5133; within each of these four pairs the
        /// last argument is 1.0 in one row and -1.0 in the other. 5614 and 5789 share 5187 and both
        /// carry -1.0. The fifth argument is 0.0 in every row.
        /// </summary>
        static PeDBbuiltinVertcs[] list = 
	{
		new PeDBbuiltinVertcs(3855, "EGM2008_Geoid", 1027, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(3886, "Fao_1979", 1028, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(3900, "N2000_height", 1030, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(4440, "NZVD2009_height", 1039, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(4458, "Dunedin_Bluff_1960_height", 1040, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5193, "Incheon_height", 1049, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5195, "Trieste_height", 1050, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5214, "Genoa_height", 1051, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5237, "SLVD_height", 1054, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5317, "FVR09_height", 1059, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5600, "NGPF", 5195, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5601, "IGN_1966", 5196, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5602, "Moorea_SAU_1981", 5197, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5603, "Raiatea_SAU_2001", 5198, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5604, "Maupiti_SAU_2001", 5199, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5605, "Huahine_SAU_2001", 5200, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5606, "Tahaa_SAU_2001", 5201, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5607, "Bora_Bora_SAU_2001", 5202, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5608, "IGLD_1955", 5204, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5609, "IGLD_1985", 5205, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5610, "HVRS_1971", 5207, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5611, "Caspian_height", 5106, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5612, "Baltic_depth", 5105, 9001, 0.0, -1.0),
		new PeDBbuiltinVertcs(5613, "RH2000", 5208, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5614, "KOC_WD_depth_ft", 5187, 9002, 0.0, -1.0),
		new PeDBbuiltinVertcs(5615, "RH1900", 5209, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5616, "IGN_1988_LS", 5210, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5617, "IGN_1988_MG", 5211, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5618, "IGN_1992_LD", 5212, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5619, "IGN_1988_SB", 5213, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5620, "IGN_1988_SM", 5214, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5621, "EVRF_2007", 5215, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5701, "Newlyn", 5101, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5702, "NGVD_1929", 5102, 9003, 0.0, 1.0),
		new PeDBbuiltinVertcs(5703, "NAVD_1988", 5103, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5705, "Baltic", 5105, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5706, "Caspian", 5106, 9001, 0.0, -1.0),
		new PeDBbuiltinVertcs(5709, "NAP", 5109, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5710, "Oostende", 5110, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5711, "AHD", 5111, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5712, "AHD_Tasmania", 5112, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5713, "CGVD_1928", 5114, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5714, "MSL_Height", 5100, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5715, "MSL_Depth", 5100, 9001, 0.0, -1.0),
		new PeDBbuiltinVertcs(5716, "Piraeus", 5115, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5717, "N60", 5116, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5718, "RH70", 5117, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5719, "NGF_Lallemand", 5118, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5720, "NGF_IGN69", 5119, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5721, "NGF_IGN78", 5120, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5722, "Maputo", 5121, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5723, "Japanese_Standard_Levelling_Datum_1949", 5122, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5724, "PDO_Height_Datum_1993", 5123, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5725, "Fahud_Height_Datum_1993", 5124, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5726, "Ha_Tien_1960", 5125, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5727, "Hon_Dau_1992", 5126, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5728, "LN_1902", 5127, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5729, "LHN95", 5128, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5730, "EVRS_2000", 5129, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5731, "Malin_Head", 5130, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5732, "Belfast", 5131, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5733, "Dansk_Normal_Nul", 5132, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5734, "AIOC95_Depth", 5133, 9001, 0.0, -1.0),
		new PeDBbuiltinVertcs(5735, "Black_Sea", 5134, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5736, "Yellow_Sea_1956", 5104, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5737, "Yellow_Sea_1985", 5137, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5738, "Hong_Kong_Principal_Datum", 5135, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5739, "Hong_Kong_Chart_Datum", 5136, 9001, 0.0, -1.0),
		new PeDBbuiltinVertcs(5740, "Newlyn_Orkney_Isles", 5138, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5741, "Fair_Isle", 5139, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5742, "Lerwick", 5140, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5743, "Foula", 5141, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5744, "Sule_Skerry", 5142, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5745, "North_Rona", 5143, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5746, "Stornoway", 5144, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5747, "St_Kilda", 5145, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5748, "Flannan_Isles", 5146, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5749, "St_Marys", 5147, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5750, "Douglas", 5148, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5751, "Fao", 5149, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5752, "Bandar_Abbas", 5150, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5753, "NGNC", 5151, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5754, "Poolbeg", 5152, 9095, 0.0, 1.0),
		new PeDBbuiltinVertcs(5755, "NGG_1977", 5153, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5756, "IGN_1987", 5154, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5757, "IGN_1988", 5155, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5758, "IGN_1989", 5156, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5759, "Auckland", 5157, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5760, "Bluff", 5158, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5761, "Dunedin", 5159, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5762, "Gisborne", 5160, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5763, "Lyttleton", 5161, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5764, "Moturiki", 5162, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5765, "Napier", 5163, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5766, "Nelson", 5164, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5767, "One_Tree_Point", 5165, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5768, "Tararu", 5166, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5769, "Taranaki", 5167, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5770, "Wellington", 5168, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5771, "Chatham_Island", 5169, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5772, "Stewart_Island", 5170, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5773, "EGM96_Geoid", 5171, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5774, "NG_L", 5172, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5775, "Antalya", 5173, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5776, "NN54", 5174, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5777, "Durres", 5175, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5778, "GHA", 5176, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5779, "NVN99", 5177, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5780, "Cascais", 5178, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5781, "Constanta", 5179, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5782, "Alicante", 5180, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5783, "DHHN92", 5181, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5784, "DHHN85", 5182, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5785, "SNN76", 5183, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5786, "Baltic_1982", 5184, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5787, "EOMA_1980", 5185, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5788, "Kuwait_PWD", 5186, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5789, "KOC_Well_Datum", 5187, 9001, 0.0, -1.0),
		new PeDBbuiltinVertcs(5790, "KOC_Construction_Datum", 5188, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5791, "NGC_1948", 5189, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5792, "Danger_1950", 5190, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5793, "Mayotte_1950", 5191, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5794, "Martinique_1955", 5192, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5795, "Guadeloupe_1951", 5193, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5796, "Lagos_1955", 5194, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5797, "AIOC95_Height", 5133, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5798, "EGM84_Geoid", 5203, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(5799, "DVR90", 5206, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(105700, "WGS_1984_Geoid", 105100, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(115700, "WGS_1984", 6326, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(115701, "ETRS_1989", 6258, 9001, 0.0, 1.0),
		new PeDBbuiltinVertcs(115702, "NAD_1983", 6269, 9001, 0.0, 1.0)
	};






        /// <summary>
        /// Returns the static array itself rather than a copy. An element replaced through the
        /// result stays replaced for every later caller, and so does any change made to a shared
        /// record instance. The last four rows use third arguments 105100, 6326, 6258 and 6269,
        /// outside the 1000 and 5000 ranges the other rows use, so code that assumes one range for
        /// that argument must allow for them.
        /// </summary>
        internal static PeDBbuiltinVertcs[] getList()
        {

            // The field initializer runs before any static method of the class is called, and
            // nothing in this class reassigns the field, so the reference returned here is the
            // array built above.
            return list;

        }
    }
}
