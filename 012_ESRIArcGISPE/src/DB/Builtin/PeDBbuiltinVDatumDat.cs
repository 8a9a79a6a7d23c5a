/*
 * Holds a fixed, in-memory table of vertical datums, each entry built from an integer code and a
 * name string, and hands it out through one static accessor. The static field initializer builds
 * the table before getList can first read it, so callers always receive the filled array rather
 * than null. Nothing here searches, sorts or filters the entries. Any lookup by code or by name is
 * left to whoever calls getList.
 */
namespace ESRI.ArcGIS.PE.DB.Builtin
{
	/// <summary>	  
	/// This file contains the lists of vertical datums by definition. 
	/// </summary>
	internal class PeDBbuiltinVDatumDat
	{
	  /// <summary>
	  /// Returns the array instance itself rather than a copy, so every caller shares the same
	  /// entries. If one caller writes into the returned array, for example by replacing an
	  /// element, every later caller of getList sees that change for the rest of the process.
	  /// </summary>
	  internal static PeDBbuiltinVDatum[] getList () 
	  {
		return list;
	  }
	  /// <summary>
	  /// The entries are listed in ascending order of their integer code, from 1027 up to 105100,
	  /// but the codes are not contiguous: 1028 is followed by 1030, and 5106 by 5109. A position
	  /// in the array therefore can't be computed from a code. For example, code 5100 sits at index
	  /// 10, because ten entries have lower codes (1027 through 1059), and not at 5100 minus 1027.
	  /// Code 105100 is the last entry, not the one after 5215. To add a datum, insert a new
	  /// PeDBbuiltinVDatum with its code and name; putting it at its place in code order keeps the
	  /// ascending pattern the list follows now. The comma after the last entry is allowed in a C#
	  /// array initializer, so entries can be appended without editing the line before.
	  /// </summary>
	  private static PeDBbuiltinVDatum[] list = 
	  {
		new PeDBbuiltinVDatum(1027, "EGM2008_Geoid"),
		new PeDBbuiltinVDatum(1028, "Fao_1979"),
		new PeDBbuiltinVDatum(1030, "N2000"),
		new PeDBbuiltinVDatum(1039, "New_Zealand_Vertical_Datum_2009"),
		new PeDBbuiltinVDatum(1040, "Dunedin_Bluff_1960"),
		new PeDBbuiltinVDatum(1049, "Incheon"),
		new PeDBbuiltinVDatum(1050, "Trieste"),
		new PeDBbuiltinVDatum(1051, "Genoa"),
		new PeDBbuiltinVDatum(1054, "Sri_Lanka_Vertical_Datum"),
		new PeDBbuiltinVDatum(1059, "Faroe_Islands_Vertical_Reference_2009"),
		new PeDBbuiltinVDatum(5100, "Mean_Sea_Level"),
		new PeDBbuiltinVDatum(5101, "Ordnance_Datum_Newlyn"),
		new PeDBbuiltinVDatum(5102, "National_Geodetic_Vertical_Datum_1929"),
		new PeDBbuiltinVDatum(5103, "North_American_Vertical_Datum_1988"),
		new PeDBbuiltinVDatum(5104, "Yellow_Sea_1956"),
		new PeDBbuiltinVDatum(5105, "Baltic_Sea"),
		new PeDBbuiltinVDatum(5106, "Caspian_Sea"),
		new PeDBbuiltinVDatum(5109, "Normaal_Amsterdams_Peil"),
		new PeDBbuiltinVDatum(5110, "Oostende"),
		new PeDBbuiltinVDatum(5111, "Australian_Height_Datum"),
		new PeDBbuiltinVDatum(5112, "Australian_Height_Datum_Tasmania"),
		new PeDBbuiltinVDatum(5113, "Sea_Level"),
		new PeDBbuiltinVDatum(5114, "Canadian_Geodetic_Vertical_Datum_of_1928"),
		new PeDBbuiltinVDatum(5115, "Piraeus_Harbour_1986"),
		new PeDBbuiltinVDatum(5116, "Helsinki_1960"),
		new PeDBbuiltinVDatum(5117, "Rikets_Hojdsystem_1970"),
		new PeDBbuiltinVDatum(5118, "Nivellement_General_de_la_France_Lallemand"),
		new PeDBbuiltinVDatum(5119, "Nivellement_General_de_la_France_IGN69"),
		new PeDBbuiltinVDatum(5120, "Nivellement_General_de_la_France_IGN78"),
		new PeDBbuiltinVDatum(5121, "Maputo"),
		new PeDBbuiltinVDatum(5122, "Japanese_Standard_Levelling_Datum_1949"),
		new PeDBbuiltinVDatum(5123, "PDO_Height_Datum_1993"),
		new PeDBbuiltinVDatum(5124, "Fahud_Height_Datum"),
		new PeDBbuiltinVDatum(5125, "Ha_Tien_1960"),
		new PeDBbuiltinVDatum(5126, "Hon_Dau_1992"),
		new PeDBbuiltinVDatum(5127, "Landesnivellement_1902"),
		new PeDBbuiltinVDatum(5128, "Landeshohennetz_1995"),
		new PeDBbuiltinVDatum(5129, "European_Vertical_Reference_Frame_2000"),
		new PeDBbuiltinVDatum(5130, "Malin_Head"),
		new PeDBbuiltinVDatum(5131, "Belfast"),
		new PeDBbuiltinVDatum(5132, "Dansk_Normal_Nul"),
		new PeDBbuiltinVDatum(5133, "AIOC_1995"),
		new PeDBbuiltinVDatum(5134, "Black_Sea"),
		new PeDBbuiltinVDatum(5135, "Hong_Kong_Principal_Datum"),
		new PeDBbuiltinVDatum(5136, "Hong_Kong_Chart_Datum"),
		new PeDBbuiltinVDatum(5137, "Yellow_Sea_1985"),
		new PeDBbuiltinVDatum(5138, "Ordnance_Datum_Newlyn_Orkney_Isles"),
		new PeDBbuiltinVDatum(5139, "Fair_Isle"),
		new PeDBbuiltinVDatum(5140, "Lerwick"),
		new PeDBbuiltinVDatum(5141, "Foula"),
		new PeDBbuiltinVDatum(5142, "Sule_Skerry"),
		new PeDBbuiltinVDatum(5143, "North_Rona"),
		new PeDBbuiltinVDatum(5144, "Stornoway"),
		new PeDBbuiltinVDatum(5145, "St_Kilda"),
		new PeDBbuiltinVDatum(5146, "Flannan_Isles"),
		new PeDBbuiltinVDatum(5147, "St_Marys"),
		new PeDBbuiltinVDatum(5148, "Douglas"),
		new PeDBbuiltinVDatum(5149, "Fao"),
		new PeDBbuiltinVDatum(5150, "Bandar_Abbas"),
		new PeDBbuiltinVDatum(5151, "Nivellement_General_de_Nouvelle_Caledonie"),
		new PeDBbuiltinVDatum(5152, "Poolbeg"),
		new PeDBbuiltinVDatum(5153, "Nivellement_General_Guyanais_1977"),
		new PeDBbuiltinVDatum(5154, "IGN_1987"),
		new PeDBbuiltinVDatum(5155, "IGN_1988"),
		new PeDBbuiltinVDatum(5156, "IGN_1989"),
		new PeDBbuiltinVDatum(5157, "Auckland"),
		new PeDBbuiltinVDatum(5158, "Bluff"),
		new PeDBbuiltinVDatum(5159, "Dunedin"),
		new PeDBbuiltinVDatum(5160, "Gisborne"),
		new PeDBbuiltinVDatum(5161, "Lyttleton"),
		new PeDBbuiltinVDatum(5162, "Moturiki"),
		new PeDBbuiltinVDatum(5163, "Napier"),
		new PeDBbuiltinVDatum(5164, "Nelson"),
		new PeDBbuiltinVDatum(5165, "One_Tree_Point"),
		new PeDBbuiltinVDatum(5166, "Tararu"),
		new PeDBbuiltinVDatum(5167, "Taranaki"),
		new PeDBbuiltinVDatum(5168, "Wellington"),
		new PeDBbuiltinVDatum(5169, "Chatham_Island"),
		new PeDBbuiltinVDatum(5170, "Stewart_Island"),
		new PeDBbuiltinVDatum(5171, "EGM96_Geoid"),
		new PeDBbuiltinVDatum(5172, "Nivellement_General_du_Luxembourg"),
		new PeDBbuiltinVDatum(5173, "Antalya"),
		new PeDBbuiltinVDatum(5174, "Norway_Normal_Nul_1954"),
		new PeDBbuiltinVDatum(5175, "Durres"),
		new PeDBbuiltinVDatum(5176, "Gebrauchshohen_Adria"),
		new PeDBbuiltinVDatum(5177, "National_Vertical_Network_1999"),
		new PeDBbuiltinVDatum(5178, "Cascais"),
		new PeDBbuiltinVDatum(5179, "Constanta"),
		new PeDBbuiltinVDatum(5180, "Alicante"),
		new PeDBbuiltinVDatum(5181, "Deutches_Haupthohennetz_1992"),
		new PeDBbuiltinVDatum(5182, "Deutches_Haupthohennetz_1985"),
		new PeDBbuiltinVDatum(5183, "SNN76"),
		new PeDBbuiltinVDatum(5184, "Baltic_1982"),
		new PeDBbuiltinVDatum(5185, "Baltic_1980"),
		new PeDBbuiltinVDatum(5186, "Kuwait_PWD"),
		new PeDBbuiltinVDatum(5187, "KOC_Well_Datum"),
		new PeDBbuiltinVDatum(5188, "KOC_Construction_Datum"),
		new PeDBbuiltinVDatum(5189, "Nivellement_General_de_la_Corse_1948"),
		new PeDBbuiltinVDatum(5190, "Danger_1950"),
		new PeDBbuiltinVDatum(5191, "Mayotte_1950"),
		new PeDBbuiltinVDatum(5192, "Martinique_1955"),
		new PeDBbuiltinVDatum(5193, "Guadeloupe_1951"),
		new PeDBbuiltinVDatum(5194, "Lagos_1955"),
		new PeDBbuiltinVDatum(5195, "Nivellement_General_de_Polynesie_Francaise"),
		new PeDBbuiltinVDatum(5196, "IGN_1966"),
		new PeDBbuiltinVDatum(5197, "Moorea_SAU_1981"),
		new PeDBbuiltinVDatum(5198, "Raiatea_SAU_2001"),
		new PeDBbuiltinVDatum(5199, "Maupiti_SAU_2001"),
		new PeDBbuiltinVDatum(5200, "Huahine_SAU_2001"),
		new PeDBbuiltinVDatum(5201, "Tahaa_SAU_2001"),
		new PeDBbuiltinVDatum(5202, "Bora_Bora_SAU_2001"),
		new PeDBbuiltinVDatum(5203, "EGM84_Geoid"),
		new PeDBbuiltinVDatum(5204, "International_Great_Lakes_Datum_1955"),
		new PeDBbuiltinVDatum(5205, "International_Great_Lakes_Datum_1985"),
		new PeDBbuiltinVDatum(5206, "Dansk_Vertical_Reference_1990"),
		new PeDBbuiltinVDatum(5207, "Croatian_Vertical_Reference_System_1971"),
		new PeDBbuiltinVDatum(5208, "Rikets_Hojdsystem_2000"),
		new PeDBbuiltinVDatum(5209, "Rikets_Hojdsystem_1900"),
		new PeDBbuiltinVDatum(5210, "IGN_1988_LS"),
		new PeDBbuiltinVDatum(5211, "IGN_1988_MG"),
		new PeDBbuiltinVDatum(5212, "IGN_1992_LD"),
		new PeDBbuiltinVDatum(5213, "IGN_1988_SB"),
		new PeDBbuiltinVDatum(5214, "IGN_1988_SM"),
		new PeDBbuiltinVDatum(5215, "European_Vertical_Reference_Frame_2007"),
		new PeDBbuiltinVDatum(105100, "WGS_1984_Geoid"),
	  };

	}
}
