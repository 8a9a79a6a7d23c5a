/*
 * Stores a parts catalog in a SQL Server Compact database: part types, parts, categories and their
 * per-part values, additional info fields with their selectable values, symbol settings, a single
 * catalog info row and the schema version row. Most reads seek a named table index with key values
 * and turn each matching row into a domain object through one converter per table. Writes build
 * their work in a lambda and pass it to ExecuteInTransaction, whose override here also stamps
 * CatalogInfo with the current time in the same transaction and then serializes the catalog info
 * to a file beside the database, unless DeferTimeStamp is set. The catalog id and the catalog info
 * used for timestamping are cached in fields after the first read that finds a row.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlServerCe;
using System.IO;
using System.Linq;
using System.Reflection;
using SELVEREN.Aspect.Features.Catalog;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Catalog
{
    /// <summary>
    /// Implements ICatalogStorage on top of the SqlCeDatabase base class, which supplies the
    /// command, result set, seek and transaction helpers used by every method here.
    /// </summary>
    public class SqlCeCatalogStorage : SqlCeDatabase, ICatalogStorage
    {
        /// <summary>
        /// Index on AdditionalInfoFields keyed by part type name alone, so that all fields of one
        /// part type can be listed with a single seek.
        /// </summary>
        private const string ADDITIONAL_INFO_FIELDS_PART_TYPE_NAME_INDEX = "ID_AdditionalInfoFields_PartTypeName";

        private const string ADDITIONAL_INFO_FIELDS_TABLE_NAME = "AdditionalInfoFields";

        private const string ADDITIONAL_INFO_FIELDS_TABLE_PRIMARYKEY = "PK_AdditionalInfoFields";

        private const string CATALOG_INFO_TABLE_NAME = "CatalogInfo";

        private const string CATEGORIES_PART_TYPE_NAME_INDEX = "ID_Categories_PartTypeName";

        private const string CATEGORIES_TABLE_NAME = "Categories";

        private const string CATEGORIES_TABLE_PRIMARY_KEY = "PK_Categories";

        /// <summary>
        /// Index on CategoryValues keyed by category name and part type name, without the part key,
        /// so that one category's values across all parts can be scanned.
        /// </summary>
        private const string CATEGORY_VALUES_CATEGORY_KEY_INDEX = "ID_Categories_CategoryKey";

        /// <summary>
        /// Index on CategoryValues keyed by part id and client id, so that all values of one part
        /// are read as one contiguous range.
        /// </summary>
        private const string CATEGORY_VALUES_PART_KEY_INDEX = "ID_CategoryValues_PartKey";

        private const string CATEGORY_VALUES_TABLE_NAME = "CategoryValues";

        private const string CATEGORY_VALUES_TABLE_PRIMARY_KEY = "PK_CategoryValues";

        private const string PART_TABLE_NAME = "Parts";

        private const string PART_TABLE_PRIMARY_KEY = "PK_Parts";

        private const string PART_TYPE_TABLE_NAME = "PartTypes";

        private const string PART_TYPE_TABLE_PRIMARY_KEY = "PK_PartTypes";

        /// <summary>
        /// Index on SelectableValues keyed by field name, then part type name; every seek on it
        /// passes the values in that order.
        /// </summary>
        private const string SELECTABLE_VALUES_TABLE_INDEX = "IX_SelectableValues";

        private const string SELECTABLE_VALUES_TABLE_NAME = "SelectableValues";

        private const string SYMBOL_SETTINGS_TABLE_KEY = "PK_SymbolSettings";

        private const string SYMBOL_SETTINGS_TABLE_NAME = "SymbolSettings";

        /// <summary>
        /// Schema version 1.5, exposed as a public static value that other code can compare a
        /// database against.
        /// </summary>
        public static readonly SchemaVersion CurrentVersion = new SchemaVersion(1, 5);

        /// <summary>
        /// One converter per table maps between result set rows and domain objects; each is created
        /// once in the constructor and reused by every call.
        /// </summary>
        private readonly SqlCeAdditionalInfoFieldConverter _additionalInfoFieldConverter;

        private readonly SqlCeCatalogInfoConverter _catalogInfoConverter;

        private readonly SqlCeCategoryConverter _categoryConverter;

        private readonly SqlCeCategoryValueConverter _categoryValueConverter;

        /// <summary>
        /// Path of the catalog info file that sits beside the database file; it stays null when the
        /// database path has no directory part or no file name.
        /// </summary>
        private readonly string _infoFilePath;

        /// <summary>
        /// Guards serialization of the catalog info file, so that two threads finishing a write, or
        /// one finishing a write while another clears DeferTimeStamp, do not write the file at the
        /// same time.
        /// </summary>
        private readonly object _infoLock;

        private readonly XmlSerializer<CatalogInfo> _infoSerializer;

        private readonly SqlCeCatalogPartConverter _partConverter;

        private readonly SqlCeCatalogPartTypeConverter _partTypeConverter;

        private readonly SqlCeSymbolSettingsConverter _symbolSettingsConverter;

        /// <summary>
        /// Cache read by SetTimeStamp so that the in-memory catalog info gets the same
        /// LastEditedDate as the database row; Update clears it so the next SetTimeStamp reloads
        /// the row.
        /// </summary>
        private CatalogInfo _currentCatalogInfo;

        /// <summary>
        /// Cached catalog id; Guid.Empty means not yet loaded, so GetCatalogId keeps querying the
        /// database until a CatalogInfo row exists.
        /// </summary>
        private Guid _catalogId = Guid.Empty;

        /// <summary>
        /// While true, writes neither stamp CatalogInfo nor rewrite the info file; callers can set
        /// it for a batch of writes and clear it at the end.
        /// </summary>
        private bool _deferTimeStamp;

        public bool DeferTimeStamp
        {
            get
            {
                return this._deferTimeStamp;
            }
            // Setting the flag to true only records it; setting it to false also writes the
            // current catalog info file once, so a batch of deferred writes ends with a single
            // file write.
            set
            {
                this._deferTimeStamp = value;
                // No new timestamp is written here; the file gets whatever LastEditedDate the
                // CatalogInfo row already holds, and nothing is written when that table has no
                // row.
                if (!value)
                {
                    lock (this._infoLock)
                    {
                        CatalogInfo info = this.GetCatalogInfo();
                        if (info != null)
                        {
                            info.Serialize(this._infoSerializer, this._infoFilePath);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The base constructor receives the database path; the info file path is derived from it.
        /// For a path like a folder plus parts.sdf, the result is the same folder plus parts, a dot
        /// and the FileExtensions.ItemInfo extension.
        /// </summary>
        public SqlCeCatalogStorage(string filePath) : base(filePath)
        {
            this._additionalInfoFieldConverter = new SqlCeAdditionalInfoFieldConverter();
            this._catalogInfoConverter = new SqlCeCatalogInfoConverter();
            this._categoryConverter = new SqlCeCategoryConverter();
            this._categoryValueConverter = new SqlCeCategoryValueConverter();
            this._infoLock = new object();
            this._infoSerializer = new XmlSerializer<CatalogInfo>();
            this._partConverter = new SqlCeCatalogPartConverter();
            this._partTypeConverter = new SqlCeCatalogPartTypeConverter();
            this._symbolSettingsConverter = new SqlCeSymbolSettingsConverter();
            string directoryName = Path.GetDirectoryName(filePath);
            string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(filePath);
            // A bare file name with no folder gives an empty directory name, so the info file path
            // is left null in that case.
            if (!string.IsNullOrEmpty(directoryName) && !string.IsNullOrEmpty(fileNameWithoutExtension))
            {
                this._infoFilePath = Path.Combine(directoryName, string.Format("{0}.{1}", fileNameWithoutExtension, FileExtensions.ItemInfo));
            }
        }

        /// <summary>
        /// Reads the provisioned version pair from the first DatabaseInfo row. Both an empty table
        /// and a missing table give 0.0, which reads as a database that has never been provisioned.
        /// </summary>
        public override SchemaVersion GetProvisionedSchemaVersion()
        {
            SchemaVersion schemaVersion;
            try
            {
                using (SqlCeCommand command = GetCommand())
                {
                    command.CommandText = "SELECT ProvisionedMajorVersion, ProvisionedMinorVersion FROM DatabaseInfo;";
                    command.CommandType = System.Data.CommandType.Text;
                    using (SqlCeDataReader readerForSqlCommand = base.GetReaderForSqlCommand(command))
                    {
                        // Only the first row is read; the setters below keep DatabaseInfo to one
                        // row by updating it when it exists.
                        if (readerForSqlCommand.Read())
                        {
                            int major = readerForSqlCommand.GetInt32(0);
                            int minor = readerForSqlCommand.GetInt32(1);
                            schemaVersion = new SchemaVersion(major, minor);
                        }
                        else
                        {
                            schemaVersion = new SchemaVersion(0, 0);
                        }
                    }
                }
            }
            catch (DatabaseTableDoesNotExistException)
            {
                schemaVersion = new SchemaVersion(0, 0);
            }
            return schemaVersion;
        }

        /// <summary>
        /// Reads the schema version pair from the first DatabaseInfo row. Unlike the provisioned
        /// version, an empty or missing table gives 1.0, so a database without version info counts
        /// as the first schema.
        /// </summary>
        public override SchemaVersion GetSchemaVersion()
        {
            SchemaVersion schemaVersion;
            try
            {
                using (SqlCeCommand command = GetCommand())
                {
                    command.CommandText = "SELECT MajorVersion, MinorVersion FROM DatabaseInfo;";
                    command.CommandType = System.Data.CommandType.Text;
                    using (SqlCeDataReader readerForSqlCommand = base.GetReaderForSqlCommand(command))
                    {
                        if (readerForSqlCommand.Read())
                        {
                            int major = readerForSqlCommand.GetInt32(0);
                            int minor = readerForSqlCommand.GetInt32(1);
                            schemaVersion = new SchemaVersion(major, minor);
                        }
                        else
                        {
                            schemaVersion = new SchemaVersion(1, 0);
                        }
                    }
                }
            }
            catch (DatabaseTableDoesNotExistException)
            {
                schemaVersion = new SchemaVersion(1, 0);
            }
            return schemaVersion;
        }

        /// <summary>
        /// Writes the provisioned version into columns 2 and 3 of the single DatabaseInfo row,
        /// creating the row when the table is empty.
        /// </summary>
        public override void SetProvisionedSchemaVersion(SchemaVersion schemaVersion)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetResultSetForTable(sqlCeCommand, "DatabaseInfo"))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            sqlCeResultSet.SetInt32(2, schemaVersion.Major);
                            sqlCeResultSet.SetInt32(3, schemaVersion.Minor);
                        }
                        else
                        {
                            // A new row also needs the schema version columns; it gets 1.0, the
                            // same value GetSchemaVersion reports for an empty table, so creating
                            // the row does not change the schema version callers see.
                            SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(sqlCeResultSet);
                            updatableRecord.SetInt32(0, 1);
                            updatableRecord.SetInt32(1, 0);
                            updatableRecord.SetInt32(2, schemaVersion.Major);
                            updatableRecord.SetInt32(3, schemaVersion.Minor);
                            base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        }
                        base.UpdateResultSet(sqlCeResultSet, false);
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Inserts one part type row; the converter decides which columns are filled. The insert
        /// and the timestamp share one transaction.
        /// </summary>
        public void Add(CatalogFeatureType featureType)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetResultSetForTable(sqlCeCommand, "PartTypes"))
                    {
                        SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(sqlCeResultSet);
                        this._partTypeConverter.Fill(updatableRecord, featureType);
                        base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        base.UpdateResultSet(sqlCeResultSet);
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Inserts a part and writes the stored key back onto the object. The caller's key object
        /// is changed: its client id is set before the insert, and afterwards the whole Key is
        /// replaced.
        /// </summary>
        public void Add(CatalogFeature part)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetResultSetForTable(sqlCeCommand, "Parts"))
                    {
                        SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(sqlCeResultSet);
                        // Every new part is stamped with the process-wide current client id, so
                        // parts created by different clients can share an Id without colliding in
                        // the two-column primary key.
                        part.Key.ClientId = Key.CurrentClientId;
                        this._partConverter.Fill(updatableRecord, part);
                        try
                        {
                            base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        }
                        catch (DuplicateRecordException)
                        {
                            Key.GenerateNewClientId();
                            part.Key.ClientId = Key.CurrentClientId;
                            this._partConverter.Fill(updatableRecord, part);
                            base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        }
                        base.UpdateResultSet(sqlCeResultSet);
                        // The Id comes from the result set's current row after the update, and is
                        // combined with the client id used for the insert, so the caller can look
                        // the part up again with GetPart.
                        part.Key = new Key((int)sqlCeResultSet["Id"], part.Key.ClientId);
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Inserts one additional info field definition; its selectable values are stored
        /// separately through SetSelectableValues.
        /// </summary>
        public void Add(InFieldAttribute fieldAttribute)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetResultSetForTable(sqlCeCommand, "AdditionalInfoFields"))
                    {
                        SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(sqlCeResultSet);
                        this._additionalInfoFieldConverter.Fill(updatableRecord, fieldAttribute);
                        base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        base.UpdateResultSet(sqlCeResultSet);
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Inserts one category definition for a part type.
        /// </summary>
        public void Add(CatalogAttribute catalogAttribute)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetResultSetForTable(sqlCeCommand, "Categories"))
                    {
                        SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(sqlCeResultSet);
                        this._categoryConverter.Fill(updatableRecord, catalogAttribute);
                        base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        base.UpdateResultSet(sqlCeResultSet);
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Inserts one category value for a part. The primary key is part id, client id, category
        /// name and part type name, so each part holds at most one value per category.
        /// </summary>
        public void Add(CatalogAttributeValue catalogAttributeValue)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetResultSetForTable(sqlCeCommand, "CategoryValues"))
                    {
                        SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(sqlCeResultSet);
                        this._categoryValueConverter.Fill(updatableRecord, catalogAttributeValue);
                        base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        base.UpdateResultSet(sqlCeResultSet);
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Inserts symbol settings with the same client id stamping and single retry on a duplicate
        /// key as parts use, and then replaces the caller's Key with the stored Id and client id.
        /// </summary>
        public void Add(SymbolSettings symbolSettings)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetResultSetForTable(sqlCeCommand, "SymbolSettings"))
                    {
                        SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(sqlCeResultSet);
                        symbolSettings.Key.ClientId = Key.CurrentClientId;
                        this._symbolSettingsConverter.Fill(updatableRecord, symbolSettings);
                        try
                        {
                            base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        }
                        catch (DuplicateRecordException)
                        {
                            Key.GenerateNewClientId();
                            symbolSettings.Key.ClientId = Key.CurrentClientId;
                            this._symbolSettingsConverter.Fill(updatableRecord, symbolSettings);
                            base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        }
                        base.UpdateResultSet(sqlCeResultSet);
                        symbolSettings.Key = new Key((int)sqlCeResultSet["Id"], symbolSettings.Key.ClientId);
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Deletes the part type row with the given name. A missing row is not an error; the
        /// transaction still runs and the timestamp is still written.
        /// </summary>
        public void Delete(CatalogFeatureType featureType)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand, "PartTypes", "PK_PartTypes", new object[] { featureType.Name }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            base.DeleteRecord(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Deletes a part together with all of its category values, in one transaction.
        /// </summary>
        public void Delete(CatalogFeature part)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    // The values are removed first, by seeking the part-key index, so no
                    // CategoryValues row is left with the key of a part that is gone. The while
                    // loop removes every value row that the seek matches for this part.
                    using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "CategoryValues", "ID_CategoryValues_PartKey", new object[] { part.Key.Id, part.Key.ClientId }))
                    {
                        while (matchingResultSet.Read())
                        {
                            base.DeleteRecord(matchingResultSet);
                        }
                    }
                }
                using (SqlCeCommand sqlCeCommand1 = base.GetTableDirectCommand())
                {
                    // The part row itself is matched on the full primary key, id and client id,
                    // and at most one row is deleted.
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand1, "Parts", "PK_Parts", new object[] { part.Key.Id, part.Key.ClientId }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            base.DeleteRecord(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Deletes one additional info field matched by field name and part type name; its
        /// selectable values are left in their own table.
        /// </summary>
        public void Delete(InFieldAttribute inFieldAttribute)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand, "AdditionalInfoFields", "PK_AdditionalInfoFields", new object[] { inFieldAttribute.FieldName, inFieldAttribute.PartTypeName }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            base.DeleteRecord(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Deletes one category definition. Values stored for that category in CategoryValues are
        /// left in place.
        /// </summary>
        public void Delete(CatalogAttribute catalogAttribute)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand, "Categories", "PK_Categories", new object[] { catalogAttribute.CatalogAttributeKey.CategoryName, catalogAttribute.CatalogAttributeKey.PartTypeName }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            base.DeleteRecord(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Deletes the single value one part holds for one category; the four key values follow the
        /// order of the primary key index.
        /// </summary>
        public void Delete(CatalogAttributeValue catalogAttributeValue)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand, "CategoryValues", "PK_CategoryValues", new object[] { catalogAttributeValue.PartKey.Id, catalogAttributeValue.PartKey.ClientId, catalogAttributeValue.CatalogAttributeKey.CategoryName, catalogAttributeValue.CatalogAttributeKey.PartTypeName }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            base.DeleteRecord(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Deletes symbol settings matched by id and client id; nothing happens if no row matches.
        /// </summary>
        public void Delete(SymbolSettings symbolSettings)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand, "SymbolSettings", "PK_SymbolSettings", new object[] { symbolSettings.Key.Id, symbolSettings.Key.ClientId }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            base.DeleteRecord(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// True when a seek on the primary key finds a field with this name for this part type. The
        /// key values go in as field name first, then part type name, the reverse of the parameter
        /// order.
        /// </summary>
        public bool DoesAdditionalInfoFieldExist(string partTypeName, string additionalInfoFieldName)
        {
            bool exists;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "AdditionalInfoFields", "PK_AdditionalInfoFields", new object[] { additionalInfoFieldName, partTypeName }))
                {
                    exists = matchingResultSet.Read();
                }
            }
            return exists;
        }

        /// <summary>
        /// True when a category with this name exists for this part type; only the key is checked,
        /// no row is converted.
        /// </summary>
        public bool DoesCategoryExist(CatalogAttributeKey catalogAttribute)
        {
            bool exists;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "Categories", "PK_Categories", new object[] { catalogAttribute.CategoryName, catalogAttribute.PartTypeName }))
                {
                    exists = matchingResultSet.Read();
                }
            }
            return exists;
        }

        /// <summary>
        /// True when the part already holds a value for the category. A caller can use it to choose
        /// between Add and Modify, since Add inserts a new row and Modify only changes an existing
        /// one.
        /// </summary>
        public bool DoesCategoryValueExist(Key partKey, CatalogAttributeKey catalogAttributeKey)
        {
            bool exists;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "CategoryValues", "PK_CategoryValues", new object[] { partKey.Id, partKey.ClientId, catalogAttributeKey.CategoryName, catalogAttributeKey.PartTypeName }))
                {
                    exists = matchingResultSet.Read();
                }
            }
            return exists;
        }

        /// <summary>
        /// True when a part type with this exact name is stored.
        /// </summary>
        public bool DoesPartTypeExist(string partTypeName)
        {
            bool exists;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "PartTypes", "PK_PartTypes", new object[] { partTypeName }))
                {
                    exists = matchingResultSet.Read();
                }
            }
            return exists;
        }

        /// <summary>
        /// Lists every additional info field of a part type in index order. An unknown type name
        /// gives an empty list.
        /// </summary>
        public IList<InFieldAttribute> GetAdditionalInfoFields(string partTypeName)
        {
            List<InFieldAttribute> inFieldAttributes = new List<InFieldAttribute>();
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "AdditionalInfoFields", "ID_AdditionalInfoFields_PartTypeName", new object[] { partTypeName }))
                {
                    while (matchingResultSet.Read())
                    {
                        InFieldAttribute additionalInfoField = this._additionalInfoFieldConverter.GetAdditionalInfoField(matchingResultSet);
                        inFieldAttributes.Add(additionalInfoField);
                    }
                }
            }
            // Selectable fields get their allowed values in a second pass, after the result set
            // above has been disposed. They are loaded by passing this storage object to the
            // field, so no reader on AdditionalInfoFields is still open while the values are read.
            foreach (SelectableInFieldAttribute selectableInFieldAttribute in inFieldAttributes.OfType<SelectableInFieldAttribute>())
            {
                selectableInFieldAttribute.GetSelectableValues(this);
            }
            return inFieldAttributes;
        }

        /// <summary>
        /// Lists the distinct values stored for one category over all parts, by scanning the
        /// category-key index and reading only the Value column.
        /// </summary>
        public IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey)
        {
            List<string> distinct = new List<string>();
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "CategoryValues", "ID_Categories_CategoryKey", new object[] { catalogAttributeKey.CategoryName, catalogAttributeKey.PartTypeName }))
                {
                    while (matchingResultSet.Read())
                    {
                        string storedValue = matchingResultSet.GetString(matchingResultSet.GetOrdinal("Value"));
                        distinct.Add(storedValue);
                    }
                }
            }
            // Distinct keeps the first occurrence in index order and compares with ordinary
            // case-sensitive string equality: values "Red", "red", "Red" give "Red" and "red".
            return new List<string>(distinct.Distinct());
        }

        /// <summary>
        /// Lists the distinct values of one category over a given set of parts. A null part list
        /// means all parts; an empty list is not null and gives an empty result.
        /// </summary>
        public IList<string> GetAvailableCategoryValues(CatalogAttributeKey catalogAttributeKey, IList<Key> partKeys)
        {
            IList<string> availableCategoryValues;
            if (partKeys != null)
            {
                List<string> distinct = new List<string>();
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeDataReader tableDirectReader = base.GetTableDirectReader(sqlCeCommand, "CategoryValues", "PK_CategoryValues"))
                    {
                        foreach (Key partKey in partKeys)
                        {
                            // One table-direct reader on the primary key is reused for every part,
                            // seeking it once per key instead of opening a new result set each
                            // time.
                            base.SeekReaderToMatchingRow(tableDirectReader, new object[] { partKey.Id, partKey.ClientId, catalogAttributeKey.CategoryName, catalogAttributeKey.PartTypeName });
                            if (!tableDirectReader.Read())
                            {
                                continue;
                            }
                            CatalogAttributeValue categoryValue = this._categoryValueConverter.GetCategoryValue(tableDirectReader);
                            // The row read after the seek is compared with the requested part and
                            // category, and a part whose row does not match both contributes
                            // nothing, so parts with no value for the category are skipped.
                            if (categoryValue.CatalogAttributeKey != catalogAttributeKey || categoryValue.PartKey != partKey)
                            {
                                continue;
                            }
                            distinct.Add(categoryValue.Value);
                        }
                    }
                }
                // Duplicates across parts are removed the same way as in the overload above,
                // keeping the first occurrence in the order of the part list.
                availableCategoryValues = new List<string>(distinct.Distinct());
            }
            else
            {
                availableCategoryValues = this.GetAvailableCategoryValues(catalogAttributeKey);
            }
            return availableCategoryValues;
        }

        /// <summary>
        /// Returns the catalog id from the CatalogInfo row and keeps it for later calls. While the
        /// table has no row the result is Guid.Empty, and the next call tries the database again.
        /// </summary>
        public Guid GetCatalogId()
        {
            if (this._catalogId == Guid.Empty)
            {
                CatalogInfo catalogInfo = this.GetCatalogInfo();
                if (catalogInfo != null)
                {
                    this._catalogId = catalogInfo.Id;
                }
            }
            return this._catalogId;
        }

        /// <summary>
        /// Returns the first CatalogInfo row converted to an object, or null when the table is
        /// empty. Each call reads the database; only GetCatalogId and GetCurrentCatalogInfo cache
        /// the result.
        /// </summary>
        public CatalogInfo GetCatalogInfo()
        {
            CatalogInfo catalogInfo;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet resultSetForTable = base.GetResultSetForTable(sqlCeCommand, "CatalogInfo"))
                {
                    if (!resultSetForTable.Read())
                    {
                        catalogInfo = null;
                    }
                    else
                    {
                        catalogInfo = this._catalogInfoConverter.GetCatalogInfo(resultSetForTable);
                    }
                }
            }
            return catalogInfo;
        }

        /// <summary>
        /// Lists the category definitions of one part type through the part-type index; an unknown
        /// type name gives an empty list.
        /// </summary>
        public IList<CatalogAttribute> GetCategories(string partTypeName)
        {
            List<CatalogAttribute> catalogAttributes = new List<CatalogAttribute>();
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "Categories", "ID_Categories_PartTypeName", new object[] { partTypeName }))
                {
                    while (matchingResultSet.Read())
                    {
                        CatalogAttribute category = this._categoryConverter.GetCategory(matchingResultSet);
                        catalogAttributes.Add(category);
                    }
                }
            }
            return catalogAttributes;
        }

        /// <summary>
        /// Returns the category definition for a key, or null both for a null key and for a key
        /// with no stored row.
        /// </summary>
        public CatalogAttribute GetCategory(CatalogAttributeKey catalogAttributeKey)
        {
            CatalogAttribute catalogAttribute;
            if (catalogAttributeKey != null)
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "Categories", "PK_Categories", new object[] { catalogAttributeKey.CategoryName, catalogAttributeKey.PartTypeName }))
                    {
                        catalogAttribute = (matchingResultSet.Read() ? this._categoryConverter.GetCategory(matchingResultSet) : null);
                    }
                }
                return catalogAttribute;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Returns the single value a part holds for a category, or null when there is none; unlike
        /// GetCategory, a null key is not checked first.
        /// </summary>
        public CatalogAttributeValue GetCategoryValue(Key partKey, CatalogAttributeKey catalogAttributeKey)
        {
            CatalogAttributeValue catalogAttributeValue;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "CategoryValues", "PK_CategoryValues", new object[] { partKey.Id, partKey.ClientId, catalogAttributeKey.CategoryName, catalogAttributeKey.PartTypeName }))
                {
                    if (!matchingResultSet.Read())
                    {
                        catalogAttributeValue = null;
                    }
                    else
                    {
                        catalogAttributeValue = this._categoryValueConverter.GetCategoryValue(matchingResultSet);
                    }
                }
            }
            return catalogAttributeValue;
        }

        /// <summary>
        /// Lists every category value of one part through the part-key index, in index order; a
        /// part with no values gives an empty list.
        /// </summary>
        public IList<CatalogAttributeValue> GetCategoryValues(Key partKey)
        {
            List<CatalogAttributeValue> catalogAttributeValues;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "CategoryValues", "ID_CategoryValues_PartKey", new object[] { partKey.Id, partKey.ClientId }))
                {
                    catalogAttributeValues = new List<CatalogAttributeValue>();
                    while (matchingResultSet.Read())
                    {
                        CatalogAttributeValue category = this._categoryValueConverter.GetCategoryValue(matchingResultSet);
                        catalogAttributeValues.Add(category);
                    }
                }
            }
            return catalogAttributeValues;
        }

        /// <summary>
        /// Reads the timestamp from column 0 of the CatalogInfo row, the column SetTimeStamp
        /// writes. Null means the table has no row, not that the column is empty.
        /// </summary>
        public DateTime? GetLastUpdateTimeStamp()
        {
            DateTime? nullable;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet resultSetForTable = base.GetResultSetForTable(sqlCeCommand, "CatalogInfo"))
                {
                    if (!resultSetForTable.Read())
                    {
                        nullable = null;
                    }
                    else
                    {
                        // SetTimeStamp stores DateTime.Now, so the value read here is local time.
                        DateTime lastUpdate = resultSetForTable.GetDateTime(0);
                        nullable = new DateTime?(lastUpdate);
                    }
                }
            }
            return nullable;
        }

        /// <summary>
        /// Lists all part types. The catalog id is read before the result set is opened and passed
        /// to the converter, so every type built here carries the id of this catalog.
        /// </summary>
        public IList<CatalogFeatureType> GetListOfPartTypes()
        {
            Guid catalogId = this.GetCatalogId();
            List<CatalogFeatureType> catalogFeatureTypes = new List<CatalogFeatureType>();
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet resultSetForTable = base.GetResultSetForTable(sqlCeCommand, "PartTypes"))
                {
                    while (resultSetForTable.Read())
                    {
                        CatalogFeatureType partType = this._partTypeConverter.GetPartType(resultSetForTable, catalogId);
                        catalogFeatureTypes.Add(partType);
                    }
                }
            }
            return catalogFeatureTypes;
        }

        /// <summary>
        /// Lists the keys of all parts of one part type. The query joins Parts with PartTypes, so a
        /// part whose type name has no PartTypes row is not returned.
        /// </summary>
        public IList<Key> GetListOfParts(string partTypeName)
        {
            Guid catalogId = this.GetCatalogId();
            List<Key> keys = new List<Key>();
            using (SqlCeCommand sqlCeCommand = base.GetTextCommand())
            {
                sqlCeCommand.CommandText = "SELECT DISTINCT Id, ClientId, PartTypes.PartTypeName, GeometryType FROM Parts, PartTypes WHERE PartTypes.PartTypeName = Parts.PartTypeName AND Parts.PartTypeName = @partTypeName";
                // The type name is passed as a parameter, so its text is never spliced into the
                // SQL statement.
                sqlCeCommand.Parameters.Add("@partTypeName", partTypeName);
                using (SqlCeDataReader readerForSqlCommand = base.GetReaderForSqlCommand(sqlCeCommand))
                {
                    while (readerForSqlCommand.Read())
                    {
                        // The converter builds a full part with the geometry type and catalog id,
                        // but only its key goes into the result.
                        CatalogFeature part = this._partConverter.GetPart(readerForSqlCommand, catalogId);
                        keys.Add(part.Key);
                    }
                }
            }
            return keys;
        }

        /// <summary>
        /// Lists the keys of all parts whose value for the category equals the given text. A null
        /// key is rejected up front; a null value matches no row.
        /// </summary>
        public IList<Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value)
        {
            if (catalogAttributeKey == null)
            {
                throw new ArgumentNullException("catalogAttributeKey");
            }
            List<Key> keys = new List<Key>();
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "CategoryValues", "ID_Categories_CategoryKey", new object[] { catalogAttributeKey.CategoryName, catalogAttributeKey.PartTypeName }))
                {
                    while (matchingResultSet.Read())
                    {
                        // The Value column is read and compared before the row is converted, so
                        // rows that do not match cost no conversion.
                        string storedValue = matchingResultSet.GetString(matchingResultSet.GetOrdinal("Value"));
                        // The comparison ignores case by ordinal rules: a search for "RED" matches
                        // stored "red" and "Red", unlike the case-sensitive Distinct in
                        // GetAvailableCategoryValues.
                        if (string.Compare(storedValue, value, StringComparison.OrdinalIgnoreCase) != 0)
                        {
                            continue;
                        }
                        CatalogAttributeValue categoryValue = this._categoryValueConverter.GetCategoryValue(matchingResultSet);
                        keys.Add(categoryValue.PartKey);
                    }
                }
            }
            return keys;
        }

        /// <summary>
        /// Filters a given set of parts down to those whose value for the category equals the text,
        /// ignoring case. A null list searches all parts; an empty list gives an empty result.
        /// Matches are returned in the order of the part list.
        /// </summary>
        public IList<Key> GetMatchingParts(CatalogAttributeKey catalogAttributeKey, string value, IList<Key> partKeys)
        {
            IList<Key> keys;
            if (partKeys != null)
            {
                List<Key> matchingKeys = new List<Key>();
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeDataReader tableDirectReader = base.GetTableDirectReader(sqlCeCommand, "CategoryValues", "PK_CategoryValues"))
                    {
                        foreach (Key partKey in partKeys)
                        {
                            // The same reused-reader seek as in GetAvailableCategoryValues; a row
                            // is only accepted after the part and category keys of the row read
                            // have been compared with the ones requested.
                            base.SeekReaderToMatchingRow(tableDirectReader, new object[] { partKey.Id, partKey.ClientId, catalogAttributeKey.CategoryName, catalogAttributeKey.PartTypeName });
                            if (!tableDirectReader.Read())
                            {
                                continue;
                            }
                            CatalogAttributeValue categoryValue = this._categoryValueConverter.GetCategoryValue(tableDirectReader);
                            if (categoryValue.CatalogAttributeKey != catalogAttributeKey || categoryValue.PartKey != partKey)
                            {
                                continue;
                            }
                            string storedValue = tableDirectReader.GetString(tableDirectReader.GetOrdinal("Value"));
                            if (string.Compare(storedValue, value, StringComparison.OrdinalIgnoreCase) != 0)
                            {
                                continue;
                            }
                            matchingKeys.Add(partKey);
                        }
                    }
                }
                keys = matchingKeys;
            }
            else
            {
                keys = this.GetMatchingParts(catalogAttributeKey, value);
            }
            return keys;
        }

        /// <summary>
        /// Returns the part with the given key, or null when no row matches; the catalog id is read
        /// before the query so the converted part carries it.
        /// </summary>
        public CatalogFeature GetPart(Key partKey)
        {
            CatalogFeature part;
            Guid catalogId = this.GetCatalogId();
            using (SqlCeCommand sqlCeCommand = base.GetTextCommand())
            {
                // Id and client id together form the part key, so both must match; the join also
                // requires the part's type to exist in PartTypes.
                sqlCeCommand.CommandText = "SELECT DISTINCT Id, ClientId, PartTypes.PartTypeName, GeometryType FROM Parts, PartTypes WHERE PartTypes.PartTypeName = Parts.PartTypeName AND Parts.Id = @id AND Parts.ClientId = @clientId";
                sqlCeCommand.Parameters.Add("@id", partKey.Id);
                sqlCeCommand.Parameters.Add("@clientId", partKey.ClientId);
                using (SqlCeDataReader readerForSqlCommand = base.GetReaderForSqlCommand(sqlCeCommand))
                {
                    if (!readerForSqlCommand.Read())
                    {
                        part = null;
                    }
                    else
                    {
                        part = this._partConverter.GetPart(readerForSqlCommand, catalogId);
                    }
                }
            }
            return part;
        }

        /// <summary>
        /// Returns the part type with this name, or null when none is stored; the catalog id is
        /// attached by the converter.
        /// </summary>
        public CatalogFeatureType GetPartType(string partTypeName)
        {
            CatalogFeatureType partType;
            Guid catalogId = this.GetCatalogId();
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "PartTypes", "PK_PartTypes", new object[] { partTypeName }))
                {
                    if (!matchingResultSet.Read())
                    {
                        partType = null;
                    }
                    else
                    {
                        partType = this._partTypeConverter.GetPartType(matchingResultSet, catalogId);
                    }
                }
            }
            return partType;
        }

        /// <summary>
        /// Lists the category keys of a part type that are still usable for narrowing a selection,
        /// minus those already excluded. A null or empty type name throws ArgumentNullException.
        /// </summary>
        public IList<CatalogAttributeKey> GetRemainingCategories(string partTypeName, IList<Key> partKeys, IList<CatalogAttributeKey> categoriesToExclude)
        {
            List<CatalogAttributeKey> remainingCategories;
            if (string.IsNullOrEmpty(partTypeName))
            {
                throw new ArgumentNullException("partTypeName");
            }
            List<CatalogAttributeKey> catalogAttributeKeys = new List<CatalogAttributeKey>();
            // Without parts to narrow, every category defined for the type counts. With parts,
            // only categories in which at least one of those parts has a non-empty value count.
            if (partKeys == null || partKeys.Count == 0)
            {
                IList<CatalogAttribute> categories = this.GetCategories(partTypeName);
                catalogAttributeKeys.AddRange(categories.Select<CatalogAttribute, CatalogAttributeKey>((CatalogAttribute category) => category.CatalogAttributeKey));
            }
            else
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeDataReader tableDirectReader = base.GetTableDirectReader(sqlCeCommand, "CategoryValues", "ID_CategoryValues_PartKey"))
                    {
                        foreach (Key partKey in partKeys)
                        {
                            // Rows for one part are contiguous in the part-key index, so the
                            // reader is seeked to the first row of each part and read forward.
                            base.SeekReaderToMatchingRow(tableDirectReader, new object[] { partKey.Id, partKey.ClientId });
                            while (tableDirectReader.Read())
                            {
                                CatalogAttributeValue categoryValue = this._categoryValueConverter.GetCategoryValue(tableDirectReader);
                                // The first row that belongs to another part ends the scan for
                                // this part; when the part has no rows at all, this happens at the
                                // first read after the seek.
                                if (categoryValue.PartKey != partKey)
                                {
                                    break;
                                }
                                // Empty values do not make a category available, and a key already
                                // collected is not added twice. The check is a linear search, so
                                // for k distinct categories each row costs up to k comparisons.
                                if (string.IsNullOrEmpty(categoryValue.Value) || catalogAttributeKeys.Find(new Predicate<CatalogAttributeKey>((CatalogAttributeKey c) => c == categoryValue.CatalogAttributeKey)) != null)
                                {
                                    continue;
                                }
                                catalogAttributeKeys.Add(categoryValue.CatalogAttributeKey);
                            }
                        }
                    }
                }
            }
            if (categoriesToExclude != null)
            {
                // Except uses the key type's equality and also drops duplicates: collected keys A,
                // B, C with B excluded give A, C.
                remainingCategories = new List<CatalogAttributeKey>(catalogAttributeKeys.Except(categoriesToExclude));
            }
            else
            {
                remainingCategories = catalogAttributeKeys;
            }
            return remainingCategories;
        }

        /// <summary>
        /// Lists the allowed values of one selectable field. Column 2 holds the value, as
        /// SetSelectableValues writes it; the seek key is field name, then part type name.
        /// </summary>
        public IList<string> GetSelectableValues(string partTypeName, string fieldName)
        {
            IList<string> selectableValues;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "SelectableValues", "IX_SelectableValues", new object[] { fieldName, partTypeName }))
                {
                    List<string> values = new List<string>();
                    while (matchingResultSet.Read())
                    {
                        values.Add(matchingResultSet.GetString(2));
                    }
                    selectableValues = values;
                }
            }
            return selectableValues;
        }

        public SymbolSettings GetSymbolSettings(Key symbolSettingsKey)
        {
            SymbolSettings symbolSetting;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "SymbolSettings", "PK_SymbolSettings", new object[] { symbolSettingsKey.Id, symbolSettingsKey.ClientId }))
                {
                    if (!matchingResultSet.Read())
                    {
                        symbolSetting = null;
                    }
                    else
                    {
                        symbolSetting = this._symbolSettingsConverter.GetSymbolSettings(matchingResultSet);
                    }
                }
            }
            return symbolSetting;
        }

        /// <summary>
        /// Updates an existing part type row from the object, matched by name; when no row has that
        /// name, nothing is written. The timestamp is still set.
        /// </summary>
        public void Modify(CatalogFeatureType catalogFeatureType)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand, "PartTypes", "PK_PartTypes", new object[] { catalogFeatureType.Name }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            this._partTypeConverter.Fill(sqlCeResultSet, catalogFeatureType);
                            base.UpdateResultSet(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Changes only the Value column of an existing category value; nothing is inserted when
        /// the part holds no value for the category.
        /// </summary>
        public void Modify(CatalogAttributeValue catalogAttributeValue)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand, "CategoryValues", "PK_CategoryValues", new object[] { catalogAttributeValue.PartKey.Id, catalogAttributeValue.PartKey.ClientId, catalogAttributeValue.CatalogAttributeKey.CategoryName, catalogAttributeValue.CatalogAttributeKey.PartTypeName }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            sqlCeResultSet.SetString(sqlCeResultSet.GetOrdinal("Value"), catalogAttributeValue.Value);
                            base.UpdateResultSet(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Rewrites existing symbol settings from the object through the converter, matched by id
        /// and client id; a missing row is left missing.
        /// </summary>
        public void Modify(SymbolSettings symbolSettings)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetMatchingResultSet(sqlCeCommand, "SymbolSettings", "PK_SymbolSettings", new object[] { symbolSettings.Key.Id, symbolSettings.Key.ClientId }))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            this._symbolSettingsConverter.Fill(sqlCeResultSet, symbolSettings);
                            base.UpdateResultSet(sqlCeResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Deletes every allowed value of one field; the field definition itself is untouched.
        /// </summary>
        public void RemoveSelectableValues(string partTypeName, string fieldName)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet matchingResultSet = base.GetMatchingResultSet(sqlCeCommand, "SelectableValues", "IX_SelectableValues", new object[] { fieldName, partTypeName }))
                    {
                        while (matchingResultSet.Read())
                        {
                            base.DeleteRecord(matchingResultSet);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Replaces the allowed values of a field. A field that is not defined for the part type is
        /// left alone, while a null or empty list clears its existing values.
        /// </summary>
        public void SetSelectableValues(string partTypeName, string fieldName, IList<string> values)
        {
            Action action = () =>
            {
                if (!this.DoesAdditionalInfoFieldExist(partTypeName, fieldName))
                {
                    return;
                }
                // Old values are removed before the new ones are written, so the result holds
                // exactly the new list and no stale entries.
                this.RemoveSelectableValues(partTypeName, fieldName);
                if (values == null || values.Count <= 0)
                {
                    return;
                }
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet resultSetForTable = base.GetResultSetForTable(sqlCeCommand, "SelectableValues"))
                    {
                        // Duplicates in the input are dropped: values A, B, A give two rows, A and
                        // B. Each row is written with its own UpdateResultSet call before the next
                        // record is created.
                        foreach (string value in values.Distinct<string>())
                        {
                            SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(resultSetForTable);
                            // Columns are written in the order field name, part type name, value,
                            // matching the order GetSelectableValues reads and the index seeks
                            // use.
                            updatableRecord.SetString(0, fieldName);
                            updatableRecord.SetString(1, partTypeName);
                            updatableRecord.SetString(2, value);
                            base.InsertUpdatableRecord(resultSetForTable, updatableRecord);
                            base.UpdateResultSet(resultSetForTable);
                        }
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Writes the catalog info into the single CatalogInfo row, updating it in place or
        /// inserting it when the table is empty. A null argument throws before any transaction
        /// starts.
        /// </summary>
        public void Update(CatalogInfo catalogInfo)
        {
            if (catalogInfo == null)
            {
                throw new ArgumentNullException("catalogInfo");
            }
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet resultSetForTable = base.GetResultSetForTable(sqlCeCommand, "CatalogInfo"))
                    {
                        if (resultSetForTable.Read())
                        {
                            this._catalogInfoConverter.Fill(resultSetForTable, catalogInfo);
                        }
                        else
                        {
                            // On the insert path the timestamp is also written right after the
                            // record is inserted, before the result set update below.
                            SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(resultSetForTable);
                            this._catalogInfoConverter.Fill(updatableRecord, catalogInfo);
                            base.InsertUpdatableRecord(resultSetForTable, updatableRecord);
                            this.SetTimeStamp();
                        }
                        base.UpdateResultSet(resultSetForTable, false);
                    }
                }
                // The cached catalog info may now be older than the row, so it is dropped; the
                // next SetTimeStamp reloads it from the database.
                this._currentCatalogInfo = null;
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Wraps every transactional write so that the timestamp update runs inside the same
        /// transaction as the write itself. After the transaction call returns, the catalog info is
        /// read again and written to the info file under the lock.
        /// </summary>
        protected override void ExecuteInTransaction(Action action, CommitMode commitMode)
        {
            Action timeStampedAction = () =>
            {
                action();
                // DeferTimeStamp is read when the action runs and again after the transaction, so
                // changing it in between gives a timestamp without a file write or the reverse.
                if (!this.DeferTimeStamp)
                {
                    this.SetTimeStamp();
                }
            };
            base.ExecuteInTransaction(timeStampedAction, commitMode);
            if (!this.DeferTimeStamp)
            {
                lock (this._infoLock)
                {
                    // The info is read fresh rather than from the cache, so the file shows the row
                    // as it was after the transaction call returned.
                    CatalogInfo info = this.GetCatalogInfo();
                    info.Serialize(this._infoSerializer, this._infoFilePath);
                }
            }
        }

        /// <summary>
        /// Loads the list of schema updates from an XML resource embedded in this assembly. A
        /// missing resource gives null; any failure while loading or deserializing is logged and
        /// also gives null.
        /// </summary>
        protected override SchemaUpdateList GetAvailableUpdates()
        {
            SchemaUpdateList schemaUpdateList;
            try
            {
                using (Stream manifestResourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("SELVEREN.Aspect.Resources.PartCatalogDatabase.Updates.xml"))
                {
                    if (manifestResourceStream == null)
                    {
                        schemaUpdateList = null;
                    }
                    else
                    {
                        schemaUpdateList = SchemaUpdateList.Deserialize(manifestResourceStream);
                    }
                }
            }
            catch (Exception exception)
            {
                ErrorLogger.Error(exception.Message, exception);
                schemaUpdateList = null;
            }
            return schemaUpdateList;
        }

        /// <summary>
        /// Writes the schema version into columns 0 and 1 of the single DatabaseInfo row. When the
        /// row has to be created, the provisioned columns get 0.0, the same value
        /// GetProvisionedSchemaVersion reports for an empty table.
        /// </summary>
        protected override void SetSchemaVersion(SchemaVersion schemaVersion)
        {
            Action action = () =>
            {
                using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
                {
                    using (SqlCeResultSet sqlCeResultSet = base.GetResultSetForTable(sqlCeCommand, "DatabaseInfo"))
                    {
                        if (sqlCeResultSet.Read())
                        {
                            sqlCeResultSet.SetInt32(0, schemaVersion.Major);
                            sqlCeResultSet.SetInt32(1, schemaVersion.Minor);
                        }
                        else
                        {
                            SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(sqlCeResultSet);
                            updatableRecord.SetInt32(0, schemaVersion.Major);
                            updatableRecord.SetInt32(1, schemaVersion.Minor);
                            updatableRecord.SetInt32(2, 0);
                            updatableRecord.SetInt32(3, 0);
                            base.InsertUpdatableRecord(sqlCeResultSet, updatableRecord);
                        }
                        base.UpdateResultSet(sqlCeResultSet, false);
                    }
                }
            };
            this.ExecuteInTransaction(action);
        }

        /// <summary>
        /// Loads the catalog info once and keeps it. A null result is not kept, so the database is
        /// read again on each call until a CatalogInfo row exists.
        /// </summary>
        private CatalogInfo GetCurrentCatalogInfo()
        {
            if (this._currentCatalogInfo == null)
            {
                this._currentCatalogInfo = this.GetCatalogInfo();
            }
            return this._currentCatalogInfo;
        }

        /// <summary>
        /// Writes the current local time into column 0 of the CatalogInfo row, creating a row that
        /// holds only the timestamp when the table is empty, and copies the same time into the
        /// cached catalog info.
        /// </summary>
        private void SetTimeStamp()
        {
            // The cache is loaded before the row is written. On an empty table it therefore holds
            // null, and the assignment at the end is skipped.
            CatalogInfo currentCatalogInfo = this.GetCurrentCatalogInfo();
            // Taken once, so the database row and the cached object get exactly the same value.
            DateTime now = DateTime.Now;
            using (SqlCeCommand sqlCeCommand = base.GetTableDirectCommand())
            {
                using (SqlCeResultSet resultSetForTable = base.GetResultSetForTable(sqlCeCommand, "CatalogInfo"))
                {
                    if (resultSetForTable.Read())
                    {
                        resultSetForTable.SetDateTime(0, now);
                        base.UpdateResultSet(resultSetForTable, false);
                    }
                    else
                    {
                        SqlCeUpdatableRecord updatableRecord = base.GetUpdatableRecord(resultSetForTable);
                        updatableRecord.SetDateTime(0, now);
                        base.InsertUpdatableRecord(resultSetForTable, updatableRecord);
                        base.UpdateResultSet(resultSetForTable, false);
                    }
                }
            }
            // Updating the cached object keeps it in step with the row without reading the
            // database again; the object is the same instance GetCurrentCatalogInfo returns.
            if (currentCatalogInfo != null)
            {
                currentCatalogInfo.LastEditedDate = now;
            }
        }
    }
}
