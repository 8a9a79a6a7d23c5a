/*
 * Converts between a comma-separated text line and an angular-unit factory object. load splits the
 * line, checks the field count, the type bits of the code and the factor, and then fills the
 * object. save writes the code, name, factor, display, plural and abbreviation back in that order.
 */
using ESRI.ArcGIS.PE;
namespace ESRI.ArcGIS.PE.DB.Objedit
{

    /************************************************************************/
   /*                     PeDBobjeditAngunit                               */
   /************************************************************************/

   internal class PeDBobjeditAngunit {
    
    /*********************************************************/
    internal static PeFactoryObj load(PeDatabaseInfo db,
                                     string line)
      {
      string[] s;
      PeFactoryObjAngunit obj=null;
      string dn, pn, an;
      string factor;
      PeInteger idtype_o=new PeInteger();
      int idtype;
      string name;
      double ffactor;
      int o;

      s = PeString.parseLine(line, ",");
 
      dn=null;
      pn=null;
      an=null;

      // o shifts every field index by one when the line starts with the angunit keyword. For
      // example, "angunit, X, n, 0.01" has length 4 and o=1, so the factor is s[3].
      o = 1;
      if (!PeString.equals(s[o-1], "angunit"))
        o=0;
 
      // Only the three fields code, name and factor, or six with display, plural and abbreviation,
      // are accepted; any other count yields null.
      if (s.Length!=3+o && s.Length!=6+o)
        return null;
 
      factor=s[o+2];
      if (s.Length==6+o)
        {
        dn=s[o+3];
        pn=s[o+4];
        an=s[o+5];
        }
 
      idtype=PeFactoryDefstring.macroToCode(idtype_o, s[o+0]);
 
      // The code must carry the angular-unit type bit, or the line is rejected.
      if ((idtype_o.val & PeDefs.PE_TYPE_ANGUNIT)==0)
        return null;
 
      name=s[o+1];
 
      ffactor=PeConvert.atod(factor);
      // A factor of zero or below is rejected.
      if (ffactor<=0)
        return null;
 
      obj=new PeFactoryObjAngunit();
      obj.mHdr.setName(name);

      PeDBobjeditUtils.setCode(db, PeDefs.PE_TYPE_ANGUNIT,
                               obj, idtype);
      obj.mHdr.setStatus(db.dbStatus);
      obj.mDisplay=dn;
      obj.mPlural=pn;
      obj.mAbbr=an;
      obj.mFactor=ffactor;
      return (obj);
      }
    
    /*********************************************************/
    internal static string save(PeFactoryObj obj, int opts)
      {
      PeFactoryObjAngunit obj2;
      string s="";
      string delim, delim2;
      string s1;
      
      /* no special stuff */
      obj2=(PeFactoryObjAngunit)obj;
      
      // Bit 2 of opts selects the layout with a backslash continuation and an indented line
      // between fields.
      if ((opts & 2)==0)
        {
        delim=", ";
        delim2="\n";
        }
      else
        {
        delim=", \\\n   ";
        delim2="\n\n";
        }
      
      // Bit 4 of opts leaves out the keyword prefix.
      if ((opts & 4)==0)
        {
        s1="angunit".ToUpper();
        s=s + s1 + ", ";
        }

      // All six fields are always written, so null display, plural or abbreviation values from a
      // three-field line come out as "".
      s=s + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_ANGUNIT,
                                     obj2.mHdr.getCode(), opts) +
        delim + "\"" + obj2.mHdr.getName() + "\"" + delim +
        PeConvert.dtoa(obj2.mFactor) + delim + "\"" + obj2.mDisplay + "\"" + delim +
        "\"" + obj2.mPlural + "\"" + delim + "\"" + obj2.mAbbr + "\"" + delim2;

      return (s);
      }
   }
}
