/*
 * Converts one-line, comma-separated records for vertical datums, spheroids and projected
 * coordinate systems into factory objects and back again. Each class has static load and save
 * entry points that create an instance and hand off to its private load_ or save_. load_ splits
 * the line and skips an optional leading keyword. It resolves macro fields to codes through
 * PeFactoryDefstring and checks each code's type bits, returning null on any mismatch; the new
 * object then gets its code through PeDBobjeditUtils.setCode and its status from the database.
 * save_ writes the same fields back in order, with opts choosing the layout and whether the
 * keyword is written.
 */
using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    internal class PeDBobjeditVDatum
    {
        internal static PeFactoryObj load(PeDatabaseInfo db, String line)
        {
            PeDBobjeditVDatum p = new PeDBobjeditVDatum();
            return p.load_(db, line);
        }
        private PeFactoryObj load_(PeDatabaseInfo db, String line)
        {
            String[] parts = PeString.parseLine(line, ",");
            // o is the field offset: 1 when the first field is the keyword, otherwise 0, and every
            // later index shifts down by one.
            Int32 o = 1;
            if (!PeString.equals(parts[0], "vdatum"))
                o = 0;
            // Exactly two fields must follow the optional keyword, the macro and the name; any
            // extra or missing field rejects the line.
            if (parts.Length != 2 + o)
                return null;
            // vdatum
            PeInteger defn = new PeInteger();
            // macroToCode returns the code and sets defn.val to the macro's type bits, so a macro
            // of another object type fails the check below.
            int vdatum_code = PeFactoryDefstring.macroToCode(defn, parts[o]);
            if ((defn.val & PeDefs.PE_TYPE_VDATUM) == 0)
                return null;
            // name
            String name = parts[o + 1];

            PeFactoryObjVDatum obj = new PeFactoryObjVDatum();
            obj.mHdr.setName(name);

            // The code is set through the shared helper, which is given the database, rather than
            // directly on the header.
            PeDBobjeditUtils.setCode(db,
              64,
              obj, vdatum_code);

            // The status comes from the database being loaded, not from the line.
            obj.mHdr.setStatus(db.dbStatus);
            return obj;
        }

        internal static String save(PeFactoryObj obj, int opts)
        {
            PeDBobjeditVDatum o = new PeDBobjeditVDatum();
            return o.save_(obj, opts);
        }
        private String save_(PeFactoryObj obj, int opts)
        {
            PeFactoryObjVDatum p = (PeFactoryObjVDatum)obj;
            String output = "";
            String s = "";
            String q = "";
            // With opts bit 2 clear, the record is one line ending in a single newline; with it
            // set, each later field goes on a backslash-continued, indented line and the record
            // ends with a blank line.
            if ((opts & 2) == 0)
            {
                s = ", ";
                q = "\n";
            }
            else
            {
                s = ", \\\n   ";
                q = "\n\n";
            }
            // Setting opts bit 4 leaves out the leading uppercase keyword, which load_ allows for
            // through its offset.
            if ((opts & 4) == 0)
            {
                String cap = "vdatum".ToUpper();
                output += cap + ", ";
            }

            output += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_VDATUM, p.mHdr.getCode(), opts) + s;
            // The name is always written between double quotes.
            output += "\"" + p.mHdr.getName() + "\"" + q;
            return output;
        }
    }

    internal class PeDBobjeditSpheroid
    {
        internal static PeFactoryObj load(PeDatabaseInfo db, string line)
        {
            PeDBobjeditSpheroid p = new PeDBobjeditSpheroid();
            return p.load_(db, line);
        }

        internal static String save(PeFactoryObj obj, int opts)
        {
            PeDBobjeditSpheroid p = new PeDBobjeditSpheroid();
            return p.save_(obj, opts);
        }

        private PeFactoryObj load_(PeDatabaseInfo db, String line)
        {
            String[] parts = PeString.parseLine(line, ",");
            Int32 o = 1;
            if (!PeString.equals(parts[0], "spheroid"))
                o = 0;
            // Four fields follow the optional keyword: the macro, the name, the semimajor axis and
            // the inverse flattening.
            if (parts.Length != 4 + o)
                return null;
            // spheroid
            PeInteger defn = new PeInteger();
            int spheroid_code = PeFactoryDefstring.macroToCode(defn, parts[o]);
            if ((defn.val & PeDefs.PE_TYPE_SPHEROID) == 0)
                return null;
            // name
            String name = parts[o + 1];
            // semimajor axis
            double axis = PeConvert.atod(parts[o + 2]);
            // A zero or negative semimajor axis rejects the line.
            if (axis <= 0.0)
                return null;
            // inverse flattening
            double iflat = PeConvert.atod(parts[o + 3]);
            // An inverse flattening of 0 marks a sphere and is kept; a negative value or one
            // between 0 and 1 rejects the line.
            if (iflat != 0.0 && iflat < 1.0)
                return null;
            // convert to flattening
            if (iflat > 1.0)
                iflat = 1.0 / iflat;

            PeFactoryObjSpheroid obj = new PeFactoryObjSpheroid();
            obj.mHdr.setName(name);

            PeDBobjeditUtils.setCode(db,
              2048,
              obj, spheroid_code);

            obj.mHdr.setStatus(db.dbStatus);
            obj.mAxis = axis;
            // mFlattening holds the flattening, not its inverse. For example, 298.257223563 is
            // stored as about 0.0033528, while an input of exactly 1.0 stays 1.0 because 1/1 is
            // the same value.
            obj.mFlattening = iflat;
            return obj;
        }


        private String save_(PeFactoryObj obj, int opts)
        {
            PeFactoryObjSpheroid p = (PeFactoryObjSpheroid)obj;
            String output = "";
            String s = "";
            String q = "";
            if ((opts & 2) == 0)
            {
                s = ", ";
                q = "\n";
            }
            else
            {
                s = ", \\\n   ";
                q = "\n\n";
            }
            if ((opts & 4) == 0)
            {
                String cap = "spheroid".ToUpper();
                output += cap + ", ";
            }

            output += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_SPHEROID, p.mHdr.getCode(), opts) + s;
            output += "\"" + p.mHdr.getName() + "\"" + s;
            // The flattening is written back as the inverse flattening that load_ reads; 0 stays 0
            // for a sphere.
            output += PeConvert.dtoa(p.mAxis) + s + PeConvert.dtoa(p.mFlattening == 0.0 ? 0.0 : 1.0 / p.mFlattening) + q;
            return output;
        }
    }

    /* Projected coordinate system objedit */

    internal class PeDBobjeditProjcs
    {
        internal static PeFactoryObj load(PeDatabaseInfo db, String line)
        {
            PeDBobjeditProjcs o = new PeDBobjeditProjcs();
            return o.load_(db, line);
        }

        internal static string save(PeFactoryObj obj, int opts)
        {
            PeDBobjeditProjcs p = new PeDBobjeditProjcs();
            return p.save_(obj, opts);
        }

        private PeFactoryObj load_(PeDatabaseInfo db, String line)
        {
            String[] parts = PeString.parseLine(line, ",");
            Int32 o = 1;
            if (!PeString.equals(parts[0], "projcs"))
                o = 0;
            // At least 6+o fields are needed, so two or more fields must follow the projection
            // macro; a record that has only a linear unit after the projection is rejected.
            if (parts.Length <= 5 + o)
                return null;

            /* get macros and code */
            PeInteger defn = new PeInteger();
            int code = PeFactoryDefstring.macroToCode(defn, parts[o]);
            if ((defn.val & PeDefs.PE_TYPE_PROJCS) == 0)
                return null;
            String name = parts[o + 1];

            int tmp_macro;
            // The same defn is reused, and each macroToCode call overwrites its type bits before
            // the next check.
            int geogcs = PeFactoryDefstring.macroToCode(defn, parts[o + 2]);
            if ((defn.val & PeDefs.PE_TYPE_GEOGCS) == 0)
                return null;
            int projection = PeFactoryDefstring.macroToCode(defn, parts[o + 3]);
            if ((defn.val & PeDefs.PE_TYPE_PROJECTION) == 0)
                return null;

            /* get linunit and parameters */
            int linunit = 0;

            // There is one slot per parameter index from PeParmList.getIndex; a slot left null
            // means the parameter is absent, and save_ skips it.
            PeFactoryObjParameter[] params_ = new PeFactoryObjParameter[16];
            for (int i = 0; i < 16; i++)
            {
                params_[i] = null;
            }


            // After the fixed fields, a parameter macro takes the next field as its value and
            // advances by two, a linear unit macro advances by one, and any other macro rejects
            // the line. The two kinds may appear in any order.
            int loop_i = o + 4;
            while (loop_i < parts.Length)
            {
                tmp_macro = PeFactoryDefstring.macroToCode(defn, parts[loop_i]);
                if ((defn.val & PeDefs.PE_TYPE_PARAMETER) != 0)
                {
                    // Only parameters whose PeParmList type has bit 2 set are accepted in a
                    // projected coordinate system.
                    if ((PeParmList.getType(tmp_macro) & 2) == 0)
                        return null;
                    // A repeated parameter overwrites its earlier slot, so the last value wins.
                    int j = PeParmList.getIndex(tmp_macro);
                    // A parameter macro in the last field has no value, so the record is rejected.
                    if (loop_i + 1 >= parts.Length)
                        return null;
                    // The value is parsed and stored as is; no range check is made here.
                    double val = PeConvert.atod(parts[loop_i + 1]);
                    params_[j] = new PeFactoryObjParameter(tmp_macro, val);
                    loop_i += 2;
                }
                else if ((defn.val & PeDefs.PE_TYPE_LINUNIT) != 0)
                {
                    // If several linear units appear, the last one is kept.
                    linunit = tmp_macro;
                    loop_i += 1;
                }
                else
                    return null;
            }
            // A linear unit is required, and 0 means none was seen.
            if (linunit == 0)
                return null;

            /* setup object */
            PeFactoryObjProjcs out_obj = new PeFactoryObjProjcs();
            out_obj.mHdr.setName(name);
            PeDBobjeditUtils.setCode(db,
            2, out_obj, code);
            out_obj.mHdr.setStatus(db.dbStatus);

            out_obj.mMacroGeogcs = geogcs;
            out_obj.mMacroProjection = projection;
            out_obj.mMacroLinunit = linunit;
            // The array itself is assigned, so the object keeps the same reference that was filled
            // above.
            out_obj.mParams = params_;
            return out_obj;
        }

        private String save_(PeFactoryObj obj, int opts)
        {
            PeFactoryObjProjcs p = (PeFactoryObjProjcs)obj;
            String output = "";
            String cap = "";
            String NL = "";
            if ((opts & 2) == 0)
            {
                cap = ", ";
                NL = "\n";
            }
            else
            {
                cap = ", \\\n   ";
                NL = "\n\n";
            }
            if ((opts & 4) == 0)
            {
                String cap1 = "projcs".ToUpper();
                output += cap1 + ", ";
            }

            output += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PROJCS, p.mHdr.getCode(), opts) + cap;
            output += "\"" + p.mHdr.getName() + "\"" + cap;
            output += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_GEOGCS, p.mMacroGeogcs, opts) + cap;
            output += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PROJECTION, p.mMacroProjection, opts) + cap;
            // The linear unit is written before the parameters, whatever order the loaded line
            // used.
            output += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_LINUNIT, p.mMacroLinunit, opts);

            // Parameters come out in slot index order, not input order, each preceded by the
            // separator and written as macro, comma, value.
            for (int j = 0; j < 16; j++)
            {
                if (p.mParams[j] != null)
                {
                    output += cap + PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PARAMETER, p.mParams[j].mCode, opts) + ", ";
                    output += PeConvert.dtoa(p.mParams[j].mValue);
                }
            }
            output += NL;
            return output;
        }
    }
}
