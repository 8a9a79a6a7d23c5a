/*
 * Writes an object-edit database's in-memory tables back to their text files, and reads and writes
 * prime-meridian records in the comma-separated line format those files use. saveObjs walks the
 * list held in db.dbData and picks entries by object type, then saveObject sends each one to as
 * many as four table writers; each writer rewrites or deletes one file and clears that table's
 * dirty flag. The option bits from db.dbReservedInt reach every line formatter unchanged: bit 4
 * drops the leading type name, bit 2 turns on multi-line layout in the synonym and prime-meridian
 * formatters, and either bit adds a comment header to each file.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    class PeDBobjeditSave
    {
        /// <summary>
        /// Does nothing unless the data table is marked dirty, so files that are already in step
        /// with memory are not touched.
        /// </summary>
        private static void saveData(PeDatabaseInfo db, PeDBobjeditData data, int opts)
        {
            if (data.dirty_data)
            {
                if (data.vec_data == null || data.vec_data.Count == 0)
                {
                    // A null or empty table removes its file rather than leaving an empty one;
                    // File.Delete does not throw when the file is already gone.
                    File.Delete(data.path_data);
                }
                else
                {
                    StreamWriter wtr = new StreamWriter(data.path_data);
                    if (wtr != null)
                    {
                        // The four-line comment banner is written only when bit 2 or bit 4 is set;
                        // with opts 0 the file holds record lines alone.
                        if ((opts & 2) != 0 || (opts & 4) != 0)
                        {
                            wtr.Write("#-------------------------\n");
                            wtr.Write("# " + PeUtils.typeToName(data.objtype) + " data table\n");
                            wtr.Write("#-------------------------\n");
                            wtr.Write("\n");
                        }
                        for (int i = 0; i < data.vec_data.Count; i++)
                        {
                            // Each record is formatted by the per-type routine stored in
                            // data.save_rtn, which must return its own trailing newline.
                            String s = data.save_rtn(data.vec_data[i], opts);
                            wtr.Write(s);
                        }
                        wtr.Close();
                    }
                }
                // The flag is cleared after both the delete and the rewrite, so a later save skips
                // this table until it is marked dirty again.
                data.dirty_data = false;
            }
        }

        /// <summary>
        /// Builds one codechange line; for example, with name PRIMEM and opts 0 it gives "PRIMEM,
        /// &lt;old_code&gt;, &lt;macro of new_code&gt;" followed by a newline.
        /// </summary>
        private static String save_chgs(String name, PeFactoryObjCodechange obj, int opts)
        {
            String s = "";
            if ((opts & 4) == 0)
            {
                s += name + ", ";
            }
            s += obj.old_code + ", " +  PeDBobjeditUtils.toMacro(obj.mHdr.getType(), obj.new_code, opts) + "\n";
            return s;
        }

        /// <summary>
        /// Follows the same dirty, delete-or-rewrite and flag-clearing steps as saveData, but for
        /// the codechange table.
        /// </summary>
        private static void saveChgs(PeDatabaseInfo db, PeDBobjeditData data, int opts)
        {
            if (data.dirty_chgs)
            {

                if (data.vec_chgs == null || data.vec_chgs.Count == 0)
                {
                    File.Delete(data.path_chgs);
                }
                else
                {
                    StreamWriter wtr = new StreamWriter(data.path_chgs);
                    if (wtr != null)
                    {
                        // The upper-cased type name becomes the first field of each line unless
                        // bit 4 is set.
                        String tname = PeUtils.typeToName(data.objtype).ToUpper();
                        if ((opts & 2) != 0 || (opts & 4) != 0)
                        {
                            wtr.Write("#-------------------------\n");
                            wtr.Write("# " + PeUtils.typeToName(data.objtype) + " codechange table\n");
                            wtr.Write("#-------------------------\n");
                            wtr.Write("\n");
                        }
                        for (int i = 0; i < data.vec_chgs.Count; i++)
                        {
                            String s = save_chgs(tname, data.vec_chgs[i], opts);
                            wtr.Write(s);
                        }
                        wtr.Close();
                    }
                }
                data.dirty_chgs = false;
            }
        }

        /// <summary>
        /// Builds one deprecated line: optional type name, then the code as a macro, then the
        /// status as a name.
        /// </summary>
        private static String save_deps(String name, PeFactoryObjDeprecated obj, int opts)
        {
            String s = "";
            if ((opts & 4) == 0)
            {
                s += name + ", ";
            }
            s += PeDBobjeditUtils.toMacro(obj.mHdr.getType(), obj.code, opts) + ", " +  PeUtils.statusToName(obj.status) + "\n";
            return s;
        }

        private static void saveDeps(PeDatabaseInfo db, PeDBobjeditData data, int opts)
        {
            if (data.dirty_deps)
            {
                if (data.vec_deps == null || data.vec_deps.Count == 0)
                {
                    File.Delete(data.path_deps);
                }
                else
                {
                    StreamWriter wtr = new StreamWriter(data.path_deps);
                    if (wtr != null)
                    {
                        String tname = PeUtils.typeToName(data.objtype).ToUpper();
                        if ((opts & 2) != 0 || (opts & 4) != 0)
                        {
                            wtr.Write("#-------------------------\n");
                            wtr.Write("# " + PeUtils.typeToName(data.objtype) + " deprecated table\n");
                            wtr.Write("#-------------------------\n");
                            wtr.Write("\n");
                        }
                        for (int i = 0; i < data.vec_deps.Count; i++)
                        {
                            String s = save_deps(tname, data.vec_deps[i], opts);
                            wtr.Write(s);
                        }
                        wtr.Close();
                    }
                }
                data.dirty_deps = false;
            }
        }

        /// <summary>
        /// Builds one synonym line of four fields; a true mistake flag is written as TRUE.
        /// </summary>
        private static String save_syns(String name, PeFactoryObjSynonym obj, int opts)
        {
            String s = "";
            if ((opts & 4) == 0)
            {
                s += name + ", ";
            }
            if ((opts & 2) == 0)
            {
                // Single-line layout; the fourth quoted field also takes act_name, and a null
                // act_name is written there as an empty string.
                s += "\"" + obj.syn_name + "\", \"" + obj.act_name + "\", " + (obj.mistake ? "TRUE" : "FALSE") + ", \"" + ((obj.act_name == null) ? "" : obj.act_name) + "\"\n";
            }
            else
            {
                // Bit 2 breaks the same fields across lines with a three-space indent.
                s += "\"" + obj.syn_name + "\",\n   \"" + obj.act_name + "\",\n   " + (obj.mistake ? "TRUE" : "FALSE") + ",\n   \"" + ((obj.act_name == null) ? "" : obj.act_name) + "\"\n";
            }
            return s;
        }

        private static void saveSyns(PeDatabaseInfo db, PeDBobjeditData data, int opts)
        {
            if (data.dirty_syns)
            {
                if (data.vec_syns == null || data.vec_syns.Count == 0)
                {
                    File.Delete(data.path_syns);
                }
                else
                {
                    StreamWriter wtr = new StreamWriter(data.path_syns);
                    if (wtr != null)
                    {
                        String tname = PeUtils.typeToName(data.objtype).ToUpper();
                        if ((opts & 2) != 0 || (opts & 4) != 0)
                        {
                            wtr.Write("#-------------------------\n");
                            wtr.Write("# " + PeUtils.typeToName(data.objtype) + " synonym table\n");
                            wtr.Write("#-------------------------\n");
                            wtr.Write("\n");
                        }
                        for (int i = 0; i < data.vec_syns.Count; i++)
                        {
                            String s = save_syns(tname, data.vec_syns[i], opts);
                            wtr.Write(s);
                        }
                        wtr.Close();
                    }
                }
                data.dirty_syns = false;
            }
        }

        /// <summary>
        /// Record type 0 saves all four tables in the order data, codechange, deprecated, synonym;
        /// types 1 to 4 save one table each, and any other value saves nothing.
        /// </summary>
        private static void saveObject(PeDatabaseInfo db, PeDBobjeditData data, int rectype, int opts)
        {
            if (rectype == 0)
            {
                saveData(db, data, opts);
                saveChgs(db, data, opts);
                saveDeps(db, data, opts);
                saveSyns(db, data, opts);
                return;
            }
            switch (rectype)
            {
                case 1: saveData(db, data, opts); break;
                case 2: saveChgs(db, data, opts); break;
                case 3: saveDeps(db, data, opts); break;
                case 4: saveSyns(db, data, opts); break;
            }
        }

        /// <summary>
        /// With objtype 0 every entry is visited; with a nonzero objtype the loop saves the first
        /// entry of that type and stops.
        /// </summary>
        internal static void saveObjs(PeDatabaseInfo db, int objtype, int rectype)
        {
            List<PeDBobjeditData> vec = (List<PeDBobjeditData>)db.dbData;
            int opts = db.dbReservedInt;

            for (int i = 0; i < vec.Count; i++)
            {
                if (objtype == 0 || objtype == vec[i].objtype)
                    saveObject(db, vec[i], rectype, opts);
                if (objtype == vec[i].objtype)
                    break;
            }
        }
    }

    class PeDBobjeditPrimem
    {
        /// <summary>
        /// Parses one prime-meridian line and returns null when the token count, the macro's type
        /// or the longitude is out of range.
        /// </summary>
        internal static PeFactoryObj load(PeDatabaseInfo db, String line)
        {
            String[] toks = PeString.parseLine(line, ",");
            // The leading primem keyword is optional; off shifts every field index by one when it
            // is present, so a valid line has three or four tokens.
            int off = 1;
            if (!PeString.equals(toks[0], "primem"))
                off = 0;
            if (toks.Length != 3 + off)
                return null;
            PeInteger outInt = new PeInteger();
            // macroToCode returns the numeric code and puts the macro's type bits in outInt, and
            // these must include the prime-meridian bit.
            int code = PeFactoryDefstring.macroToCode(outInt, toks[0+off]);
            if ((outInt.val & PeDefs.PE_TYPE_PRIMEM) == 0)
                return null;
            String name = toks[1+off];
            double lon = PeConvert.atod(toks[2+off]);
            // The longitude must lie within -180 to 180 degrees, inclusive.
            if (PeMacros.PE_ABS(lon) > 180.0)
                return null;
            PeFactoryObjPrimem curPrimem = new PeFactoryObjPrimem();
            curPrimem.mHdr.setName(name);
            PeDBobjeditUtils.setCode(db, PeDefs.PE_TYPE_PRIMEM, curPrimem, code);
            // New objects take their status from the database being loaded.
            curPrimem.mHdr.setStatus(db.dbStatus);
            curPrimem.mLongitude = lon;

            return curPrimem;
        }

        /// <summary>
        /// Writes the inverse of load: an optional PRIMEM keyword, the code macro, the quoted name
        /// and the longitude.
        /// </summary>
        internal static String save(PeFactoryObj obj, int opts)
        {
            PeFactoryObjPrimem primem = (PeFactoryObjPrimem)obj;
            String s = "";
            String sep1, sep2;
            if ((opts & 2) == 0)
            {
                sep1 = ", ";
                sep2 = "\n";
            }
            else
            {
                // Bit 2 ends each field with a backslash line continuation and an indent, and adds
                // a blank line after the record.
                sep1 = ", \\\n   ";
                sep2 = "\n\n";
            }
            if ((opts & 4) == 0)
            {
                // Bit 4 leaves out the keyword, which load accepts because the keyword is
                // optional.
                String t = "primem".ToUpper();
                s += t + ", ";
            }
            s += PeDBobjeditUtils.toMacro(PeDefs.PE_TYPE_PRIMEM, primem.mHdr.getCode(), opts) 
                + sep1 + "\"" + primem.mHdr.getName() + "\"" + sep1
                + PeConvert.dtoa(primem.mLongitude) + sep2;
            return s;
        }
    }
}
