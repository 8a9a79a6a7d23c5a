    //    PCSdatabase implementation, for using objedit text files.

    using System;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    /// <summary>
    /// Manipulate the Vertical Coordinate System objects
    /// </summary>
    class PeDBobjeditVertcs
    {
        /// <summary>
        /// Read Vertical Coordinate System from line in database file
        /// </summary>
        internal static PeFactoryObj load(PeDatabaseInfo db, String line)
        {
            // A line may start with the keyword "vertcs" or leave it out; off moves every field
            // index past the keyword when it is there.
            String[] a = PeString.parseLine(line, ",");
            int off = 1;

            if (!PeString.equals(a[0], "vertcs"))
                off = 0;

            // Exactly eight fields after the keyword; any other count rejects the whole line with
            // null rather than reading part of it.
            if (a.Length != (8+off)) // "VertCS, code, name, hvdatum, linunit, parameter..."
                return null;

            PeInteger type = new PeInteger();
            // macroToCode writes the kind of the macro into type, and the bit tests below use it
            // to check that each field is the expected kind of object.
            int code = PeFactoryDefstring.macroToCode(type, a[off]);
            if ((type.val & PeDefs.PE_TYPE_VERTCS) == 0)
                return null;

            String name = a[off+1];

            int macroVDatum = PeFactoryDefstring.macroToCode(type, a[off+2]);
            // Only the HVDATUM mask (0x60) is tested, so either a vertical datum or a
            // horizontal/vertical datum passes.
            if ((type.val & (PeDefs.PE_TYPE_HVDATUM)) == 0)
                return null;

            int macroLinunit = 0;

            PeFactoryObjParameter[] parms = new PeFactoryObjParameter[PeDefs.PE_PARM_MAX];
            int i;
            // Unused slots stay null; save treats null as "no such parameter" and skips it.
            for (i = 0; i < PeDefs.PE_PARM_MAX; i++) parms[i] = null;

            double x;
            int macroParm;

            int j = off+3;
            // The fields after the datum may come in any order: a parameter uses two fields (macro
            // then value), a linear unit uses one, and anything else rejects the line.
            while (j < a.Length)
            {
                macroParm = PeFactoryDefstring.macroToCode(type, a[j]);
                if (0 != (type.val & PeDefs.PE_TYPE_PARAMETER))
                {
                    // A parameter that lacks type bit 8 in its parameter list entry does not
                    // belong to a vertical CS, so the line is rejected.
                    if ((PeParmList.getType(macroParm) & 8) == 0)
                        return null;
                    // The slot comes from the parameter's own index, so a repeated parameter
                    // replaces the earlier value instead of adding a second entry.
                    int pi = PeParmList.getIndex(macroParm);
                    // A parameter macro in the last field has no value, so the line is rejected.
                    if (j + 1 >= a.Length)
                        return null;
                    x = PeConvert.atod(a[j+1]);
                    parms[pi] = new PeFactoryObjParameter(macroParm, x);
                    j += 2;
                    continue;
                }

                if (0 != (type.val & PeDefs.PE_TYPE_LINUNIT)) // If linear unit has been specified
                {
                    macroLinunit = macroParm;
                    j++;
                    continue;
                }

                return null; // Don't know what this is
            }

            // A linear unit is required; 0 stands for "not seen" because no macro that was found
            // has been stored yet.
            if (macroLinunit == 0) // If no linear unit has been specified
                return null;

            PeFactoryObjVertcs vertcs = new PeFactoryObjVertcs();

            vertcs.mHdr.setName(name);
            // The code is set through the database helper instead of directly on the header, and
            // it is given the database context.
            PeDBobjeditUtils.setCode(db, PeDefs.PE_TYPE_VERTCS, vertcs, code);
            vertcs.mHdr.setStatus(db.dbStatus);
            vertcs.mMacroHVDatum = macroVDatum;
            vertcs.mMacroLinunit = macroLinunit;
            vertcs.mParams = parms;

            return vertcs;
        }

        /// <summary>
        /// Write the keyword string for the vertical coordinate system from the in-memory
        /// representation. This is used in dump2ascii.
        /// </summary>
        /// <param name="obj">The Vertical Coordinate System</param>
        /// <param name="opts">Output options</param>
        /// <returns>The text string</returns>
        internal static String save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjVertcs oo = (PeFactoryObjVertcs)obj;
            String localStr = "";
            String prefix;
            String eol;
            int i;

            // Bit 2 selects a multi-line layout: each field goes on its own continued, indented
            // line, and a blank line follows the record.
            if ((opts & 2) == 0)
            {
                prefix = ", ";
                eol = "\n";
            }
            else
            {
                prefix = ", \\\n   ";
                eol = "\n\n";
            }

            // Put in the keyword & name
            //
            if ((opts & 4) == 0)
            {
                String dispName;
                dispName = PeDefs.PE_NAME_VERTCS.ToUpper();
                localStr += dispName + ", ";
            }

            localStr += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_VERTCS, oo.mHdr.getCode(), opts) + prefix;
            localStr += "\"" + oo.mHdr.getName() + "\"" + prefix;

            localStr += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_HVDATUM, oo.mMacroHVDatum, opts) + prefix;
            // No prefix is added here; each parameter below adds its own, so the line never ends
            // with a trailing separator.
            localStr += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_LINUNIT, oo.mMacroLinunit, opts);

            // Parameters are written in slot order, not in the order they were read, so a load and
            // save round trip can reorder them.
            for (i = 0; i < PeDefs.PE_PARM_MAX; i++)
            {
                if (oo.mParams[i] != null)
                {
                    // The macro and the value are always joined by ", " even in multi-line mode,
                    // which keeps each pair on one line.
                    localStr += prefix;
                    localStr += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PARAMETER, oo.mParams[i].mCode, opts) + ", ";
                    localStr += PeConvert.dtoa(oo.mParams[i].mValue);
                }
            }

            localStr += eol;

            return localStr;
        }
    }
}
