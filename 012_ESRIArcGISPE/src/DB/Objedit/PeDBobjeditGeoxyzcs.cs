/*
 * Reads and writes one coordinate system record with four fields in a fixed order: code, name,
 * geographic system macro and linear unit macro. load splits a comma-separated line, accepts it
 * with or without a leading geoxyzcs tag, and resolves each macro through macroToCode. It returns
 * null when the field count or any domain bit is wrong. save rebuilds a line from the object in
 * the same field order.
 */
namespace ESRI.ArcGIS.PE.DB.Objedit
{
  internal class PeDBobjeditGeoxyzcs
  {
    private const int GEOGCS_CODE_DOMAIN = 1;
    private const int GEOXYZCS_CODE_DOMAIN = 4;
    private const int LINUNIT_CODE_DOMAIN = 256;

    private const int SAVE_MULTILINE = 2;
    private const int SAVE_TAG = 4;

    // Load a Unknown Geoxy object from the Objedit Schema
    internal static PeFactoryObj load(PeDatabaseInfo db, string line)
    {
      string[] parms = PeString.parseLine(line, ",");
      // The offset lets fields be indexed the same way with or without the tag: "geoxyzcs,A,B,C,D"
      // needs five fields, while "A,B,C,D" needs four.
      int offset = 1;
      if (!PeString.equals(parms[0], "geoxyzcs"))
        offset = 0;
      if (parms.Length != (4 + offset))
        return null;

      PeInteger dom = new PeInteger();

      // Parse Code
      int code = PeFactoryDefstring.macroToCode(dom, parms[0 + offset]);
      // dom is overwritten by every macroToCode call, so each field is checked right after its own
      // parse; a macro from another domain rejects the whole line.
      if ((dom.val & GEOXYZCS_CODE_DOMAIN) == 0)
        return null;

      // Parse Name
      string name = parms[1 + offset];

      // Parse Geogrs
      int macroGeogcs = PeFactoryDefstring.macroToCode(dom, parms[2 + offset]);
      if ((dom.val & GEOGCS_CODE_DOMAIN) == 0)
        return null;

      // Parse Linear Unit
      int macroLinunit = PeFactoryDefstring.macroToCode(dom, parms[3 + offset]);
      if ((dom.val & LINUNIT_CODE_DOMAIN) == 0)
        return null;

      // Create Geoxyzcs object and set name and code
      PeFactoryObjGeoxyzcs obj = new PeFactoryObjGeoxyzcs();
      obj.mHdr.setName(name);
      PeDBobjeditUtils.setCode(db, GEOXYZCS_CODE_DOMAIN, obj, code);
      obj.mHdr.setStatus(db.dbStatus);

      // Set remaining values
      obj.mMacroGeogcs = macroGeogcs;
      obj.mMacroLinunit = macroLinunit;

      return obj;
    }

    // Save Unknown Geoxy to the Objedit Schema
    internal static string save(PeFactoryObj obj, int opts)
    {
      PeFactoryObjGeoxyzcs mgr = (PeFactoryObjGeoxyzcs)obj;
      string ret = "";
      string delim;
      string linetype;

      if ((opts & SAVE_MULTILINE) == 0)
      {
        delim = ", ";
        linetype = "\n";
      }
      else
      {
        delim = ", \\\n   ";
        linetype = "\n\n";
      }

      //Tag
      if ((opts & SAVE_TAG) == 0)
      {
        string goxyz = "GEOXYZCS";
        ret += goxyz + ", ";
      }

      // Code, Name
      ret += PeDBobjeditUtils.toMacro(GEOXYZCS_CODE_DOMAIN, mgr.mHdr.getCode(), opts) +
             delim + "\"" + mgr.mHdr.getName() + "\"" +
             delim + PeDBobjeditUtils.toMacro(GEOGCS_CODE_DOMAIN, mgr.mMacroGeogcs, opts) +
             delim + PeDBobjeditUtils.toMacro(LINUNIT_CODE_DOMAIN, mgr.mMacroLinunit, opts) +
             linetype;

      return ret;
    }
  }
}
