/*
 * Converts between comma-separated text records and factory objects for metadata and linear-unit
 * entries, and holds fixed built-in tables of vertical transformations, combined
 * horizontal-and-vertical coordinate systems, and geoxyz definitions. Each load splits the line,
 * skips an optional leading keyword, checks the field count and the code macro's type mask, then
 * builds the object and sets its name, code (through PeDBobjeditUtils.setCode) and status (from
 * the database info). Each save casts the object back and writes the fields in the order load
 * reads them. Bit 2 of opts selects single-line or continued-line layout, and bit 4 drops the
 * keyword prefix. The builtin classes only expose their static arrays through getters.
 */
namespace ESRI.ArcGIS.PE.DB.Objedit
{
	 /// <summary>
	 /// Reads and writes one metadata record; load and save must agree on field positions, so a
	 /// change to one needs the same change to the other.
	 /// </summary>
	 internal class PeDBobjeditMetadata
	 {
	  /// <summary>
	  /// Returns null instead of throwing for a wrong field count, an unknown type name, or a code
	  /// macro whose type mask does not cover the parsed type; callers must treat null as a
	  /// rejected line.
	  /// </summary>
	  internal static ESRI.ArcGIS.PE.PeFactoryObj load( ESRI.ArcGIS.PE.PeDatabaseInfo db, string line)
	  {
	   string[] args = PeString.parseLine(line, ",");
	   // A leading "metadata" keyword shifts every field index by one, so the same parser accepts
	   // lines with and without the keyword.
	   int offset = 1;
	   if (!PeString.equals(args[0], "metadata"))
	   {
	    offset = 0;
	   }

	   // Exactly eleven data fields are required after any keyword: macro, type name, name, four
	   // extent values, prime meridian, factor, accuracy and area code. For example,
	   // "metadata,M,T,N,a,b,c,d,e,f,g,h" has 12 fields, so offset 1 gives the required 11 + 1.
	   if (args.Length != (11 + offset))
	   {
	    return null;
	   }

	   // Type name is the second data field; a result of 0 means the name was not recognized, and
	   // the record is dropped before any object is created.
	   int type = ESRI.ArcGIS.PE.PeUtils.nameToType(args[(1 + offset)]);
	   if (type == 0)
	   {
	    return null;
	   }

	   // macroToCode returns the code and writes a type mask into this holder as a second result;
	   // the holder must be created fresh, because only its val is read afterwards.
	   ESRI.ArcGIS.PE.PeInteger c_s__code_pack_parameter = new ESRI.ArcGIS.PE.PeInteger();
	   int code = ESRI.ArcGIS.PE.PeFactoryDefstring.macroToCode(c_s__code_pack_parameter, args[offset]);
	   // The mask is compared bitwise, so a macro that is valid for several types passes when any
	   // one of its bits matches the parsed type.
	   if ((c_s__code_pack_parameter.val & type) == 0)
	   {
	    return null;
	   }

	   string name = args[(2 + offset)];
	   ESRI.ArcGIS.PE.PeFactoryObjMetadata obj = new ESRI.ArcGIS.PE.PeFactoryObjMetadata();
	   obj.mHdr.setName(name);
	   // setCode receives the database and the parsed type along with the code, so code handling
	   // can depend on both.
	   ESRI.ArcGIS.PE.DB.Objedit.PeDBobjeditUtils.setCode(db, type, obj, code);
	   // Status comes from the database being loaded rather than from the line, so every record
	   // read from one database gets the same status.
	   obj.mHdr.setStatus(db.dbStatus);
	   obj.mType = type;
	   // The next four fields are read in a fixed order, Llon, Slat, Rlon, Nlat. Save writes them
	   // in the same order, which keeps a round trip stable.
	   obj.mLlon = PeConvert.atod(args[(3 + offset)]);
	   obj.mSlat = PeConvert.atod(args[(4 + offset)]);
	   obj.mRlon = PeConvert.atod(args[(5 + offset)]);
	   obj.mNlat = PeConvert.atod(args[(6 + offset)]);
	   obj.mPrimem = PeConvert.atod(args[(7 + offset)]);

	   obj.mFactor = PeConvert.atod(args[(8 + offset)]);
	   obj.mAccuracy = PeConvert.atod(args[(9 + offset)]);
	   // Area code is parsed as an integer, unlike the preceding fields, which are parsed as
	   // doubles.
	   obj.mAreacode = PeConvert.atoi(args[(10 + offset)]);
	   return obj;
	  }

	  /// <summary>
	  /// Serializes a metadata object to one record string. The cast throws InvalidCastException if
	  /// a different factory object type is passed.
	  /// </summary>
	  internal static string save(ESRI.ArcGIS.PE.PeFactoryObj obj, int opts)
	  {
	   ESRI.ArcGIS.PE.PeFactoryObjMetadata meta = (ESRI.ArcGIS.PE.PeFactoryObjMetadata)obj;
	   string s = "";

	   string sep;
	   string eol;
	   // With bit 2 of opts clear, fields are joined by ", " and the record ends with one newline.
	   // With it set, each separator ends in a backslash-newline plus indentation, and the record
	   // ends with a blank line.
	   if ((opts & 2) == 0)
	   {
		sep = ", ";
		eol = "\n";
	   }
	   else
	   {
		sep = ", \\\n   ";
		eol = "\n\n";
	   }

	   // Bit 4 of opts suppresses the keyword. The keyword is always followed by a plain ", ",
	   // even in continued-line layout, so it stays on the first line.
	   if ((opts & 4) == 0)
	   {
	    // The keyword is written uppercased, for example "METADATA, ".
	    s = s + "metadata".ToUpper() + ", ";
	   }

	   // The macro uses the header's own type, while the second field writes mType as a name. The
	   // name is wrapped in double quotes, and the numbers go through dtoa. With opts 0 the result
	   // looks like METADATA, macro, type, "name", then eight values, then the area code and a
	   // newline.
	   s = s
	   + ESRI.ArcGIS.PE.DB.Objedit.PeDBobjeditUtils.toMacro(meta.mHdr.getType(),
		meta.mHdr.getCode(),
		opts) + sep

	   + ESRI.ArcGIS.PE.PeUtils.typeToName(meta.mType) + sep

	   + "\"" + meta.mHdr.getName() + "\"" + sep

	   + PeConvert.dtoa(meta.mLlon) + sep
	   + PeConvert.dtoa(meta.mSlat) + sep
	   + PeConvert.dtoa(meta.mRlon) + sep
	   + PeConvert.dtoa(meta.mNlat) + sep
	   + PeConvert.dtoa(meta.mPrimem) + sep

	   + PeConvert.dtoa(meta.mFactor) + sep
	   + PeConvert.dtoa(meta.mAccuracy) + sep
	   + meta.mAreacode + eol;
	   return s;
	  }
	 }

	 /// <summary>
	 /// Reads and writes one linear-unit record, in a short form (macro, name, scale) or a long
	 /// form that adds display, plural, abbreviation and reference code.
	 /// </summary>
	 internal class PeDBobjeditLinunit
	 {
	  /// <summary>
	  /// Returns null for any field count other than the two accepted forms, for a macro whose mask
	  /// lacks the linear-unit bit, or for a scale that is not positive.
	  /// </summary>
	  internal static ESRI.ArcGIS.PE.PeFactoryObj load(ESRI.ArcGIS.PE.PeDatabaseInfo db, string line)
	  {
	   string[] args = PeString.parseLine(line, ",");
	   // Optional fields default to null and 0, so a short-form line produces a unit with no
	   // display, plural or abbreviation strings and reference code 0.
	   string display = null;
	   string plural = null;
	   string abbr = null;
	   string scale;
	   int refcode = 0;
	   int offset = 1;
	   // Same optional-keyword rule as the metadata loader: a leading "linunit" moves every field
	   // one position right.
	   if (PeString.equals(args[0], "linunit") == false)
	   {
	    offset = 0;
	   }

	   // Short form is three data fields. With the keyword, that is four fields in total, for
	   // example "linunit,M,Meter,1".
	   if (args.Length == 3 + offset)
	   {
	    scale = args[offset + 2];
	   }
	   else if (args.Length == 7 + offset)
	   {
	    scale = args[offset + 2];
	    display = args[offset + 3];
	    plural = args[offset + 4];
	    abbr = args[offset + 5];
	    refcode = PeConvert.atoi(args[offset + 6]);
	   }
	   else
	   {
		return null;
	   }

	   ESRI.ArcGIS.PE.PeInteger c_s__code_pack_parameter = new ESRI.ArcGIS.PE.PeInteger();
	   int code = ESRI.ArcGIS.PE.PeFactoryDefstring.macroToCode(c_s__code_pack_parameter, args[offset]);
	   // The type is fixed here rather than parsed from the line, so only the mask check against
	   // PE_TYPE_LINUNIT decides whether the macro fits.
	   if ((c_s__code_pack_parameter.val & PeDefs.PE_TYPE_LINUNIT) == 0)
	   {
	    return null;
	   }

	   string name = args[(1 + offset)];
	   double scale_val = PeConvert.atod(scale);
	   // A zero or negative scale is rejected, so every unit built here has a strictly positive
	   // factor.
	   if (scale_val <= 0.0)
	   {
	    return null;
	   }

	   ESRI.ArcGIS.PE.PeFactoryObjLinunit obj = new ESRI.ArcGIS.PE.PeFactoryObjLinunit();
	   obj.mHdr.setName(name);
	   // Code handling is passed the fixed linear-unit type, matching the type used in the mask
	   // check above.
	   ESRI.ArcGIS.PE.DB.Objedit.PeDBobjeditUtils.setCode(db, PeDefs.PE_TYPE_LINUNIT, obj, code);
	   obj.mHdr.setStatus(db.dbStatus);
	   obj.mDisplay = display;
	   obj.mPlural = plural;
	   obj.mAbbr = abbr;
	   obj.mFactor = scale_val;
	   obj.mRefcode = refcode;
	   return obj;
	  }

	  /// <summary>
	  /// Always writes the long seven-field form, whatever form the unit was loaded from. The cast
	  /// throws if the object is not a linear unit.
	  /// </summary>
	  internal static string save(ESRI.ArcGIS.PE.PeFactoryObj obj, int opts)
	  {
	   ESRI.ArcGIS.PE.PeFactoryObjLinunit unit = (ESRI.ArcGIS.PE.PeFactoryObjLinunit)obj;
	   string s = "";

	   string sep;
	   string eol;
	   // Layout bits match the metadata writer: bit 2 selects continued lines and bit 4 drops the
	   // keyword.
	   if ((opts & 2) == 0)
	   {
		sep = ", ";
		eol = "\n";
	   }
	   else
	   {
		sep = ", \\\n   ";
		eol = "\n\n";
	   }

	   if ((opts & 4) == 0)
	   {
	    s = s + "linunit".ToUpper() + ", ";
	   }

	   // A unit loaded from a short line is saved with the three strings as "" (C# concatenates
	   // null as empty) and reference code 0. So "Meter,1" comes back as the name, 1, "", "", "",
	   // 0. Loading that line again takes the long-form branch.
	   s = s
	   + ESRI.ArcGIS.PE.DB.Objedit.PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_LINUNIT,
		unit.mHdr.getCode(),
		opts) + sep

	   + "\"" + unit.mHdr.getName() + "\"" + sep

	   + PeConvert.dtoa(unit.mFactor) + sep
	   + "\"" + unit.mDisplay + "\"" + sep

	   + "\"" + unit.mPlural + "\"" + sep

	   + "\"" + unit.mAbbr + "\"" + sep
	   + unit.mRefcode + eol;
	   return s;
	  }
	 }
}

namespace ESRI.ArcGIS.PE.DB.Builtin
{
	 /// <summary>
	 /// Fixed table of built-in vertical transformations plus two flat parameter arrays. The
	 /// getters return the arrays themselves, not copies, so any change a caller makes to them is
	 /// seen by every other caller.
	 /// </summary>
	 internal class PeDBbuiltinVerttranDat
	 {
	  internal static ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran[] getList()
	  {
	   return list;
	  }

	  internal static int[] getPcodes()
	  {
	   return pcodes;
	  }

	  internal static double[] getPvalues()
	  {
	   return pvalues;
	  }

	  /// <summary>
	  /// Each entry has a code, a name, five integers, a dataset name or null, and two trailing
	  /// integers. Entries with a dataset name end in 0, 0. In the entries without one, the
	  /// second-to-last value grows by the previous entry's last value: 0 through 12 step by 1,
	  /// then 13, 18, 23 step by 5. Inserting or reordering entries therefore shifts every later
	  /// running value.
	  /// </summary>
	  private static ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran[] list = new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran[] { new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4441, "NZVD2009_To_One_Tree_Point_1", 0, 

		4440, 5767, 129616, null, 0, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4442, "NZVD2009_To_Auckland_1", 0, 4440, 5759, 

		129616, null, 1, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4443, "NZVD2009_To_Moturiki_1", 0, 4440, 5764, 

		129616, null, 2, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4444, "NZVD2009_To_Nelson_1", 0, 4440, 5766, 

		129616, null, 3, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4445, "NZVD2009_To_Gisborne_1", 0, 4440, 5762, 

		129616, null, 4, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4446, "NZVD2009_To_Napier_1", 0, 4440, 5765, 

		129616, null, 5, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4447, "NZVD2009_To_Taranaki_1", 0, 4440, 5769, 

		129616, null, 6, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4448, "NZVD2009_To_Wellington_1", 0, 4440, 5770, 

		129616, null, 7, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4449, "NZVD2009_To_Lyttleton_1", 0, 4440, 5763, 

		129616, null, 8, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4450, "NZVD2009_To_Dunedin_1", 0, 4440, 5761, 

		129616, null, 9, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4451, "NZVD2009_To_Bluff_1", 0, 4440, 5760, 

		129616, null, 10, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4452, "NZVD2009_To_Stewart_Island_1", 0, 

		4440, 5772, 129616, null, 11, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(4453, "NZVD2009_To_Dunedin_Bluff_1960_1", 

		0, 4440, 4458, 129616, null, 12, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5196, "HVRS_1971_Height_To_EVRS_2000_Height_1", 

		4258, 5610, 5730, 129657, null, 13, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5197, "HVRS_1971_Height_To_EVRF_2007_Height_1", 

		4258, 5610, 5621, 129657, null, 18, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5198, "Oostende_Height_To_EVRS_2000_Height_1", 

		4258, 5710, 5730, 129657, null, 23, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5199, "Oostende_Height_To_EVRF_2007_Height_1", 

		4258, 5710, 5621, 129657, null, 28, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5200, "Baltic_1982_Height_To_EVRF_2007_Height_1", 

		4258, 5786, 5621, 129657, null, 33, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5201, "Baltic_Height_To_EVRS_2000_Height_4", 

		4258, 5705, 5730, 129657, null, 38, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5202, "Baltic_Height_To_EVRF_2007_Height_1", 

		4258, 5705, 5621, 129657, null, 43, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5203, "Baltic_Height_To_EVRF_2007_Height_2", 

		4258, 5705, 5621, 129657, null, 48, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5204, "Baltic_Height_To_EVRF_2007_Height_3", 

		4258, 5705, 5621, 129657, null, 53, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5205, "Constanta_Height_To_EVRS_2000_Height_1", 

		4258, 5781, 5730, 129657, null, 58, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5206, "Constanta_Height_To_EVRF_2007_Height_1", 

		4258, 5781, 5621, 129657, null, 63, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5207, "LN_1902_Height_To_EVRF_2007_Height_1", 

		4258, 5728, 5621, 129657, null, 68, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5208, "RH2000_Height_To_EVRF_2007_Height_1", 

		4258, 5613, 5621, 129657, null, 73, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5209, "Baltic_Height_To_EVRS_2000_Height_5", 

		4258, 5705, 5730, 129657, null, 78, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5210, "Baltic_Height_To_EVRF_2007_Height_4", 

		4258, 5705, 5621, 129657, null, 83, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5211, "DHHN92_Height_To_EVRF_2007_Height_1", 

		4258, 5783, 5621, 129657, null, 88, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5212, "DHHN85_Height_To_EVRF_2007_Height_1", 

		4258, 5784, 5621, 129657, null, 93, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5213, "Genoa_Height_To_EVRS_2000_Height_1", 

		4258, 5214, 5730, 129657, null, 98, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5215, "Genoa_Height_To_EVRF_2007_Height_1", 

		4258, 5214, 5621, 129657, null, 103, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5216, "Genoa_Height_To_EVRS_2000_Height_2", 

		4258, 5214, 5730, 129657, null, 108, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5217, "Genoa_Height_To_EVRF_2007_Height_2", 

		4258, 5214, 5621, 129657, null, 113, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5400, "Baltic_To_Caspian_1", 0, 5705, 

		5706, 129616, null, 118, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5402, "Baltic_To_AIOC95_Depth_1", 0, 5705, 5734, 

		129616, null, 119, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5403, "AIOC95_Depth_To_Caspian_1", 0, 5734, 5706, 

		129616, null, 120, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5404, "Baltic_To_Black_Sea_1", 0, 5705, 5735, 

		129616, null, 121, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5405, "Hong_Kong_Principal_Height_To_Hong_Kong_Chart_Depth_1", 

		0, 5738, 5739, 129616, null, 122, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5406, "Belfast_To_Malin_Head_1", 0, 

		5732, 5731, 129616, null, 123, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5407, "Poolbeg_To_Malin_Head_1", 0, 

		5754, 5731, 129616, null, 124, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5408, "Poolbeg_To_Belfast_1", 0, 5754, 

		5732, 129616, null, 125, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5409, "NGVD29_To_NAVD88_NAD27_1_West", 4267, 

		5702, 5703, 129658, "Dataset_vertconw.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5410, "NGVD29_To_NAVD88_NAD27_2_Central", 

		4267, 5702, 5703, 129658, "Dataset_vertconc.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5411, "NGVD29_To_NAVD88_NAD27_3_East", 

		4267, 5702, 5703, 129658, "Dataset_vertcone.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5412, "KOC_CD_To_Kuwait_PWD_1", 0, 

		5790, 5788, 129616, null, 126, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5413, "KOC_CD_To_KOC_WD_1", 0, 5790, 5789, 

		129616, null, 127, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5414, "KOC_WD_To_Kuwait_PWD_1", 0, 5789, 5788, 

		129616, null, 128, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5415, "GHA_To_EVRS_2000_1", 4258, 5778, 5730, 129657, null, 

		129, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5416, "Baltic_1982_To_EVRS_2000_1", 4258, 5786, 5730, 129657, null, 134, 

		5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5417, "DNN_To_EVRS_2000_1", 4258, 5733, 5730, 129657, null, 139, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5418, "Baltic_To_EVRS_2000_1", 4258, 5705, 5730, 129657, null, 144, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5419, "NGF_IGN69_To_EVRS_2000_1", 0, 5720, 5730, 129616, null, 149, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5420, "DHHN92_To_EVRS_2000_1", 4258, 5783, 5730, 129657, null, 150, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5421, "DHHN85_To_EVRS_2000_1", 4258, 5784, 5730, 129657, null, 155, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5422, "SNN76_To_EVRS_2000_1", 4258, 5785, 5730, 129657, null, 160, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5424, "EOMA_1980_To_EVRS_2000_1", 4258, 5787, 5730, 129657, null, 165, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5425, "NAP_To_EVRS_2000_1", 0, 5709, 5730, 129616, null, 170, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5426, "NN54_To_EVRS_2000_1", 4258, 5776, 5730, 129657, null, 171, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5427, "Cascais_To_EVRS_2000_1", 0, 5780, 5730, 129616, null, 176, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5428, "NVN99_To_EVRS_2000_1", 4258, 5779, 5730, 129657, null, 177, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5429, "Alicante_To_EVRS_2000_1", 4258, 5782, 5730, 129657, null, 182, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5430, "RH70_To_EVRS_2000_1", 4258, 5718, 5730, 129657, null, 187, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5431, "LN02_To_EVRS_2000_1", 4258, 5728, 5730, 129657, null, 192, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5432, "N60_To_EVRS_2000_1", 0, 5717, 5730, 129616, null, 197, 1), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5433, "Newlyn_To_EVRS_2000_1_incorrect_values", 

		4258, 5701, 5730, 129657, null, 198, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5435, "Baltic_To_EVRS_2000_3", 4258, 

		5705, 5730, 129657, null, 203, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5436, "Baltic_Height_To_EVRS_2000_Height_1", 

		4258, 5705, 5730, 129657, null, 208, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(5437, "Baltic_To_EVRS_2000_2", 4258, 

		5705, 5730, 129657, null, 213, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(10084, "WGS_1984_To_EGM_1996_Geoid_1", 

		4326, 115700, 5773, 129661, "Dataset_egm96.grd", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(15781, "WGS_1984_To_EGM_1984_Geoid_1", 

		4326, 115700, 5798, 129861, "Dataset_egm84.grd", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110009, "NGVD29_To_NAVD88_NAD27_ECW", 

		4267, 5702, 5703, 129658, "Dataset_vertconecw.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110010, "NGVD29_To_NAVD88_NAD83_East", 

		4269, 5702, 5703, 129658, "Dataset_vertcone.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110011, "NGVD29_To_NAVD88_NAD83_ECW", 

		4269, 5702, 5703, 129658, "Dataset_vertconecw.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110012, "NGVD29_To_NAVD88_NAD83_Central", 

		4269, 5702, 5703, 129658, "Dataset_vertconc.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110013, "NGVD29_To_NAVD88_NAD83_West", 

		4269, 5702, 5703, 129658, "Dataset_vertconw.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110014, "NGVD29_To_NAVD88_HARN_East", 

		4152, 5702, 5703, 129658, "Dataset_vertcone.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110015, "NGVD29_To_NAVD88_HARN_ECW", 

		4152, 5702, 5703, 129658, "Dataset_vertconecw.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110016, "NGVD29_To_NAVD88_HARN_Central", 

		4152, 5702, 5703, 129658, "Dataset_vertconc.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110017, "NGVD29_To_NAVD88_HARN_West", 

		4152, 5702, 5703, 129658, "Dataset_vertconw.94", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110083, "Newlyn_To_EVRS_2000_1", 

		4258, 5701, 5730, 129657, null, 218, 5), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110084, "WGS_1984_To_EGM_1996_Geoid_2", 

		4326, 115700, 5773, 129761, "Dataset_egm96.grd", 0, 0), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinVerttran(110085, "WGS_1984_To_EGM_1984_Geoid_2", 

		4326, 115700, 5798, 129961, "Dataset_egm84.grd", 0, 0)};
	  
	  /// <summary>
	  /// Built once at class initialization; only getPcodes reads it in this class. Its values
	  /// repeat in runs, so an edit in the middle changes what every later position holds.
	  /// </summary>
	  private static int[] pcodes = new int[] { 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100060, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100060, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100060, 100061, 100062, 100060, 100063, 100064, 100060, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100060, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064, 100061, 100062, 100060, 100063, 100064 };
	  /// <summary>
	  /// Built once at class initialization and handed out unchanged by getPvalues. Values are
	  /// stored as computed doubles, such as 16.36666666666667, rather than as fractions.
	  /// </summary>
	  private static double[] pvalues = new double[] { 0.06, 0.34, 0.24, 0.29, 0.34, 0.2, 0.32, 0.44, 0.47, 0.49, 0.36, 0.39, 0.38, 45.35, 16.36666666666667, -0.343, -0.007, -0.016, 45.35, 16.36666666666667, -0.313, -0.016, -0.018, 50.71666666666667, 4.766666666666667, -2.311, -0.016, 0, 50.71666666666667, 4.766666666666667, -2.317, -0.031, 0, 42.625, 25.37666666666667, 0.228, -0.009, -0.003, 49.91666666666666, 15.25, 0.116, 0.036, 0, 49.91666666666666, 15.25, 0.13, 0.026, 0, 58.7, 25.86666666666667, 0.195, 0.009, -0.013, 55.3, 24.01666666666667, 0.121, 0.053, 0, 46.01666666666667, 24.81666666666667, 0.028, 0.002, 0.002, 46.01666666666667, 24.81666666666667, 0.062, -0.005, 0.008, 46.91666666666666, 8.183333333333334, -0.225, -0.221, -0.033, 64, 16.23333333333333, -0.008, -0.0006, -0.0003, 56.96666666666667, 24.88333333333333, 0.105, 0, 0.004, 56.96666666666667, 24.88333333333333, 0.154, 0.016, -0.012, 51.05, 10.21666666666667, 0.015, -0.01, 0.002, 51.05, 8.666666666666666, 0.017, -0.011, 0.005, 42.58333333333334, 12.96666666666667, -0.309, -0.03, 0, 42.58333333333334, 12.96666666666667, -0.259, -0.036, 0, 37.5, 14.3, -0.402, -0.079, 0, 37.5, 14.3, -0.333, -0.051, 0, -28, -26.3, -1.7, 0.4, -0.146, -0.037, -2.7, -2.7, -0.49, 4.74, 4.25, 47.53333333333333, 14.45, -0.356, -0.057, -0.058, 42.625, 25.37666666666667, 0.182, 0.001, -0.004, 56.03333333333333, 9.233333333333333, 0.011, 0.003, 0.011, 58.7, 25.86666666666667, 0.133, -0.013, 0.005, -0.486, 51.05, 10.21666666666667, 0.014, -0.001, 0, 51.05, 8.666666666666666, 0.017, -0.002, 0.003, 52.53333333333333, 13.16666666666667, 0.157, 0.007, 0.005, 46.98333333333333, 19.58333333333333, 0.14, 0.008, -0.002, -0.005, 62.93333333333333, 11.16666666666667, -0.001, -0.01, 0.034, -0.315, 46, 15, -0.411, -0.033, 0.008, 40.77222222222222, 3.659722222222222, -0.486, -0.003, 0.006, 64, 16.23333333333333, 0.005, -0.012, 0, 46.91666666666666, 8.183333333333334, -0.245, -0.21, -0.032, 0.213, 54.58333333333334, 2.25, 0.081, -0.056, -0.023, 48.63333333333333, 19.25, 0.122, 0.02, 0, 58.7, 25.86666666666667, 0.133, -0.014, 0.005, 55.3, 24.01666666666667, 0.102, 0, 0.02, 54.58333333333334, -2.25, 0.07, 0.044, 0 };
	 }

	 /// <summary>
	 /// Fixed table of combined coordinate systems. Each entry has a code, a name and two integer
	 /// codes, and getList returns the array itself.
	 /// </summary>
	 internal class PeDBbuiltinHVCoordsysDat
	 {
	  internal static ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys[] getList()
	  {
	   return list;
	  }

	  /// <summary>
	  /// The same second integer appears in several entries, for example 5783 in the three entries
	  /// 5554 to 5556 and 5799 in entries 7416 to 7420. Duplicates in that position are expected,
	  /// not an error.
	  /// </summary>
	  private static ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys[] list = new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys[] { new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(5554, "HVC_ETRS_1989_UTM_Zone_31N_and_DHHN92_Height", 25831, 5783), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(5555, "HVC_ETRS_1989_UTM_Zone_32N_and_DHHN92_Height", 25832, 5783), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(5556, "HVC_ETRS_1989_UTM_Zone_33N_and_DHHN92_Height", 25833, 5783), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7400, "HVC_NTF_Paris_and_NGF_IGN69_Height", 4807, 5720), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7404, "HVC_RT90_and_RH70_Height", 4124, 5718), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7405, "HVC_OSGB36_British_National_Grid_and_ODN_Height", 27700, 5701), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7406, "HVC_NAD27_and_NGVD29_Height", 4267, 5702), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7407, "HVC_NAD27_Texas_North_and_NGVD29_Height", 32037, 5702), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7409, "HVC_ETRF89_and_EVRF2000_Height", 4258, 5730), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7410, "HVC_PSD93_and_PHD93", 4134, 5724), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7411, "HVC_NTF_Paris_Lambert_Zone_II_and_NGF_Lallemand_Height", 27572, 5719), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7414, "HVC_Tokyo_and_JSLD_Height", 4301, 5723), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7415, "HVC_Amersfoort_RD_New_and_NAP_Height", 28992, 5709), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7416, "HVC_ETRF89_UTM_Zone_32N_and_DVR90_Height", 25832, 5799), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7417, "HVC_ETRF89_UTM_Zone_33N_and_DVR90_Height", 25833, 5799), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7418, "HVC_ETRF89_KP2000_Jutland_and_DVR90_Height", 2196, 5799), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7419, "HVC_ETRF89_KP2000_Zealand_and_DVR90_Height", 2197, 5799), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7420, "HVC_ETRF89_KP2000_Bornholm_and_DVR90_Height", 2198, 5799), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7421, "HVC_NTF_Paris_Lambert_Zone_II_and_NGF_IGN69_Height", 27572, 5720), new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinHVCoordsys(7422, "HVC_NTF_Paris_Lambert_Zone_III_and_NGF_IGN69_Height", 27573, 5720)};
	 }

	 /// <summary>
	 /// Definition table with no entries, exposed through the same getter pattern as the other
	 /// builtin tables.
	 /// </summary>
	 internal class PeDBbuiltinGeoxyzcsDef
	 {
	  internal static ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinDefEntry[] getList()
	  {
	   return list;
	  }

	  /// <summary>
	  /// A zero-length array rather than null, so callers can loop over getList without a null
	  /// check and simply find nothing.
	  /// </summary>
	  private static ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinDefEntry[] list = new ESRI.ArcGIS.PE.DB.Builtin.PeDBbuiltinDefEntry[0];
	 }
}
