/*
 * Maps rows of the Settings table, where a unique name optionally points at a StringData row.
 * FillRecord writes a row by fixed ordinals, GetStringDataId reads the link back, and
 * GetTableSchema returns the DDL statements to run in order.
 */
using System.Collections.Generic;
using System.Data;

namespace SELVEREN.Common.Data.SqlCe
{
    public class SettingsTableMapper
    {
        /// <summary>
        /// These ordinals must match the column order in the CREATE TABLE statement below: Name
        /// first, StringDataId second.
        /// </summary>
        private const int NameOrdinal = 0;
        private const int StringDataIdOrdinal = 1;

        private readonly DbDataHandler _handler = new DbDataHandler();

        /// <summary>
        /// Matches the constraint name created in GetTableSchema.
        /// </summary>
        public static readonly string PrimaryKey = "PK_Settings_Name";
        public static readonly string TableName = "Settings";

        public void FillRecord(ISettableRecord record, string name, int? stringId)
        {
            record.SetString(NameOrdinal, name);

            if (stringId != null)
            {
                record.SetInt32(StringDataIdOrdinal, stringId.Value);
            }
            else
            {
                // A setting with no string data writes null through SetValue instead of an
                // integer.
                record.SetValue(StringDataIdOrdinal, null);
            }
        }

        public int? GetStringDataId(IDataRecord record)
        {
            return _handler.GetNullableInt32(StringDataIdOrdinal, record);
        }

        public static IList<string> GetTableSchema()
        {
            var schemaCommands = new List<string>();

            // The statements must run in this order, and the StringData table must already exist
            // for the foreign key. Because of ON DELETE CASCADE, deleting a StringData row also
            // deletes the settings rows that reference it.
            schemaCommands.Add("CREATE TABLE [Settings] ([Name] nvarchar(125) NOT NULL, [StringDataId] integer NULL);");
            schemaCommands.Add("ALTER TABLE [Settings] ADD CONSTRAINT [PK_Settings_Name] PRIMARY KEY ([Name]);");
            schemaCommands.Add("ALTER TABLE [Settings] ADD CONSTRAINT [FK_Settings_StringDataId] FOREIGN KEY ([StringDataId]) REFERENCES [StringData]([Id]) ON DELETE CASCADE ON UPDATE CASCADE;");

            return schemaCommands;
        }
    }
}
