/*
 * Keeps a database of coordinate-system objects in memory, with one entry per object type holding
 * up to four sorted record lists: objects, code changes, deprecations and synonyms. Open must run
 * first: it makes sure the directory exists, builds the per-type table with initData, hands it to
 * PeDBobjeditLoad, and parses the "|"-separated user options into bit flags. The record methods
 * read and change those lists through PeDBobjeditUtils.findData, set per-list dirty flags, and
 * keep each list sorted by its comparer so BinarySearch stays valid. Flush and Close pass the
 * table to PeDBobjeditSave. The second namespace holds static built-in tables that getList returns
 * as is.
 */
using System;
using System.Collections.Generic;
using ESRI.ArcGIS.PE.DB;
using ESRI.ArcGIS.PE.DB.Objedit;
using System.IO;

namespace ESRI.ArcGIS.PE.DB.Objedit
{
    /// <summary>
    /// Static routines that take a PeDatabaseInfo and act on the per-type record lists stored in
    /// its dbData; most return PE_ERR_NO_ERROR or -1, and lookups return null when nothing matches.
    /// </summary>
    class PeDBobjedit
    {
        /// <summary>
        /// Option bits that Open sets in dbReservedInt when the user option string contains
        /// "macro", "ml" or "noname". Each flag is a separate bit, so several can be OR-ed
        /// together.
        /// </summary>
        internal const int OBJEDIT_OPT_MACRO = 0x0001;	/* Geographic tran macros */
        internal const int OBJEDIT_OPT_ML = 0x0002;	/* Multiline geographic trans*/
        internal const int OBJEDIT_OPT_NONAME = 0x0004;	/* noname */

        /// <summary>
        /// Builds a new table with one entry for each of the fifteen object types listed below,
        /// pairing the type with its load and save delegates. It replaces whatever db.dbData held
        /// before.
        /// </summary>
        private static void initData(PeDatabaseInfo db)
        {
            List<PeDBobjeditData> dbData = new List<PeDBobjeditData>();

            // Each entry starts with no record lists; Create, Addrec and Updrec add them on
            // demand, and loadObjs may fill them when Open runs.
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_GEOGCS,
                   new PeDBobjeditLoadRtn(PeDBobjeditGeogcs.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditGeogcs.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_PROJCS,
                    new PeDBobjeditLoadRtn(PeDBobjeditProjcs.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditProjcs.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_VERTCS,
                    new PeDBobjeditLoadRtn(PeDBobjeditVertcs.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditVertcs.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_GEOXYZCS,
                    new PeDBobjeditLoadRtn(PeDBobjeditGeoxyzcs.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditGeoxyzcs.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_HVCOORDSYS,
                    new PeDBobjeditLoadRtn(PeDBobjeditHVCoordsys.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditHVCoordsys.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_DATUM,
                    new PeDBobjeditLoadRtn(PeDBobjeditDatum.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditDatum.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_VDATUM,
                    new PeDBobjeditLoadRtn(PeDBobjeditVDatum.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditVDatum.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_GEOGTRAN,
                    new PeDBobjeditLoadRtn(PeDBobjeditGeogtran.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditGeogtran.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_VERTTRAN,
                    new PeDBobjeditLoadRtn(PeDBobjeditVerttran.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditVerttran.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_ANGUNIT,
                    new PeDBobjeditLoadRtn(PeDBobjeditAngunit.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditAngunit.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_LINUNIT,
                    new PeDBobjeditLoadRtn(PeDBobjeditLinunit.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditLinunit.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_AREAUNIT,
                new PeDBobjeditLoadRtn(PeDBobjeditAreaunit.load),
                                  new PeDBobjeditSaveRtn(PeDBobjeditAreaunit.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_PRIMEM,
                    new PeDBobjeditLoadRtn(PeDBobjeditPrimem.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditPrimem.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_SPHEROID,
                    new PeDBobjeditLoadRtn(PeDBobjeditSpheroid.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditSpheroid.save)));
            dbData.Add(new PeDBobjeditData(PeDefs.PE_TYPE_METADATA,
                    new PeDBobjeditLoadRtn(PeDBobjeditMetadata.load),
                                      new PeDBobjeditSaveRtn(PeDBobjeditMetadata.save)));
            // The table is assigned only once it is complete, so db.dbData never points at a
            // partly built list.
            db.dbData = dbData;
        }

        /// <summary>
        /// Opens the database whose directory is db.dbName and returns PE_ERR_NO_ERROR or -1. A
        /// write-mode open may create the directory and succeeds even when no records load; a
        /// read-only open fails when the loaded mask is zero.
        /// </summary>
        internal static int Open(PeDatabaseInfo db)
        {
            // objectedit check dir exists.
            if (!System.IO.Directory.Exists(db.dbName) &&
                (db.dbMode & PeDatabase.DB_MODE_WRITE) != 0)
            {
                // The directory is created only in write mode; a read-only open of a missing
                // directory fails at the next check.
                System.IO.Directory.CreateDirectory(db.dbName);
            }
            // Checked again because the first test only creates the directory in write mode; in
            // read mode a missing directory still ends the open here.
            if (!System.IO.Directory.Exists(db.dbName))
            {
                return -1;
            }

            // initData must come first so that loadObjs receives a db whose dbData already has an
            // entry for every supported type.
            initData(db);
            PeDBobjeditLoad.loadObjs(db);
            // if database mask is 0 and write not set the return -1
            if (db.dbMask == 0 && (db.dbMode & PeDatabase.DB_MODE_WRITE) == 0)
            {
                // Drops the table on failure, so an open that returns -1 leaves no per-type data
                // behind.
                db.dbData = null;
                return -1;
            }

            // A null or one-character option string is skipped, and dbReservedInt keeps its old
            // value.
            if (db.dbUopt != null && db.dbUopt.Length > 1)
            {
                // Each "|"-separated word is compared on its own. For example "macro|noname" gives
                // 0x0001 | 0x0004 = 0x0005, and words not listed below add nothing.
                string[] line = PeString.parseLine(db.dbUopt, "|");
                int i;
                int opt = 0;
                for (i = 0; i < line.Length; i++)
                {
                    if (PeString.equals(line[i], "macro"))
                    {
                        opt |= OBJEDIT_OPT_MACRO;
                    }
                    else if (PeString.equals(line[i], "ml"))
                    {
                        opt |= OBJEDIT_OPT_ML;
                    }
                    else if (PeString.equals(line[i], "noname"))
                    {
                        opt |= OBJEDIT_OPT_NONAME;
                    }
                }
                // The flags are stored only when the option string is long enough to be parsed;
                // later code reads them from dbReservedInt.
                db.dbReservedInt = opt;
            }
            // The reported version is fixed at 10.1.0 whatever the loaded records contain.
            db.dbVerMajor = 10;
            db.dbVerMinor = 1;
            db.dbVerRelease = 0;

            return PeExceptionDefs.PE_ERR_NO_ERROR;
        }

        /// <summary>
        /// Passes the table to the saver with zero object and record types, then drops it. The save
        /// runs first because it needs the lists still attached to db.
        /// </summary>
        internal static void Close(PeDatabaseInfo db)
        {
            PeDBobjeditSave.saveObjs(db, 0, 0);

            // After this, db has no per-type table until Open runs again.
            db.dbData = null;
        }

        /// <summary>
        /// Returns the bit mask of object types. Create ORs a type into it, and Open treats zero as
        /// an empty database when not in write mode.
        /// </summary>
        internal static int Mask(PeDatabaseInfo db)
        {
            return db.dbMask;
        }

        /// <summary>
        /// Makes sure the record list for rectype exists on the given type's entry and ORs objtype
        /// into dbMask. An existing list is kept as it is, so calling this twice is harmless.
        /// </summary>
        internal static int Create(PeDatabaseInfo db, int objtype, int rectype)
        {
            // Returns -1 when the type has no entry, for example a type that initData does not
            // register.
            PeDBobjeditData data = PeDBobjeditUtils.findData(db, objtype);
            if (data == null)
            {
                return -1;
            }

            switch (rectype)
            {
                case PeDatabase.DB_REC_OBJ:
                    if (data.vec_data == null)
                    {
                        data.vec_data = new List<PeFactoryObj>();
                    }
                    // The mask bit is set even when the list was already there, and no dirty flag
                    // is touched, so an empty new list does not by itself count as a change.
                    db.dbMask |= objtype;
                    return PeExceptionDefs.PE_ERR_NO_ERROR;
                case PeDatabase.DB_REC_CHG:
                    // Metadata has only object records; a change, deprecation or synonym list for
                    // it is refused with -1.
                    if (objtype == PeDefs.PE_TYPE_METADATA)
                    {
                        return -1;
                    }
                    if (data.vec_chgs == null)
                    {
                        data.vec_chgs = new List<PeFactoryObjCodechange>();
                    }
                    db.dbMask |= objtype;
                    return PeExceptionDefs.PE_ERR_NO_ERROR;
                case PeDatabase.DB_REC_DEP:
                    if (objtype == PeDefs.PE_TYPE_METADATA)
                    {
                        return -1;
                    }
                    if (data.vec_deps == null)
                    {
                        data.vec_deps = new List<PeFactoryObjDeprecated>();
                    }
                    db.dbMask |= objtype;
                    return PeExceptionDefs.PE_ERR_NO_ERROR;
                case PeDatabase.DB_REC_SYN:
                    if (objtype == PeDefs.PE_TYPE_METADATA)
                    {
                        return -1;
                    }
                    if (data.vec_syns == null)
                    {
                        data.vec_syns = new List<PeFactoryObjSynonym>();
                    }
                    db.dbMask |= objtype;
                    return PeExceptionDefs.PE_ERR_NO_ERROR;
                default:
                    return -1;
            }
        }


        /// <summary>
        /// Clears one record list for the type and marks it dirty, so the next save can write the
        /// emptied state. The type's bit in dbMask stays set.
        /// </summary>
        internal static int Delete(PeDatabaseInfo db, int objtype, int rectype)
        {
            PeDBobjeditData data = PeDBobjeditUtils.findData(db, objtype);
            if (data == null)
            {
                return -1;
            }

            switch (rectype)
            {
                case PeDatabase.DB_REC_OBJ:
                    // Afterwards Count returns 0 and Index returns null for this list until
                    // Addrec, Updrec or Create makes a new empty one.
                    data.vec_data = null;
                    data.dirty_data = true;
                    return PeExceptionDefs.PE_ERR_NO_ERROR;
                case PeDatabase.DB_REC_CHG:
                    data.vec_chgs = null;
                    data.dirty_chgs = true;
                    return PeExceptionDefs.PE_ERR_NO_ERROR;
                case PeDatabase.DB_REC_DEP:
                    data.vec_deps = null;
                    data.dirty_deps = true;
                    return PeExceptionDefs.PE_ERR_NO_ERROR;
                case PeDatabase.DB_REC_SYN:
                    data.vec_syns = null;
                    data.dirty_syns = true;
                    return PeExceptionDefs.PE_ERR_NO_ERROR;
                default:
                    return -1;
            }
        }

        /// <summary>
        /// Saves only the given object and record type through PeDBobjeditSave. It reports success
        /// whatever the save routine does, because no result is read from it.
        /// </summary>
        internal static int Flush(PeDatabaseInfo db, int objtype, int rectype)
        {
            PeDBobjeditSave.saveObjs(db, objtype, rectype);
            return PeExceptionDefs.PE_ERR_NO_ERROR;
        }

        /// <summary>
        /// Adds a record if no record with an equal key is there. It returns PE_ERR_NO_ERROR when
        /// added, and -1 when the key is a duplicate, the type has no entry, or rectype is unknown.
        /// </summary>
        internal static int Addrec(PeDatabaseInfo db, int objtype,
                        int rectype, PeFactoryObj obj)
        {
            PeDBobjeditData data = PeDBobjeditUtils.findData(db, objtype);
            if (data == null)
            {
                return -1;
            }

            switch (rectype)
            {
                case PeDatabase.DB_REC_OBJ:
                    {
                        if (data.vec_data == null)
                        {
                            // Create makes the missing list first, so the first record of a type
                            // can be added without an explicit Create call.
                            Create(db, objtype, rectype);
                        }

                        int i;
                        if (objtype == PeDefs.PE_TYPE_METADATA)
                        {
                            // Metadata records are ordered by type and code and all others by code
                            // alone. The same comparer must be used for search and sort, or
                            // BinarySearch would work on a list that is not in its order.
                            i = data.vec_data.BinarySearch(obj, new PeDBobjeditCompareTypeCode());
                        }
                        else
                        {
                            i = data.vec_data.BinarySearch(obj, new PeDBobjeditCompareCode());
                        }
                        // A negative result means no equal key. For example, with codes [100, 300]
                        // and a new 200, BinarySearch returns ~1 = -2, so the record is appended
                        // and the sort below gives [100, 200, 300].
                        if (i < 0)
                        {
                            // Appending and then sorting the whole list restores the sorted order
                            // that every later BinarySearch on this list relies on.
                            data.vec_data.Add(obj);
                            data.dirty_data = true;
                            if (objtype == PeDefs.PE_TYPE_METADATA)
                            {
                                data.vec_data.Sort(new PeDBobjeditCompareTypeCode());
                            }
                            else
                            {
                                data.vec_data.Sort(new PeDBobjeditCompareCode());
                            }
                            return PeExceptionDefs.PE_ERR_NO_ERROR;
                        }
                    }
                    // Reached only when the key already exists; the list is left unchanged and the
                    // method returns -1.
                    break;
                case PeDatabase.DB_REC_CHG:
                    {
                        if (data.vec_chgs == null)
                        {
                            Create(db, objtype, rectype);
                        }

                        // The record is cast to the list's element type, so passing an object of
                        // another class throws InvalidCastException before anything is changed.
                        int i = data.vec_chgs.BinarySearch((PeFactoryObjCodechange)obj,
                            new PeDBobjeditCompareCodechange());
                        if (i < 0)
                        {
                            data.vec_chgs.Add((PeFactoryObjCodechange)obj);
                            data.dirty_chgs = true;
                            data.vec_chgs.Sort(new PeDBobjeditCompareCodechange());
                            return PeExceptionDefs.PE_ERR_NO_ERROR;
                        }
                    }
                    break;
                case PeDatabase.DB_REC_DEP:
                    {
                        if (data.vec_deps == null)
                        {
                            Create(db, objtype, rectype);
                        }
                        int i =
                        data.vec_deps.BinarySearch((PeFactoryObjDeprecated)obj,
                            new PeDBobjeditCompareDeprecated());
                        if (i < 0)
                        {
                            data.vec_deps.Add((PeFactoryObjDeprecated)obj);
                            data.dirty_deps = true;
                            data.vec_deps.Sort(new PeDBobjeditCompareDeprecated());
                            return PeExceptionDefs.PE_ERR_NO_ERROR;
                        }
                    }
                    break;
                case PeDatabase.DB_REC_SYN:
                    {
                        if (data.vec_syns == null)
                        {
                            Create(db, objtype, rectype);
                        }
                        int i = data.vec_syns.BinarySearch((PeFactoryObjSynonym)obj,
                              new PeDBobjeditCompareSynonymS());
                        if (i < 0)
                        {
                            data.vec_syns.Add((PeFactoryObjSynonym)obj);
                            data.dirty_syns = true;
                            data.vec_syns.Sort(new PeDBobjeditCompareSynonymS());
                            return PeExceptionDefs.PE_ERR_NO_ERROR;
                        }
                    }
                    break;
            }
            return -1;
        }
        /// <summary>
        /// Inserts or replaces: it adds the record like Addrec when its key is not present, and
        /// otherwise overwrites the stored record with the same key. Both cases mark the list
        /// dirty.
        /// </summary>
        internal static int Updrec(PeDatabaseInfo db, int objtype, int rectype, PeFactoryObj obj)
        {
            PeDBobjeditData data = PeDBobjeditUtils.findData(db, objtype);
            if (data == null)
            {
                return -1;
            }

            switch (rectype)
            {
                case PeDatabase.DB_REC_OBJ:
                    {
                        if (data.vec_data == null)
                        {
                            Create(db, objtype, rectype);
                        }

                        int i;
                        if (objtype == PeDefs.PE_TYPE_METADATA)
                        {
                            i = data.vec_data.BinarySearch(obj, new PeDBobjeditCompareTypeCode());
                        }
                        else
                        {
                            i = data.vec_data.BinarySearch(obj, new PeDBobjeditCompareCode());
                        }
                        if (i < 0)
                        {
                            data.vec_data.Add(obj);
                            data.dirty_data = true;
                            if (objtype == PeDefs.PE_TYPE_METADATA)
                            {
                                data.vec_data.Sort(new PeDBobjeditCompareTypeCode());
                            }
                            else
                            {
                                data.vec_data.Sort(new PeDBobjeditCompareCode());
                            }
                            return PeExceptionDefs.PE_ERR_NO_ERROR;
                        }
                        // Replacing in place needs no re-sort: the new record compares equal to
                        // the one at i, so it takes the same position in the order.
                        data.vec_data[i] = obj;
                        data.dirty_data = true;
                        return PeExceptionDefs.PE_ERR_NO_ERROR;
                    }
                    break;
                case PeDatabase.DB_REC_CHG:
                    {
                        if (data.vec_chgs == null)
                        {
                            Create(db, objtype, rectype);
                        }
                        int i = data.vec_chgs.BinarySearch((PeFactoryObjCodechange)obj,
                            new PeDBobjeditCompareCodechange());
                        if (i < 0)
                        {
                            data.vec_chgs.Add((PeFactoryObjCodechange)obj);
                            data.dirty_chgs = true;
                            data.vec_chgs.Sort(new PeDBobjeditCompareCodechange());
                            return PeExceptionDefs.PE_ERR_NO_ERROR;
                        }
                        data.vec_chgs[i] = (PeFactoryObjCodechange)obj;
                        data.dirty_chgs = true;
                        return PeExceptionDefs.PE_ERR_NO_ERROR;
                    }
                    break;
                case PeDatabase.DB_REC_DEP:
                    {
                        if (data.vec_deps == null)
                        {
                            Create(db, objtype, rectype);
                        }
                        int i = data.vec_deps.BinarySearch((PeFactoryObjDeprecated)obj,
                            new PeDBobjeditCompareDeprecated());
                        if (i < 0)
                        {
                            data.vec_deps.Add((PeFactoryObjDeprecated)obj);
                            data.dirty_deps = true;
                            data.vec_deps.Sort(new PeDBobjeditCompareDeprecated());
                            return PeExceptionDefs.PE_ERR_NO_ERROR;
                        }
                        data.vec_deps[i] = (PeFactoryObjDeprecated)obj;
                        data.dirty_deps = true;
                        return PeExceptionDefs.PE_ERR_NO_ERROR;
                    }
                    break;
                case PeDatabase.DB_REC_SYN:
                    {
                        if (data.vec_syns == null)
                        {
                            Create(db, objtype, rectype);
                        }
                        int i = data.vec_syns.BinarySearch((PeFactoryObjSynonym)obj,
                              new PeDBobjeditCompareSynonymS());
                        if (i < 0)
                        {
                            data.vec_syns.Add((PeFactoryObjSynonym)obj);
                            data.dirty_syns = true;
                            data.vec_syns.Sort(new PeDBobjeditCompareSynonymS());
                            return PeExceptionDefs.PE_ERR_NO_ERROR;
                        }
                        data.vec_syns[i] = (PeFactoryObjSynonym)obj;
                        data.dirty_syns = true;
                        return PeExceptionDefs.PE_ERR_NO_ERROR;
                    }
                    break;
            }

            // Reached only for an unknown record type, since the found and not-found paths both
            // return or change the list. A successful in-place replace returns success before
            // reaching here.
            return -1;
        }

        /// <summary>
        /// Removes the record whose key matches, building a probe record that holds only the key
        /// fields so BinarySearch can compare it. A missing list or a missing key still returns
        /// success; only an unknown type or rectype returns -1.
        /// </summary>
        internal static int Delrec(PeDatabaseInfo db, int objtype, int rectype,
                PeDatabaseKey key)
        {
            PeDBobjeditData data = PeDBobjeditUtils.findData(db, objtype);
            if (data == null)
            {
                return -1;
            }

            switch (rectype)
            {
                case PeDatabase.DB_REC_OBJ:
                    {
                        if (data.vec_data != null)
                        {
                            int i;
                            if (objtype == PeDefs.PE_TYPE_METADATA)
                            {
                                // The key's class must match the record type: type and code for
                                // metadata, code for other objects, changes and deprecations, and
                                // name for synonyms. Another class throws InvalidCastException.
                                PeDatabaseKeyTypeCode kdata = (PeDatabaseKeyTypeCode)key;
                                PeFactoryObjMetadata t = new PeFactoryObjMetadata();
                                t.mHdr.setCode(kdata.code, null, null);
                                t.mType = kdata.type;
                                i = data.vec_data.BinarySearch(t, new PeDBobjeditCompareTypeCode());
                            }
                            else
                            {
                                PeDatabaseKeyCode kdata = (PeDatabaseKeyCode)key;
                                PeFactoryObj t = new PeFactoryObj();
                                t.mHdr.setCode(kdata.code, null, null);
                                i = data.vec_data.BinarySearch(t, new PeDBobjeditCompareCode());
                            }

                            // Only an exact match is removed; removal keeps the remaining elements
                            // in sorted order, so no re-sort is needed.
                            if (i >= 0)
                            {
                                data.vec_data.RemoveAt(i);
                                data.dirty_data = true;
                            }
                        }
                        // Success is returned whether or not anything was removed, so callers
                        // cannot use the result to learn that the key existed.
                        return PeExceptionDefs.PE_ERR_NO_ERROR;
                    }
                case PeDatabase.DB_REC_CHG:
                    {
                        /* cannot del data out of memory.
                         */
                        if (data.vec_chgs != null)
                        {
                            PeDatabaseKeyCode kdata = (PeDatabaseKeyCode)key;
                            PeFactoryObjCodechange t =
                                new PeFactoryObjCodechange(objtype, kdata.code, 0);
                            int i = data.vec_chgs.BinarySearch(t, new PeDBobjeditCompareCodechange());
                            if (i >= 0)
                            {
                                data.vec_chgs.RemoveAt(i);
                                data.dirty_chgs = true;
                            }
                        }
                        return PeExceptionDefs.PE_ERR_NO_ERROR;
                    }
                case PeDatabase.DB_REC_DEP:
                    {
                        /* cannot del data out of memory.
                         */
                        if (data.vec_deps != null)
                        {
                            PeDatabaseKeyCode kdata = (PeDatabaseKeyCode)key;
                            PeFactoryObjDeprecated t =
                                new PeFactoryObjDeprecated(objtype, kdata.code, 0);
                            int i = data.vec_deps.BinarySearch(t,
                                    new PeDBobjeditCompareDeprecated());
                            if (i >= 0)
                            {
                                data.vec_deps.RemoveAt(i);
                                data.dirty_deps = true;
                            }
                        }
                        return PeExceptionDefs.PE_ERR_NO_ERROR;
                    }
                case PeDatabase.DB_REC_SYN:
                    {
                        /* cannot del data out of memory.
                         */
                        if (data.vec_syns != null)
                        {
                            // The probe carries only the name; authority and the other fields are
                            // null or false, so the synonym comparer matches on what the probe
                            // sets.
                            PeDatabaseKeyName kdata = (PeDatabaseKeyName)key;
                            PeFactoryObjSynonym t =
                                new PeFactoryObjSynonym(objtype, kdata.name,
                                                  null, null, false);
                            int i = data.vec_syns.BinarySearch(t,
                                 new PeDBobjeditCompareSynonymS());
                            if (i >= 0)
                            {
                                data.vec_syns.RemoveAt(i);
                                data.dirty_syns = true;
                            }
                        }
                        return PeExceptionDefs.PE_ERR_NO_ERROR;
                    }
            }

            return -1;
        }

        /// <summary>
        /// Returns the number of records in one list. It gives 0 for an unknown type, a missing
        /// list or an unknown rectype, so 0 does not distinguish these cases.
        /// </summary>
        internal static int Count(PeDatabaseInfo db, int objtype, int rectype)
        {
            PeDBobjeditData data = PeDBobjeditUtils.findData(db, objtype);
            if (data == null)
            {
                return 0;
            }
            switch (rectype)
            {
                case PeDatabase.DB_REC_OBJ:
                    if (data.vec_data != null)
                    {
                        return data.vec_data.Count;
                    }
                    return 0;
                case PeDatabase.DB_REC_CHG:
                    if (data.vec_chgs != null)
                    {
                        return data.vec_chgs.Count;
                    }
                    return 0;
                case PeDatabase.DB_REC_DEP:
                    if (data.vec_deps != null)
                    {
                        return data.vec_deps.Count;
                    }
                    return 0;
                case PeDatabase.DB_REC_SYN:
                    if (data.vec_syns != null)
                    {
                        return data.vec_syns.Count;
                    }
                    return 0;
            }

            return 0;
        }

        /// <summary>
        /// Returns the n-th record of a list, with n counted in the list's sorted order, so
        /// positions change after any add or remove. The result is null when n is out of range, the
        /// list is missing or rectype is unknown.
        /// </summary>
        internal static PeFactoryObj Index(PeDatabaseInfo db, int objtype,
                        int rectype, int n)
        {
            PeDBobjeditData data = PeDBobjeditUtils.findData(db, objtype);
            PeFactoryObj obj = null;
            if (data == null)
            {
                return null;
            }
            switch (rectype)
            {
                case PeDatabase.DB_REC_OBJ:
                    {
                        if (data.vec_data != null)
                        {
                            // Negative and too-large n are both treated as no record instead of
                            // being allowed to throw.
                            if (n >= 0 && n < data.vec_data.Count)
                            {
                                obj = data.vec_data[n];
                            }
                        }
                    }
                    break;
                case PeDatabase.DB_REC_CHG:
                    {
                        if (data.vec_chgs != null)
                        {
                            if (n >= 0 && n < data.vec_chgs.Count)
                            {
                                obj = data.vec_chgs[n];
                            }
                        }
                    }
                    break;
                case PeDatabase.DB_REC_DEP:
                    {
                        if (data.vec_deps != null)
                        {
                            if (n >= 0 && n < data.vec_deps.Count)
                            {
                                obj = data.vec_deps[n];
                            }
                        }
                    }
                    break;
                case PeDatabase.DB_REC_SYN:
                    {
                        if (data.vec_syns != null)
                        {
                            if (n >= 0 && n < data.vec_syns.Count)
                            {
                                obj = data.vec_syns[n];
                            }
                        }
                    }
                    break;
            }

            if (obj != null)
            {
                // The caller gets the result of clone, not the reference stored in the list.
                return obj.clone();
            }

            return null;
        }

        /// <summary>
        /// Looks up one record by key and returns what clone gives for it, or null. How the key is
        /// read depends on keytype: code and type-code keys use BinarySearch, while name, new-code
        /// and authority-synonym keys scan the list and take the first match in sorted order.
        /// </summary>
        internal static PeFactoryObj Search(PeDatabaseInfo db,
                        int objtype, int rectype,
                        PeDatabaseKey key, int keytype)
        {
            PeDBobjeditData data = PeDBobjeditUtils.findData(db, objtype);
            PeFactoryObj obj = null;
            if (data == null)
            {
                return null;
            }

            switch (rectype)
            {
                case PeDatabase.DB_REC_OBJ:
                    {
                        if (data.vec_data != null)
                        {
                            // A keytype not handled for this record type leaves obj null, so the
                            // method returns null.
                            switch (keytype)
                            {
                                case PeDatabase.DB_KEY_CODE:
                                    {
                                        PeDatabaseKeyCode kdata = (PeDatabaseKeyCode)key;
                                        // The probe holds only the code; it is compared with the
                                        // code comparer used to sort non-metadata object lists.
                                        PeFactoryObj t =
                                            new PeFactoryObj(objtype);
                                        t.mHdr.setCode(kdata.code, null, null);
                                        int i = data.vec_data.BinarySearch(t, new PeDBobjeditCompareCode());
                                        if (i >= 0)
                                        {
                                            obj = data.vec_data[i];
                                        }
                                    }
                                    break;
                                case PeDatabase.DB_KEY_NAME:
                                    {
                                        PeDatabaseKeyName kdata = (PeDatabaseKeyName)key;
                                        int i;
                                        // Names are not the sort key here, so this is a linear
                                        // scan, and with duplicate names only the first in code
                                        // order is returned.
                                        for (i = 0; i < data.vec_data.Count; i++)
                                        {
                                            if (PeString.equals(kdata.name, data.vec_data[i].mHdr.getName()))
                                            {
                                                obj = data.vec_data[i];
                                                break;
                                            }
                                        }
                                    }
                                    break;
                                case PeDatabase.DB_KEY_TYPECODE:
                                    {
                                        // For metadata lists, which are sorted by type then code;
                                        // the probe sets both so the search matches the sort
                                        // order.
                                        PeDatabaseKeyTypeCode kdata = (PeDatabaseKeyTypeCode)key;
                                        PeFactoryObjMetadata t = new PeFactoryObjMetadata();
                                        t.mHdr.setCode(kdata.code, null, null);
                                        t.mType = kdata.type;
                                        int i = data.vec_data.BinarySearch(t, new PeDBobjeditCompareTypeCode());
                                        if (i >= 0)
                                        {
                                            obj = data.vec_data[i];
                                        }
                                    }
                                    break;
                            }
                        }
                    }
                    break;
                case PeDatabase.DB_REC_CHG:
                    {
                        if (data.vec_chgs != null)
                        {
                            // Both change key types carry a plain code, read before the keytype is
                            // examined, so the key must be a PeDatabaseKeyCode here.
                            int code = ((PeDatabaseKeyCode)key).code;
                            switch (keytype)
                            {
                                case PeDatabase.DB_KEY_CODE_OLD:
                                    {
                                        // Searches by the old code with the same comparer the list
                                        // is sorted by.
                                        PeFactoryObjCodechange t =
                                            new PeFactoryObjCodechange(0, code, 0);
                                        int i = data.vec_chgs.BinarySearch(t, new PeDBobjeditCompareCodechange());
                                        if (i >= 0)
                                        {
                                            obj = data.vec_chgs[i];
                                        }
                                    }
                                    break;
                                case PeDatabase.DB_KEY_CODE_NEW:
                                    {
                                        int i;
                                        // Looked up by new_code with a scan rather than
                                        // BinarySearch, so the first matching change in list order
                                        // is returned.
                                        for (i = 0; i < data.vec_chgs.Count; i++)
                                        {
                                            if (code == data.vec_chgs[i].new_code)
                                            {
                                                obj = data.vec_chgs[i];
                                                break;
                                            }
                                        }
                                    }
                                    break;
                            }
                        }
                    }
                    break;
                case PeDatabase.DB_REC_DEP:
                    {
                        if (data.vec_deps != null)
                        {
                            // Deprecation records are found only by code; any other keytype
                            // returns null.
                            if (keytype == PeDatabase.DB_KEY_CODE)
                            {
                                int code = ((PeDatabaseKeyCode)key).code;
                                PeFactoryObjDeprecated t =
                                    new PeFactoryObjDeprecated(objtype, code, 0);
                                int i = data.vec_deps.BinarySearch(t, new PeDBobjeditCompareDeprecated());
                                if (i >= 0)
                                {
                                    obj = data.vec_deps[i];
                                }
                            }
                        }
                    }
                    break;
                case PeDatabase.DB_REC_SYN:
                    {
                        if (data.vec_syns != null)
                        {
                            // Both synonym key types read name and authority from a
                            // PeDatabaseKeySynonym.
                            if (keytype == PeDatabase.DB_KEY_SYNONYM_S ||
                                keytype == PeDatabase.DB_KEY_SYNONYM_A)
                            {
                                string name = ((PeDatabaseKeySynonym)key).name;
                                string auth = ((PeDatabaseKeySynonym)key).auth;
                                int i = -1;
                                if (keytype == PeDatabase.DB_KEY_SYNONYM_S)
                                {
                                    // The name goes in the position used by the synonym list's
                                    // sort order, so this can be a binary search.
                                    PeFactoryObjSynonym t =
                                        new PeFactoryObjSynonym(objtype, name,
                                                    null, auth, false);
                                    i = data.vec_syns.BinarySearch(t,
                                         new PeDBobjeditCompareSynonymS());
                                }
                                else
                                {
                                    int j;
                                    // The name is placed in the third argument instead, and
                                    // compareSynA is applied to each element, so this lookup is a
                                    // linear scan.
                                    PeFactoryObjSynonym t =
                                         new PeFactoryObjSynonym(objtype,
                                                   null, name, auth, false);
                                    for (j = 0; j < data.vec_syns.Count; j++)
                                    {
                                        // Zero from compareSynA counts as a match; the first
                                        // matching index ends the scan.
                                        if (PeDBobjeditUtils.compareSynA(t, data.vec_syns[j]) == 0)
                                        {
                                            i = j;
                                            break;
                                        }
                                    }
                                }
                                if (i >= 0)
                                {
                                    obj = data.vec_syns[i];
                                }
                            }
                        }
                    }
                    break;
            }

            if (obj != null)
            {
                // As in Index, the stored record is not handed out directly; the caller gets the
                // result of clone.
                return obj.clone();
            }

            return null;
        }
    }
}

namespace ESRI.ArcGIS.PE.DB.Builtin
{
    /// <summary>
    /// Built-in table of vertical transformation method entries, each pairing an integer code with
    /// a name string.
    /// </summary>
    class PeDBbuiltinVTMethodDef
    {
        /// <summary>
        /// Rows are ordered by name, not by code, so a lookup by code must not assume ascending
        /// codes.
        /// </summary>
        static PeDBbuiltinDefEntry[] list =
        {
            new PeDBbuiltinDefEntry(129861, "PE_VTMTH_EGM84"),
            new PeDBbuiltinDefEntry(129961, "PE_VTMTH_EGM84_NS"),
            new PeDBbuiltinDefEntry(129661, "PE_VTMTH_EGM96"),
            new PeDBbuiltinDefEntry(129761, "PE_VTMTH_EGM96_NS"),
            new PeDBbuiltinDefEntry(129665, "PE_VTMTH_GEOID"),
            new PeDBbuiltinDefEntry(129658, "PE_VTMTH_VERTCON"),
            new PeDBbuiltinDefEntry(129616, "PE_VTMTH_VERTICAL_OFFSET"),
            new PeDBbuiltinDefEntry(129657, "PE_VTMTH_VERTICAL_OFFSET_SLOPE"),
            new PeDBbuiltinDefEntry(129600, "PE_VTMTH_VTGRIDFILE")
        };

        /// <summary>
        /// Returns the static array itself, so any change a caller makes to it is seen by every
        /// later caller.
        /// </summary>
        internal static PeDBbuiltinDefEntry[] getList()
        {
            return list;
        }
    }

    class PeDBbuiltinGeoxyzcsChg
    {
        static int[][] list;

        internal static int[][] getList()
        {
            return list;
        }
    }

    class PeDBbuiltinGeogtranDep
    {
        /// <summary>
        /// Each row is a two-element array, and rows are in ascending order of their first value.
        /// </summary>
        static int[][] list =
        {
            new int[] { 1086, 64},
            new int[] { 1282, 32},
            new int[] { 1328, 32},
            new int[] { 1329, 32},
            new int[] { 1585, 64},
            new int[] { 1894, 32},
            new int[] { 1907, 32},
            new int[] { 1911, 32},
            new int[] { 1919, 64},
            new int[] { 1934, 64},
            new int[] { 1960, 64},
            new int[] { 1999, 64},
            new int[] { 8111, 32},
        };

        /// <summary>
        /// Returns the shared static array, not a copy.
        /// </summary>
        internal static int[][] getList()
        {
            return list;
        }
    }
}
