using System.Collections.Generic;
using SELVEREN.Aspect.DataStorage;
using SELVEREN.Common.Data.SqlCe;
using System.Data;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
	/// <summary>
	/// Represents an interface to the orphaned features table of a part project database.
	/// </summary>
	public static class DeletedFeaturesTableMapper
	{
		/// <summary>
		/// the primary key of the DeletedFeatures table
		/// </summary>
		public const string PrimaryKey = "PK_DeletedFeatures";

		/// <summary>
		/// the table name
		/// </summary>
		public const string TableName = "DeletedFeatures";

		/// <summary>
		/// Adds a record to the SettableRecord enumeration
		/// </summary>
		/// <param name="record">the settable record</param>
		/// <param name="key">the key of the deleted feature</param>
		public static void AddFeature(ISettableRecord record, Key key)
		{
			// Ordinals 0 and 1 follow the column order of the CREATE TABLE statement: Id, then
			// ClientId.
			record.SetInt32(0, key.Id);
			record.SetGuid(1, key.ClientId);
		}

		/// <summary>
		/// Gets the key from an IDataRecord.
		/// </summary>
		/// <param name="record">the data record to use</param>
		/// <returns>the key of the deleted feature</returns>
		public static Key GetKey(IDataRecord record)
		{
			// Reads columns by position, so the record must list Id before ClientId.
			return new Key(record.GetInt32(0), record.GetGuid(1));
		}

		/// <summary>
		/// Gets the db table schema.
		/// </summary>
		/// <returns>the schema</returns>
		public static IList<string> GetTableSchema()
		{
			List<string> schema = new List<string>();

			schema.Add(@"CREATE TABLE [DeletedFeatures] ([Id] int NOT NULL, [ClientId] uniqueidentifier NOT NULL);");
			// The composite key allows one row per Id and ClientId pair; adding the same key twice
			// fails.
			schema.Add(@"ALTER TABLE [DeletedFeatures] ADD CONSTRAINT [PK_DeletedFeatures] PRIMARY KEY ([Id],[ClientId]);");
			// The foreign key to Parts cascades, so deleting or re-keying a part removes or
			// updates its deleted-feature rows; Parts must exist before this statement runs, and
			// the statements must run in list order.
			schema.Add(@"ALTER TABLE [DeletedFeatures] ADD CONSTRAINT [FK_DeletedFeatures_Parts] FOREIGN KEY ([Id],[ClientId]) REFERENCES [Parts]([Id],[ClientId]) ON DELETE CASCADE ON UPDATE CASCADE;");

			return schema;
		}
	}
}
