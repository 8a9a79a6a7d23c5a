using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using SELVEREN.Aspect.Features;
using SELVEREN.Aspect.Features.Attributes;
using SELVEREN.Aspect.Projects;
using SELVEREN.Aspect.Symbology;
using SELVEREN.Common.Data;
using SELVEREN.Common.Data.Schema;
using SELVEREN.Common.Data.SqlCe;
using SELVEREN.Common.Data.SqlCe.Exceptions;
using SELVEREN.Common.Logging;
using SELVEREN.Common.Serialization;
using System.Data.SqlServerCe;

namespace SELVEREN.Aspect.DataStorage.SqlCe.Project
{
	/// <summary>
	/// Storage service for project information.
	/// </summary>
	public class SqlCeProjectStorage : SqlCeDatabase, IProjectStorage
	{
		#region Constants

		/// <summary>
		/// Name of the Data Tags table.
		/// </summary>
		public const string DataTagsTableName = "DataTags";

		public const string STRING_OBJECT_TABLE_NAME = "StringDataTags";

		/// <summary>
		/// Name of the Label table.
		/// </summary>
		public const string LabelTableName = "Labels";

		/// <summary>
		/// Name of the Part Types table.
		/// </summary>
		public const string PartTypesTableName = "PartTypes";

		/// <summary>
		/// Name of the Parts table.
		/// </summary>
		public const string PartsTableName = "Parts";

		/// <summary>
		/// Name of the Project Info table.
		/// </summary>
		public const string ProjectInfoTableName = "ProjectInfo";

		/// <summary>
		/// Name of the Symbol Settings table;
		/// </summary>
		public const string SymbolSettingsTableName = "SymbolSettings";

		/// <summary>
		/// The schema version of the project storage.
		/// </summary>
		public static readonly SchemaVersion CurrentVersion = new SchemaVersion(1, 6);

		private const string DataTagsTableKey = "PK_DataTags";
		private const string LabelTableKey = "PK_Labels";
		private const int LastEditedDateOrdinal = 4;
		private const string PartTypesTableKey = "PK_PartTypes";
		private const string PartsTableKey = "PK_Parts";
		private const string SymbolSettingsTableKey = "PK_SymbolSettings";

		#endregion Constants

		#region Private Properties

		private readonly SqlCeAttributeConverter _attributeConverter = new SqlCeAttributeConverter();
		private readonly string _infoFilePath;
		private readonly object _infoLock = new object();
		private readonly XmlSerializer<ProjectInfo> _infoSerializer = new XmlSerializer<ProjectInfo>();
		private readonly SqlCeLabelConverter _labelConverter = new SqlCeLabelConverter();
		private readonly SqlCePartConverter _partConverter = new SqlCePartConverter();
		private readonly SqlCePartTypeConverter _partTypeConverter = new SqlCePartTypeConverter();
		private readonly SqlCeProjectInfoConverter _projectInfoConverter = new SqlCeProjectInfoConverter();
		private readonly SqlCeAttributeTableMapper _sqlCeDataTagTableMapper = new SqlCeAttributeTableMapper();
		private readonly SqlCeSymbolSettingsConverter _symbolSettingsConverter = new SqlCeSymbolSettingsConverter();
		private readonly DbDataHandler _dataHandler = new DbDataHandler();

		#endregion Private Properties

		#region Private Fields

		private ProjectInfo _currentProjectInfo;

		#endregion Private Fields

		#region Constructors

		/// <summary>
		/// Creates a new instance of the <see cref="SqlCeProjectStorage"/> class.
		/// </summary>
		/// <param name="filePath">Full path to database file.</param>
		public SqlCeProjectStorage(string filePath) : base(filePath)
		{
			// The side file sits beside the database with the same base name; if either part is
			// empty the path stays null and the side file write in ExecuteInTransaction gets no
			// path.
			var directory = Path.GetDirectoryName(filePath);
			var fileName = Path.GetFileNameWithoutExtension(filePath);
			if (!string.IsNullOrEmpty(directory) && !string.IsNullOrEmpty(fileName))
			{
				_infoFilePath = Path.Combine(directory, string.Format("{0}.{1}", fileName, FileExtensions.ItemInfo));
			}
		}

		#endregion Constructors

		#region Public Properties

		/// <summary>
		/// Determines if the storage is closed.
		/// </summary>
		public bool IsClosed
		{
			// The storage counts as closed when there is no connection pool or it has been
			// disposed.
			get { return ConnectionPool == null || ConnectionPool.IsDisposed; }
		}

		#endregion Public Properties

		#region Public Methods

		/// <summary>
		/// Gets the schema version of the provisioned database.
		/// </summary>
		/// <returns>The schema version of the database, or 0.0 if the version is unavailable.</returns>
		public override SchemaVersion GetProvisionedSchemaVersion()
		{
			try
			{
				using (var command = GetCommand())
				{
					command.CommandText = "SELECT ProvisionedMajorVersion, ProvisionedMinorVersion FROM DatabaseInfo;";
					command.CommandType = System.Data.CommandType.Text;

					using (var reader = GetReaderForSqlCommand(command))
					{
						if(reader.Read())
						{
							var major = reader.GetInt32(0);
							var minor = reader.GetInt32(1);
							return new SchemaVersion(major,minor);
						}
						// An empty or missing DatabaseInfo table reads as never provisioned, 0.0.
						return new SchemaVersion(0,0);
					}
				}
			}
			catch (DatabaseTableDoesNotExistException)
			{
				return new SchemaVersion(0,0);
			}
		}

		/// <summary>
		/// Gets the schema version of the database.
		/// </summary>
		/// <returns>The schema version of the database, or 1.0 if the version is unavailable.</returns>
		public override SchemaVersion GetSchemaVersion()
		{
			try
			{
				using (var command = GetCommand())
				{
					command.CommandText = "SELECT MajorVersion, MinorVersion FROM DatabaseInfo;";
					command.CommandType = System.Data.CommandType.Text;

					using (var reader = GetReaderForSqlCommand(command))
					{
						if(reader.Read())
						{
							var major = reader.GetInt32(0);
							var minor = reader.GetInt32(1);
							return new SchemaVersion(major,minor);
						}
						// A database with no version row is taken to be at the current major
						// version, minor 0; with CurrentVersion 1.6 that is 1.0.
						return new SchemaVersion(CurrentVersion.Major,0);
					}
				}
			}
			catch (DatabaseTableDoesNotExistException)
			{
				return new SchemaVersion(CurrentVersion.Major, 0);
			}
		}

		/// <summary>
		/// Sets the provisioned schema version of the database.
		/// </summary>
		public override void SetProvisionedSchemaVersion(SchemaVersion schemaVersion)
		{
			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, "DatabaseInfo"))
					{
						// DatabaseInfo holds one row of four ints: schema major and minor in
						// columns 0 and 1, provisioned major and minor in 2 and 3. A new row gets
						// schema version 1.0.
						if (resultSet.Read())
						{
							resultSet.SetInt32(2, schemaVersion.Major);
							resultSet.SetInt32(3, schemaVersion.Minor);
						}
						else
						{
							var record = GetUpdatableRecord(resultSet);
							record.SetInt32(0, 1);
							record.SetInt32(1, 0);
							record.SetInt32(2, schemaVersion.Major);
							record.SetInt32(3, schemaVersion.Minor);
							InsertUpdatableRecord(resultSet, record);
						}
						UpdateResultSet(resultSet, false);
					}
				}
			};
			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Adds the specified feature attribute to the project.
		/// </summary>
		/// <param name="feature">The feature to add the attribute to</param>
		/// <param name="attribute">The attribute to add.</param>
		public void Add(SpatialFeature feature, FeatureAttribute attribute)
		{
			if (feature == null)
			{
				throw new ArgumentNullException("feature");
			}

			if (feature.Key == Key.Empty)
			{
				throw new InvalidOperationException("The part key for the data tag is empty.");
			}

			if (attribute == null)
			{
				throw new ArgumentNullException("attribute");
			}

			// The type table is resolved before the transaction opens, so an unsupported data type
			// fails without writing anything.
			var datatagTableName = _sqlCeDataTagTableMapper.GetInheritedTableName(attribute.DataType);
			if (string.IsNullOrEmpty(datatagTableName))
			{
				throw new InvalidOperationException("There is not an available table to store the data tag in.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, DataTagsTableName))
					{
						// An attribute is stored as two rows: a base row in DataTags and a value
						// row in the table chosen by its data type. Both inserts share one
						// transaction, so neither is left without the other.
						var record = GetUpdatableRecord(resultSet);
						_attributeConverter.FillBase(record, attribute, feature);
						InsertUpdatableRecord(resultSet, record);
						UpdateResultSet(resultSet);

						// The attribute is linked to the feature only after the base row is
						// written; the copied key keeps later changes to feature.Key from
						// affecting the attribute.
						attribute.PartKey = new Key(feature.Key.Id, feature.Key.ClientId);
					}

					using (var resultSet = GetResultSetForTable(command, datatagTableName))
					{
						var record = GetUpdatableRecord(resultSet);
						_attributeConverter.FillInherited(record, attribute);
						InsertUpdatableRecord(resultSet, record);
						UpdateResultSet(resultSet);
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Adds the specified symbol settings to the project.
		/// </summary>
		/// <param name="symbolSettings">The symbol settings to add.</param>
		public void Add(SymbolSettings symbolSettings)
		{
			if (symbolSettings == null)
			{
				throw new ArgumentNullException("symbolSettings");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, SymbolSettingsTableName))
					{
						var record = GetUpdatableRecord(resultSet);
						symbolSettings.Key.ClientId = Key.CurrentClientId;
						_symbolSettingsConverter.Fill(record, symbolSettings);
						try
						{
							InsertUpdatableRecord(resultSet, record);
						}
						catch (DuplicateRecordException)
						{
							Key.GenerateNewClientId();
							symbolSettings.Key.ClientId = Key.CurrentClientId;
							_symbolSettingsConverter.Fill(record, symbolSettings);
							InsertUpdatableRecord(resultSet, record);
						}
						UpdateResultSet(resultSet);
						// The new Id is read after the update, as in feature insertion, so the
						// settings object ends up with its stored key.
						symbolSettings.Key = new Key((int)resultSet["Id"], symbolSettings.Key.ClientId);
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Adds the specified feature label to the project.
		/// </summary>
		/// <param name="feature">The feature to add the label to.</param>
		/// <param name="featureLabel">The label to add.</param>
		public void Add(SpatialFeature feature, FeatureLabel featureLabel)
		{
			if (feature == null)
			{
				throw new ArgumentNullException("feature");
			}

			if (feature.Key == Key.Empty)
			{
				throw new InvalidOperationException("The part key for the part label is empty.");
			}

			if (featureLabel == null)
			{
				throw new ArgumentNullException("featureLabel");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, LabelTableName))
					{
						var record = GetUpdatableRecord(resultSet);
						_labelConverter.Fill(record, featureLabel, feature);
						InsertUpdatableRecord(resultSet, record);
						UpdateResultSet(resultSet);

						featureLabel.FeatureKey = new Key(feature.Key.Id, feature.Key.ClientId);
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Adds the specified part layer to the project.
		/// </summary>
		/// <param name="partLayer">The part layer to add.</param>
		public void Add(SpatialFeatureType partLayer)
		{
			if (partLayer == null)
			{
				throw new ArgumentNullException("partLayer");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, PartTypesTableName))
					{
						var record = GetUpdatableRecord(resultSet);
						_partTypeConverter.Fill(record, partLayer);
						InsertUpdatableRecord(resultSet, record);
						UpdateResultSet(resultSet);

						// The layer is flagged as stored only after its row is written.
						partLayer.IsNew = false;
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Adds the specified spatial feature to the project.
		/// </summary>
		/// <param name="feature">The new feature..</param>
		/// <returns>The Part Key of added feature.</returns>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="feature"/> is null.
		/// </exception>
		public Key Add(SpatialFeature feature)
		{
			if (feature == null)
			{
				throw new ArgumentNullException("feature");
			}

			if (feature.FeatureType == null)
			{
				throw new InvalidOperationException("The part type is null.");
			}

			if (string.IsNullOrEmpty(feature.FeatureType.Name))
			{
				throw new InvalidOperationException("The part type name is empty.");
			}

			// A feature re-added under a key that is only marked deleted is restored by dropping
			// the mark; its stored row, attributes and label are kept and the passed feature's
			// fields are not written.
			if (UnmarkDeletedFeature(feature.Key))
			{
				return feature.Key;
			}

			Key partKey = null;

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, PartsTableName))
					{
						var record = GetUpdatableRecord(resultSet);
						// Inserts use the device's current client id; if that collides with an
						// existing record, a new client id is generated once and the insert
						// retried, and a second duplicate propagates.
						feature.Key.ClientId = Key.CurrentClientId;
						_partConverter.Fill(record, feature);
						try
						{
							InsertUpdatableRecord(resultSet, record);
						}
						catch (DuplicateRecordException)
						{
							Key.GenerateNewClientId();
							feature.Key.ClientId = Key.CurrentClientId;
							_partConverter.Fill(record, feature);
							InsertUpdatableRecord(resultSet, record);
						}
						
						// The database-assigned Id is read back and combined with the client id so
						// the caller's feature carries its final key.
						feature.Key = new Key((int)resultSet["Id"], feature.Key.ClientId);
						UpdateResultSet(resultSet);
					}
				}

				partKey = feature.Key;
			};

			ExecuteInTransaction(databaseAction);

			return partKey;
		}

		/// <summary>
		/// Cleans up and DB info from any features that were marked as deleted.
		/// </summary>
		public void CleanupDeletedFeatures()
		{
			// Keys are gathered first and the reader closed before any deletion, so deleting rows
			// never happens while DeletedFeatures is still being read.
			var deletedFeatureKeys = new List<Key>();
			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetResultSetForTable(command, "DeletedFeatures"))
				{
					while (resultSet.Read())
					{
						deletedFeatureKeys.Add(DeletedFeaturesTableMapper.GetKey(resultSet));
					}
				}
			}
			foreach (var key in deletedFeatureKeys)
			{
				// Each feature is purged in its own transaction; if one fails, the ones already
				// purged stay purged.
				DeleteFeature(key);
			}
		}

		/// <summary>
		/// Gets the feature attribute for the specified part and name.
		/// </summary>
		/// <param name="featureKey">The part.</param>
		/// <param name="name">The name of the attribute.</param>
		/// <returns>The attribute if it exists, or null.</returns>
		/// <exception cref="ArgumentNullException">The specified <paramref name="featureKey"/> is null.</exception>
		/// <exception cref="ArgumentNullException">The specified <paramref name="name"/> is null.</exception>
		/// <exception cref="ArgumentException">The specified <paramref name="featureKey"/> is empty.</exception>
		public FeatureAttribute GetAttributeByName(Key featureKey, string name)
		{
			if (featureKey == null)
			{
				throw new ArgumentNullException("featureKey");
			}

			if (featureKey == Key.Empty)
			{
				throw new ArgumentException("The part's key is empty.", "featureKey");
			}

			if (string.IsNullOrEmpty(name))
			{
				throw new ArgumentNullException("name");
			}

			FeatureAttribute attribute = null;

			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetMatchingResultSet(command, DataTagsTableName, DataTagsTableKey, name, featureKey.Id, featureKey.ClientId))
				{
					if (resultSet.Read())
					{
						attribute = _attributeConverter.GetAttribute(resultSet);
					}
				}

				if (attribute != null)
				{
					GetDataTagValue(command, attribute);
				}
			}

			return attribute;
		}

		/// <summary>
		/// Gets the feature attribute for the specified part and name.
		/// </summary>
		/// <typeparam name="T">The type of attribute to retrieve.</typeparam>
		/// <param name="featureKey">The part.</param>
		/// <param name="name">The name of the attribute.</param>
		/// <returns>The attribute if it exists, or null.</returns>
		/// <exception cref="ArgumentNullException">The specified <paramref name="featureKey"/> is null.</exception>
		/// <exception cref="ArgumentNullException">The specified <paramref name="name"/> is null.</exception>
		/// <exception cref="ArgumentException">The specified <paramref name="featureKey"/> is empty.</exception>
		public T GetAttributeByName<T>(Key featureKey, string name) where T : FeatureAttribute
		{
			if (featureKey == null)
			{
				throw new ArgumentNullException("featureKey");
			}

			if (featureKey == Key.Empty)
			{
				throw new ArgumentException("The part's key is empty.", "featureKey");
			}

			if (string.IsNullOrEmpty(name))
			{
				throw new ArgumentNullException("name");
			}

			using (var command = GetTextCommand())
			{
				command.CommandText = "SELECT * FROM DataTags WHERE DataType = @dataType AND PartId = @partId AND PartClientId = @clientId AND Name = @name";
				command.Parameters.Add("@dataType", (int)DataTagFactory.GetDataTagDataType(typeof(T)));
				command.Parameters.Add("@partId", featureKey.Id);
				command.Parameters.Add("@clientId", featureKey.ClientId);
				command.Parameters.Add("@name", name);

				T attribute = null;

				using (var reader = GetReaderForSqlCommand(command))
				{
					if (reader.Read())
					{
						attribute = _attributeConverter.GetAttribute<T>(reader);
					}
				}

				if (attribute != null)
				{
					GetDataTagValue(command, attribute);
				}

				return attribute;
			}
		}

		/// <summary>
		/// Gets the list of attributes on a part by their specified attribute type.
		/// </summary>
		/// <param name="featureKey">The part.</param>
		/// <param name="attributeType">The attribute type to return.</param>
		/// <returns>The attributes for the part, or a zero length enumerable.</returns>
		/// <exception cref="ArgumentNullException">The specified <paramref name="featureKey"/> is null.</exception>
		/// <exception cref="ArgumentException">The specified <paramref name="featureKey"/> is empty.</exception>
		public IList<FeatureAttribute> GetAttributeListByType(Key featureKey, AttributeType attributeType)
		{
			if (featureKey == null)
			{
				throw new ArgumentNullException("featureKey");
			}

			if (featureKey == Key.Empty)
			{
				throw new ArgumentException("The part's key is empty.", "featureKey");
			}

			var attributes = new List<FeatureAttribute>();

			using (var command = GetTextCommand())
			{
				command.CommandText = "SELECT * FROM DataTags WHERE PartId = @partId AND PartClientId = @clientId AND Type = @type";
				command.Parameters.Add("@partId", featureKey.Id);
				command.Parameters.Add("@clientId", featureKey.ClientId);
				command.Parameters.Add("@type", (int)attributeType);

				using (var reader = GetReaderForSqlCommand(command))
				{
					while (reader.Read())
					{
						var attribute = _attributeConverter.GetAttribute(reader);
						attributes.Add(attribute);
					}
				}

				foreach (var attribute in attributes)
				{
					GetDataTagValue(command, attribute);
				}
			}

			return attributes;
		}

		/// <summary>
		/// Gets all attributes on a part by their specified attribute type.
		/// </summary>
		/// <typeparam name="T">The type of attribute to retrieve.</typeparam>
		/// <param name="featureKey">The part.</param>
		/// <param name="attributeType">The attribute type to return.</param>
		/// <returns>The attributes for the part, or a zero length enumerable.</returns>
		/// <exception cref="ArgumentNullException">The specified <paramref name="featureKey"/> is null.</exception>
		/// <exception cref="ArgumentException">The specified <paramref name="featureKey"/> is empty.</exception>
		public IList<T> GetAttributeListByType<T>(Key featureKey, AttributeType attributeType) where T : FeatureAttribute
		{
			if (featureKey == null)
			{
				throw new ArgumentNullException("featureKey");
			}

			if (featureKey == Key.Empty)
			{
				throw new ArgumentException("The part's key is empty.", "featureKey");
			}

			var attributes = new List<T>();

			using (var command = GetTextCommand())
			{
				command.CommandText = "SELECT * FROM DataTags WHERE DataType = @dataType AND PartId = @partId AND PartClientId = @clientId AND Type = @type";
				command.Parameters.Add("@dataType", (int)DataTagFactory.GetDataTagDataType(typeof(T)));
				command.Parameters.Add("@partId", featureKey.Id);
				command.Parameters.Add("@clientId", featureKey.ClientId);
				command.Parameters.Add("@type", (int)attributeType);

				using (var reader = GetReaderForSqlCommand(command))
				{
					while (reader.Read())
					{
						var attribute = _attributeConverter.GetAttribute<T>(reader);
						attributes.Add(attribute);
					}
				}

				foreach (var attribute in attributes)
				{
					GetDataTagValue(command, attribute);
				}
			}

			return attributes;
		}

		/// <summary>
		/// Gets the collection of attributes on part.
		/// </summary>
		/// <param name="featureKey">The part.</param>
		/// <returns>The feature attributes attached to the part, or a zero length enumerable.</returns>
		/// <exception cref="ArgumentNullException">The specified <paramref name="featureKey"/> is null.</exception>
		/// <exception cref="ArgumentException">The specified <paramref name="featureKey"/> is empty.</exception>
		public IList<FeatureAttribute> GetAttributeListForFeature(Key featureKey)
		{
			if (featureKey == null)
			{
				throw new ArgumentNullException("featureKey");
			}

			if (featureKey == Key.Empty)
			{
				throw new ArgumentException("The part's key is empty.", "featureKey");
			}

			var attributes = new List<FeatureAttribute>();

			using (var command = GetTextCommand())
			{
				command.CommandText = "SELECT * FROM DataTags WHERE PartId = @partId AND PartClientId = @clientId";
				command.Parameters.Add("@partId", featureKey.Id);
				command.Parameters.Add("@clientId", featureKey.ClientId);

				using (var reader = GetReaderForSqlCommand(command))
				{
					while (reader.Read())
					{
						var attribute = _attributeConverter.GetAttribute(reader);
						attributes.Add(attribute);
					}
				}

				foreach (var attribute in attributes)
				{
					GetDataTagValue(command, attribute);
				}
			}

			return attributes;
		}

		/// <summary>
		/// Gets the collection of attributes of the specifyied type on part.
		/// </summary>
		/// <typeparam name="T">The type of attribute to retrieve.</typeparam>
		/// <param name="featureKey">The part.</param>
		/// <returns>The feature attributes attached to the part, or a zero length enumerable.</returns>
		/// <exception cref="ArgumentNullException">The specified <paramref name="featureKey"/> is null.</exception>
		/// <exception cref="ArgumentException">The specified <paramref name="featureKey"/> is empty.</exception>
		public IList<T> GetAttributeListForFeature<T>(Key featureKey) where T : FeatureAttribute
		{
			if (featureKey == null)
			{
				throw new ArgumentNullException("featureKey");
			}

			if (featureKey == Key.Empty)
			{
				throw new ArgumentException("The part's key is empty.", "featureKey");
			}

			var attributes = new List<T>();

			using (var command = GetTextCommand())
			{
				command.CommandText = "SELECT * FROM DataTags WHERE DataType = @dataType AND PartId = @partId AND PartClientId = @clientId";
				command.Parameters.Add("@dataType", (int)DataTagFactory.GetDataTagDataType(typeof(T)));
				command.Parameters.Add("@partId", featureKey.Id);
				command.Parameters.Add("@clientId", featureKey.ClientId);

				using (var reader = GetReaderForSqlCommand(command))
				{
					while (reader.Read())
					{
						var attribute = _attributeConverter.GetAttribute<T>(reader);
						attributes.Add(attribute);
					}
				}

				foreach (var attribute in attributes)
				{
					GetDataTagValue(command, attribute);
				}
			}

			return attributes;
		}

        /// <summary>
        /// Gets an equality filter for an int valued attribute.
        /// </summary>
        /// <param name="attributeName">Name of the attribute.</param>
        /// <param name="attributeValue">Value to compare attribute against.</param>
        /// <param name="comparison">Type of comparison to make.</param>
        /// <returns>An <see cref="AttributeEqualityFilter"/>.</returns>
        public AttributeEqualityFilter GetEqualityFilter(string attributeName, int attributeValue, EqualityFilterComparison comparison)
        {
			return new SqlCeAttributeEqualityFilter(this, attributeName, comparison, attributeValue, AttributeDataType.Int);
        }

        /// <summary>
        /// Gets an equality filter for a double valued attribute.
        /// </summary>
        /// <param name="attributeName">Name of the attribute.</param>
        /// <param name="attributeValue">Value to compare attribute against.</param>
        /// <param name="comparison">Type of comparison to make.</param>
        /// <returns>An <see cref="AttributeEqualityFilter"/>.</returns>
        public AttributeEqualityFilter GetEqualityFilter(string attributeName, double attributeValue, EqualityFilterComparison comparison)
        {
			return new SqlCeAttributeEqualityFilter(this, attributeName, comparison, attributeValue, AttributeDataType.Double);
        }

        /// <summary>
        /// Gets an equality filter for a DateTime valued attribute.
        /// </summary>
        /// <param name="attributeName">Name of the attribute.</param>
        /// <param name="attributeValue">Value to compare attribute against.</param>
        /// <param name="comparison">Type of comparison to make.</param>
        /// <returns>An <see cref="AttributeEqualityFilter"/>.</returns>
        public AttributeEqualityFilter GetEqualityFilter(string attributeName, DateTime attributeValue, EqualityFilterComparison comparison)
        {
			return new SqlCeAttributeEqualityFilter(this, attributeName, comparison, attributeValue, AttributeDataType.DateTime);
        }

		/// <summary>
		/// Gets the spatial feature with the specified part key from the project.
		/// </summary>
		/// <param name="featureKey">The part key to retrieve the feature for.</param>
		/// <returns>The requested spatial feature, or null if it is not found.</returns>
		/// <exception cref="ArgumentNullException">The specified <paramref name="featureKey"/> is null.</exception>
		/// <exception cref="InvalidOperationException">The specified <paramref name="featureKey"/> is empty.</exception>
		public SpatialFeature GetFeature(Key featureKey)
		{
			if (featureKey == null)
			{
				throw new ArgumentNullException("featureKey");
			}

			if (featureKey == Key.Empty)
			{
				throw new InvalidOperationException("The part key is empty.");
			}

			// Marked features read as absent, although their rows still exist.
			if (IsFeatureMarkedAsDeleted(featureKey))
			{
				return null;
			}

			using (var command = GetTextCommand())
			{
				// This join matches on part type name and catalog id, so the row carries the
				// geometry type of the feature's own catalog.
				command.CommandText = "SELECT DISTINCT Id, ClientId, Geometry, PartTypeName, PartTypeCatalogId, GeometryType FROM Parts, PartTypes WHERE PartTypes.Name = Parts.PartTypeName AND PartTypes.CatalogId = Parts.PartTypeCatalogId AND Parts.Id = @id AND Parts.ClientId = @clientId";
				command.Parameters.Add("@id", featureKey.Id);
				command.Parameters.Add("@clientId", featureKey.ClientId);

				using (var reader = GetReaderForSqlCommand(command))
				{
					if (reader.Read())
					{
						var part = _partConverter.GetPart(reader);
						return part;
					}
					return null;
				}
			}
		}

		/// <summary>
		/// Gets count of features for a specified layer.
		/// </summary>
		/// <param name="layerKey">Catalog ID and layer name.</param>
		/// <returns>The feature count.</returns>
		/// <exception cref="ArgumentException">layer name needs to be specified.</exception>
		/// <remarks>
		/// Since a layer can be in multiple catalogs, the catalog ID
		/// should also be specified. NOTE: a specified catalog ID of 0
		/// implies the catalog ID is unknown.
		/// </remarks>
		public int GetFeatureCount(LayerKey layerKey)
		{
			if (string.IsNullOrEmpty(layerKey.LayerName))
			{
				throw new ArgumentException("The layer name cannot be null.", "layerKey");
			}

			using (var command = GetTextCommand())
			{
				// This count includes features marked deleted, unlike the feature lists.
				command.CommandText = "SELECT COUNT(*) FROM Parts WHERE PartTypeName = @partTypeName AND PartTypeCatalogId = @catalogId";
				command.Parameters.Add("@partTypeName", layerKey.LayerName);
				command.Parameters.Add("@catalogId", layerKey.CatalogId);

				using (var reader = GetReaderForSqlCommand(command))
				{
					if (reader.Read())
					{
						return reader.GetInt32(0);
					}
					return 0;
				}
			}
		}

		/// <summary>
		/// Gets the label for the specified spatial feature.
		/// </summary>
		/// <param name="featureKey">The part key to retrieve the label for.</param>
		/// <returns>The label for the feature, or null.</returns>
		/// <exception cref="ArgumentNullException">The specified <paramref name="featureKey"/> is null.</exception>
		/// <exception cref="InvalidOperationException">The specified <paramref name="featureKey"/> is empty.</exception>
		public FeatureLabel GetFeatureLabel(Key featureKey)
		{
			if (featureKey == null)
			{
				throw new ArgumentNullException("featureKey");
			}

			if (featureKey == Key.Empty)
			{
				throw new InvalidOperationException("The part key is empty.");
			}

			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetMatchingResultSet(command, LabelTableName, LabelTableKey, featureKey.Id, featureKey.ClientId))
				{
					if (resultSet.Read())
					{
						var partLayer = _labelConverter.GetPartLayer(resultSet);
						return partLayer;
					}
					return null;
				}
			}
		}

		/// <summary>
		/// Gets the specified part layer.
		/// </summary>
		/// <param name="layerKey">Catalog ID and layer name.</param>
		/// <returns>The selected part layer, or null if not found.</returns>
		/// <remarks>
		/// Since a layer can be in multiple catalogs, the catalog ID
		/// should also be specified. NOTE: a specified catalog ID of 0
		/// implies the catalog ID is unknown.
		/// </remarks>
		public SpatialFeatureType GetFeatureLayer(LayerKey layerKey)
		{
			if (string.IsNullOrEmpty(layerKey.LayerName))
			{
				throw new ArgumentException("The layer name cannot be null.", "layerKey");
			}

			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetMatchingResultSet(command, PartTypesTableName, PartTypesTableKey, layerKey.LayerName, layerKey.CatalogId))
				{
					if (resultSet.Read())
					{
						var partType = _partTypeConverter.GetPartType(resultSet);
						return partType;
					}
					return null;
				}
			}
		}

		/// <summary>
		/// Gets all of the part layers in the project.
		/// </summary>
		/// <returns>A enumerable of all of the part layers in the project.</returns>
		public IList<SpatialFeatureType> GetFeatureLayerList()
		{
			var partLayers = new List<SpatialFeatureType>();

			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetResultSetForTable(command, PartTypesTableName))
				{
					while (resultSet.Read())
					{
						var partType = _partTypeConverter.GetPartType(resultSet);
						partLayers.Add(partType);
					}
				}
			}

			return partLayers;
		}

		/// <summary>
		/// Gets all of the spatial features in the project.
		/// </summary>
		/// <returns>An enumerable collection of all spatial features in the project.</returns>
		public IList<SpatialFeature> GetFeatureList()
		{
			var parts = new List<SpatialFeature>();

			using (var command = GetTextCommand())
			{
				// The left join with the IS NULL test leaves out features marked deleted.
				command.CommandText = @"SELECT Parts.Id, Parts.ClientId, Parts.Geometry, PartTypes.Name, PartTypes.CatalogId, PartTypes.GeometryType 
FROM Parts 
JOIN PartTypes 
ON Parts.PartTypeName = PartTypes.Name 
AND Parts.PartTypeCatalogId = PartTypes.CatalogId
LEFT JOIN DeletedFeatures
ON Parts.Id = DeletedFeatures.Id 
AND Parts.ClientId = DeletedFeatures.ClientId
WHERE DeletedFeatures.Id IS NULL;";

				using (var reader = GetReaderForSqlCommand(command))
				{
					while (reader.Read())
					{
						var part = _partConverter.GetPart(reader);
                        if (part != null)
						    parts.Add(part);
					}
				}
			}

			return parts;
		}

		/// <summary>
		/// Gets all spatial features in the project for a layer.
		/// </summary>
		/// <param name="layerKey">Catalog ID and layer name.</param>
		/// <returns>An enumerable collection of the spatial features for the part type.</returns>
		/// <exception cref="ArgumentException">layer name needs to be specified.</exception>
		/// <remarks>
		/// Since a layer can be in multiple catalogs, the catalog ID
		/// should also be specified. NOTE: a specified catalog ID of 0
		/// implies the catalog ID is unknown.
		/// </remarks>
		public IList<SpatialFeature> GetFeatureListByType(LayerKey layerKey)
		{
			if (string.IsNullOrEmpty(layerKey.LayerName))
			{
				throw new ArgumentException("The layer name cannot be null.", "layerKey");
			}

			var parts = new List<SpatialFeature>();

			using (var command = GetTextCommand())
			{
                command.CommandText = @"SELECT Parts.Id, Parts.ClientId, Parts.Geometry, PartTypes.Name, PartTypes.CatalogId, PartTypes.GeometryType 
FROM Parts 
JOIN PartTypes 
ON Parts.PartTypeName = PartTypes.Name 
AND Parts.PartTypeCatalogId = PartTypes.CatalogId
LEFT JOIN DeletedFeatures
ON Parts.Id = DeletedFeatures.Id 
AND Parts.ClientId = DeletedFeatures.ClientId
WHERE Parts.PartTypeName = @partTypeName AND Parts.PartTypeCatalogId = @catalogId AND DeletedFeatures.Id IS NULL;";
				command.Parameters.Add("@partTypeName", layerKey.LayerName);
				command.Parameters.Add("@catalogId", layerKey.CatalogId);

				using (var reader = GetReaderForSqlCommand(command))
				{
					while (reader.Read())
					{
						var part = _partConverter.GetPart(reader);
                        if (part != null)
						    parts.Add(part);
					}
				}
			}

			return parts;
		}

		/// <summary>
		/// Gets the filterable list of the part type attributes.
		/// </summary>
		/// <param name="layerKey">Catalog ID and layer name.</param>
		/// <returns>Available attributes for the part type.</returns>
		/// <exception cref="ArgumentException">layer name needs to be specified.</exception>
		/// <remarks>
		/// Since a layer can be in multiple catalogs, the catalog ID
		/// should also be specified. NOTE: a specified catalog ID of 0
		/// implies the catalog ID is unknown.
		/// </remarks>
		public IList<FeatureAttribute> GetFilterableAttributesForPartLayer(LayerKey layerKey)
		{
			if (string.IsNullOrEmpty(layerKey.LayerName))
			{
				throw new ArgumentException("The layer name cannot be null.", "layerKey");
			}

			var results = new List<FeatureAttribute>();
			using (var command = GetTextCommand())
			{
				// DISTINCT reduces the result to one row per name, data type and attribute type
				// across the layer's features.
				command.CommandText = "SELECT DISTINCT DataTags.Name, DataTags.DataType, DataTags.Type " +
									  "FROM DataTags INNER JOIN Parts ON Parts.Id=DataTags.PartId " +
									  "AND Parts.ClientId=DataTags.PartClientId " +
									  "AND Parts.PartTypeName=@name " +
									  "AND Parts.PartTypeCatalogId=@catalogId ";
				command.Parameters.AddWithValue("@name", layerKey.LayerName);
				command.Parameters.AddWithValue("@catalogId", layerKey.CatalogId);

				using (var reader = GetReaderForSqlCommand(command))
				{
					while (reader.Read())
					{
						var name = _dataHandler.GetString(0, reader);
						var dataType = _attributeConverter.GetAttributeDataType(reader,1);
						var type = _attributeConverter.GetAttributeType(reader, 2);
						// Data types outside these four are skipped.
						switch (dataType)
						{
							case AttributeDataType.String:
								results.Add(new StringAttribute(name) { AttributeType = type });
								break;
							case AttributeDataType.Int:
								results.Add(new IntegerAttribute(name) { AttributeType = type });
								break;
							case AttributeDataType.Double:
								results.Add(new DoubleAttribute(name) { AttributeType = type });
								break;
							case AttributeDataType.DateTime:
								results.Add(new DateTimeAttribute(name) { AttributeType = type });
								break;
						}
					}
				}
			}

			//remove the duplicate attributes - if a duplicate exists, then it is not filterable
			var duplicateNames = results.GroupBy(a => a.Name)
										.Where(g => g.Count() > 1)
										.Select(g => g.Key)
										.ToList();
			// A name occurring with more than one data type or attribute type is dropped
			// completely, because such an attribute cannot be filtered by one type. For example,
			// "Depth" stored as Int on one feature and as Double on another is removed.
			foreach (var duplicateName in duplicateNames)
			{
				var dname = duplicateName;
				results.RemoveAll(a => a.Name == dname);
			}
			return results;
		}

		/// <summary>
		/// Gets the information about the project it is currently opened on.
		/// </summary>
		/// <returns>The project information, or null.</returns>
		public ProjectInfo GetProjectInfo()
		{
			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetResultSetForTable(command, ProjectInfoTableName))
				{
					if (resultSet.Read())
					{
						var info = _projectInfoConverter.GetProjectInfo(resultSet);
						return info;
					}
					return null;
				}
			}
		}

		/// <summary>
		/// Gets a string filter.
		/// </summary>
		/// <param name="attributeName">Name of the attribute.</param>
		/// <param name="attributeValue">Value to compare attribute against.</param>
		/// <param name="comparison">Type of comparison to make.</param>
		public AttributeStringFilter GetStringFilter(string attributeName, string attributeValue, StringFilterComparison comparison)
		{
			return new SqlCeAttributeStringFilter(this, attributeName, attributeValue, comparison);
		}

		/// <summary>
		/// Gets the symbol settings for the specified symbol settings identifier.
		/// </summary>
		/// <param name="symbolSettingsKey">The key of the symbol settings to retrieve.</param>
		/// <returns>The symbol settings.</returns>
		public SymbolSettings GetSymbolSettings(Key symbolSettingsKey)
		{
			if (symbolSettingsKey == null)
			{
				throw new ArgumentNullException("symbolSettingsKey");
			}

			if (symbolSettingsKey == Key.Empty)
			{
				throw new InvalidOperationException("The symbol settings key is empty.");
			}

			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetMatchingResultSet(command, SymbolSettingsTableName, SymbolSettingsTableKey, symbolSettingsKey.Id, symbolSettingsKey.ClientId))
				{
					if (resultSet.Read())
					{
						var symbolSettings = _symbolSettingsConverter.GetSymbolSettings(resultSet);
						return symbolSettings;
					}
					return null;
				}
			}
		}

		/// <summary>
		/// Checks if a feature is marked as deleted.
		/// </summary>
		/// <param name="featureKey">The feature key to check.</param>
		/// <returns>A boolean value indicating if the feature has been marked as deleted.</returns>
		public bool IsFeatureMarkedAsDeleted(Key featureKey)
		{
			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetMatchingResultSet(command, "DeletedFeatures", "PK_DeletedFeatures", featureKey.Id, featureKey.ClientId))
				{
					return resultSet.Read();
				}
			}
		}

		/// <summary>
		/// Modifies the specified feature attribute in the project.
		/// </summary>
		/// <param name="attribute">The attribute to modify.</param>
		/// <exception cref="ArgumentNullException">The specified <paramref name="attribute"/> is null.</exception>
		/// <exception cref="InvalidOperationException">The part key is empty - the attribute is does not belong to a spatial feature.</exception>
		/// <exception cref="InvalidOperationException">There is no place to store the attribute.</exception>
		/// <exception cref="InvalidOperationException">There is no primary key to locate the attribute with.</exception>
		public void Modify(FeatureAttribute attribute)
		{
			if (attribute == null)
			{
				throw new ArgumentNullException("attribute");
			}

			if (attribute.PartKey == Key.Empty)
			{
				throw new InvalidOperationException("The part key for the data tag is empty.");
			}

			var datatagTableName = _sqlCeDataTagTableMapper.GetInheritedTableName(attribute.DataType);
			if (string.IsNullOrEmpty(datatagTableName))
			{
				throw new InvalidOperationException("There is not an available table to store the data tag in.");
			}

			var datatagTablePrimaryKey = _sqlCeDataTagTableMapper.GetInheritedTablePrimaryKey(attribute.DataType);
			if (string.IsNullOrEmpty(datatagTablePrimaryKey))
			{
				throw new InvalidOperationException("There is not an available primary key to search with.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, datatagTableName, datatagTablePrimaryKey, attribute.Name, attribute.PartKey.Id, attribute.PartKey.ClientId))
					{
						// Modify and Remove quietly do nothing when no matching row exists.
						if (resultSet.Read())
						{
							_attributeConverter.FillInherited(resultSet, attribute);
							UpdateResultSet(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Modifies the specified symbol settings in the project.
		/// </summary>
		/// <param name="symbolSettings">The symbol settings to modify.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="symbolSettings"/> is null.
		/// </exception>
		public void Modify(SymbolSettings symbolSettings)
		{
			if (symbolSettings == null)
			{
				throw new ArgumentNullException("symbolSettings");
			}

			if (symbolSettings.Key == Key.Empty)
			{
				throw new InvalidOperationException("The symbol settings key is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, SymbolSettingsTableName, SymbolSettingsTableKey, symbolSettings.Key.Id, symbolSettings.Key.ClientId))
					{
						if (resultSet.Read())
						{
							_symbolSettingsConverter.Fill(resultSet, symbolSettings);
							UpdateResultSet(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Modifies the specified feature label in the project.
		/// </summary>
		/// <param name="featureLabel">The label to modify.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="featureLabel"/> is null.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The specified <paramref name="featureLabel"/> does not contain a key to a part.
		/// </exception>
		public void Modify(FeatureLabel featureLabel)
		{
			if (featureLabel == null)
			{
				throw new ArgumentNullException("featureLabel");
			}

			if (featureLabel.FeatureKey == Key.Empty)
			{
				throw new InvalidOperationException("The part key for the part label is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, LabelTableName, LabelTableKey, featureLabel.FeatureKey.Id, featureLabel.FeatureKey.ClientId))
					{
						if (resultSet.Read())
						{
							_labelConverter.Fill(resultSet, featureLabel);
							UpdateResultSet(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Modifies the specified spatial feature type in the project.
		/// </summary>
		/// <param name="catalogFeature">The feature type to modify.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="catalogFeature"/> is null.
		/// </exception>
		public void Modify(SpatialFeatureType catalogFeature)
		{
			if (catalogFeature == null)
			{
				throw new ArgumentNullException("catalogFeature");
			}

			if (string.IsNullOrEmpty(catalogFeature.Name))
			{
				throw new InvalidOperationException("The part type name is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, PartTypesTableName, PartTypesTableKey, catalogFeature.Name, catalogFeature.CatalogId))
					{
						if (resultSet.Read())
						{
							_partTypeConverter.Fill(resultSet, catalogFeature);
							UpdateResultSet(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Modifies the specified spatial feature in the project.
		/// </summary>
		/// <param name="feature">The feature to modify.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="feature"/> is null.
		/// </exception>
		public void Modify(SpatialFeature feature)
		{
			if (feature == null)
			{
				throw new ArgumentNullException("feature");
			}

			if (feature.Key == Key.Empty)
			{
				throw new InvalidOperationException("The part's key is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, PartsTableName, PartsTableKey, feature.Key.Id, feature.Key.ClientId))
					{
						if (resultSet.Read())
						{
							_partConverter.Fill(resultSet, feature);
							UpdateResultSet(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Removes the specified feature attribute from the project.
		/// </summary>
		/// <param name="attribute">The attribute to remove.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="attribute"/> is null.
		/// </exception>
		public void Remove(FeatureAttribute attribute)
		{
			if (attribute == null)
			{
				throw new ArgumentNullException("attribute");
			}

			if (attribute.PartKey == Key.Empty)
			{
				throw new InvalidOperationException("The part key for the data tag is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, DataTagsTableName, DataTagsTableKey, attribute.Name, attribute.PartKey.Id, attribute.PartKey.ClientId))
					{
						if (resultSet.Read())
						{
							// Only the base DataTags row is deleted; the value row in the
							// type-specific table is not touched here.
							DeleteRecord(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Removes the specified symbol settings from the project.
		/// </summary>
		/// <param name="symbolSettings">The symbol settings to remove.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="symbolSettings"/> is null.
		/// </exception>
		public void Remove(SymbolSettings symbolSettings)
		{
			if (symbolSettings == null)
			{
				throw new ArgumentNullException("symbolSettings");
			}

			if (symbolSettings.Key == Key.Empty)
			{
				throw new InvalidOperationException("The symbol settings key is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, SymbolSettingsTableName, SymbolSettingsTableKey, symbolSettings.Key.Id, symbolSettings.Key.ClientId))
					{
						if (resultSet.Read())
						{
							DeleteRecord(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Removes the specified feature label from the project.
		/// </summary>
		/// <param name="featureLabel">The label to remove.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="featureLabel"/> is null.
		/// </exception>
		/// <exception cref="InvalidOperationException">
		/// The specified <paramref name="featureLabel"/> does not contain a key to a part.
		/// </exception>
		public void Remove(FeatureLabel featureLabel)
		{
			if (featureLabel == null)
			{
				throw new ArgumentNullException("featureLabel");
			}

			if (featureLabel.FeatureKey == Key.Empty)
			{
				throw new InvalidOperationException("The part key for the part label is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, LabelTableName, LabelTableKey, featureLabel.FeatureKey.Id, featureLabel.FeatureKey.ClientId))
					{
						if (resultSet.Read())
						{
							DeleteRecord(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Removes the specified part layer from the project.
		/// </summary>
		/// <param name="partLayer">The part layer to remove.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="partLayer"/> is null.
		/// </exception>
		public void Remove(SpatialFeatureType partLayer)
		{
			if (partLayer == null)
			{
				throw new ArgumentNullException("partLayer");
			}

			if (string.IsNullOrEmpty(partLayer.Name))
			{
				throw new InvalidOperationException("The part type name is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					// The lookup uses the layer name and catalog id, so only the layer of that
					// catalog is removed.
					using (var resultSet = GetMatchingResultSet(command, PartTypesTableName, PartTypesTableKey, partLayer.Name, partLayer.CatalogId))
					{
						if (resultSet.Read())
						{
							DeleteRecord(resultSet);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Marks the specified spatial feature as deleted in the project.
		/// </summary>
		/// <param name="feature">The feature to remove.</param>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="feature"/> is null.
		/// </exception>
		public void Remove(SpatialFeature feature)
		{
			if (feature == null)
			{
				throw new ArgumentNullException("feature");
			}

			if (feature.Key == Key.Empty)
			{
				throw new InvalidOperationException("The key is empty.");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, "DeletedFeatures", "PK_DeletedFeatures", feature.Key.Id, feature.Key.ClientId))
					{
						// Marking is idempotent: a feature already marked is left as it is. The
						// Parts row stays until CleanupDeletedFeatures purges it.
						if (!resultSet.Read())
						{
							var record = resultSet.CreateRecord();
							DeletedFeaturesTableMapper.AddFeature(record.ToSettableRecord(), feature.Key);
							InsertUpdatableRecord(resultSet,record);
						}
					}
				}
			};

			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Updates the project information for the current database.
		/// </summary>
		/// <exception cref="ArgumentNullException">
		/// The specified <paramref name="projectInfo"/> is null.
		/// </exception>
		public void Update(ProjectInfo projectInfo)
		{
			if (projectInfo == null)
			{
				throw new ArgumentNullException("projectInfo");
			}

			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, ProjectInfoTableName))
					{
						// The project info table holds one row: an existing row is overwritten,
						// otherwise one is inserted.
						if (resultSet.Read())
						{
							_projectInfoConverter.Fill(resultSet, projectInfo);
						}
						else
						{
							var record = GetUpdatableRecord(resultSet);
							_projectInfoConverter.Fill(record, projectInfo);
							InsertUpdatableRecord(resultSet, record);
						}
						UpdateResultSet(resultSet, false);
					}

					// The cached project info is cleared so the next GetCurrentProjectInfo reads
					// the updated row back.
					_currentProjectInfo = null;
				}
			};

			// The value is stored through the type-specific table only; the DataTags base row is
			// not changed.
			ExecuteInTransaction(databaseAction);
		}

		#endregion Public Methods

		#region Protected Methods

		/// <summary>
		/// Executes a list of database commands in a transaction.
		/// </summary>
		/// <param name="action">The action to execute in the transaction.</param>
		/// <param name="commitMode">Specifies the behavior of the transaction commit. See System.Data.SqlServerCe.CommitMode.</param>
		protected override void ExecuteInTransaction(Action action, CommitMode commitMode)
		{
			// Every transactional change also stamps the project's last-edited time inside the
			// same transaction, so the stamp commits or rolls back together with the change.
			Action databaseAction = () =>
			{
				action();
				SetTimeStamp();
			};

			base.ExecuteInTransaction(databaseAction, commitMode);

			// The side file is written only after the commit, so it always reflects committed
			// data; it is rewritten on every call, including nested ones such as DeleteFeature
			// calling Remove.
			ProjectInfo projectInfo;
			// The same lock as SetTimeStamp, so the side file is never written while the time
			// stamp row is being changed.
			lock (_infoLock)
			{
				// GetProjectInfo returns null when the ProjectInfo table has no row, in which case
				// no side file is written.
				projectInfo = GetProjectInfo();
				if (projectInfo != null)
				{
					projectInfo.Serialize(_infoSerializer, _infoFilePath);
				}
			}
		}

		/// <summary>
		/// Gets the available updates for the current version.
		/// </summary>
		/// <returns>The available updates, or null.</returns>
		protected override SchemaUpdateList GetAvailableUpdates()
		{
			try
			{
				using (var updateStream = Assembly.GetExecutingAssembly().GetManifestResourceStream("SELVEREN.Aspect.Resources.ProjectDatabase.Updates.xml"))
				{
					// A missing embedded update list yields null, and a load or parse failure is
					// logged and also yields null.
					if (updateStream != null)
						return SchemaUpdateList.Deserialize(updateStream);
					else
						return null;
				}
			}
			catch (Exception ex)
			{
				ErrorLogger.Error(ex.Message, ex);
				return null;
			}
		}

		/// <summary>
		/// Sets the schema version for the database.
		/// </summary>
		/// <param name="schemaVersion">The schema version of the database</param>
		protected override void SetSchemaVersion(SchemaVersion schemaVersion)
		{
			Action databaseAction = () =>
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, "DatabaseInfo"))
					{
						// Only the schema columns are changed on an existing row; a new row starts
						// at provisioned version 0.0.
						if (resultSet.Read())
						{
							resultSet.SetInt32(0, schemaVersion.Major);
							resultSet.SetInt32(1, schemaVersion.Minor);
						}
						else
						{
							var record = GetUpdatableRecord(resultSet);
							record.SetInt32(0, schemaVersion.Major);
							record.SetInt32(1, schemaVersion.Minor);
							record.SetInt32(2, 0);
							record.SetInt32(3, 0);
							InsertUpdatableRecord(resultSet, record);
						}
						UpdateResultSet(resultSet, false);
					}
				}
			};
			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Verifies the tables of the database, creating the deleted features table if it is missing.
		/// </summary>
		protected override void VerifyTables()
		{
			base.VerifyTables();
			// Older databases may lack DeletedFeatures; it is created here so the delete-marking
			// methods can rely on it.
			if (!HasTable("DeletedFeatures"))
			{
				LoadSchema(DeletedFeaturesTableMapper.GetTableSchema());
			}
		}
	
		#endregion Protected Methods

		#region Private Methods

		/// <summary>
		/// Deletes a feature and all tags and labels associated with it.
		/// </summary>
		/// <param name="featureKey">The feature key for the feature to delete.</param>
		private void DeleteFeature(Key featureKey)
		{
			// Label and attributes are removed before the part row, so no child row outlives its
			// feature. The mark in DeletedFeatures goes with the part row, as its foreign key cascades.
			Action databaseAction = () =>
			{
				var label = GetFeatureLabel(featureKey);
				if (label != null)
				{
					Remove(label);
				}

				var attributes = GetAttributeListForFeature(featureKey);
				foreach (var attribute in attributes)
				{
					Remove(attribute);
				}

				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetMatchingResultSet(command, PartsTableName, PartsTableKey, featureKey.Id, featureKey.ClientId))
					{
						if (resultSet.Read())
						{
							DeleteRecord(resultSet);
						}
					}
				}
			};
			ExecuteInTransaction(databaseAction);
		}

		/// <summary>
		/// Gets the current project info, reading from the database if necessary.
		/// </summary>
		private ProjectInfo GetCurrentProjectInfo()
		{
			// Caches the first read; it stays until Update clears it.
			return _currentProjectInfo ?? (_currentProjectInfo = GetProjectInfo());
		}

		private void GetDataTagValue(SqlCeCommand command, FeatureAttribute attribute)
		{
			var inheritedTableName = _sqlCeDataTagTableMapper.GetInheritedTableName(attribute.DataType);
			var inheritedPrimaryKey = _sqlCeDataTagTableMapper.GetInheritedTablePrimaryKey(attribute.DataType);

			// Attributes whose data type has no value table keep their default value.
			if (string.IsNullOrEmpty(inheritedTableName) || string.IsNullOrEmpty(inheritedPrimaryKey))
			{
				return;
			}

			using (var resultSet = GetMatchingResultSet(command, inheritedTableName, inheritedPrimaryKey, attribute.Name, attribute.PartKey.Id, attribute.PartKey.ClientId))
			{
				if (resultSet.Read())
				{
					_attributeConverter.SetAttributeValue(resultSet, attribute);
				}
			}
		}

		/// <summary>
		/// Removes the marking of the feature as deleted.
		/// </summary>
		/// <param name="featureKey">The feature key to oprate on.</param>
		/// <returns>Boolean value indicating if a feature was unmarked as deleted.</returns>
		private bool UnmarkDeletedFeature(Key featureKey)
		{
			using (var command = GetTableDirectCommand())
			{
				using (var resultSet = GetMatchingResultSet(command, "DeletedFeatures", "PK_DeletedFeatures", featureKey.Id, featureKey.ClientId))
				{
					if (resultSet.Read())
					{
						DeleteRecord(resultSet);
						return true;
					}
					return false;
				}
			}
		}

		/// <summary>
		/// Sets the project information time stamp to the current date and time.
		/// </summary>
		protected void SetTimeStamp()
		{
			SetTimeStamp(DateTime.Now);
		}

		/// <summary>
		/// Sets the project information time stamp to the specified date and time.
		/// </summary>
		/// <param name="dateTime">The time stamp to use.</param>
		protected void SetTimeStamp(DateTime dateTime)
		{
			lock (_infoLock)
			{
				using (var command = GetTableDirectCommand())
				{
					using (var resultSet = GetResultSetForTable(command, ProjectInfoTableName))
					{
						// With no ProjectInfo row nothing is stamped; no row is created here.
						if (resultSet.Read())
						{
							// Ordinal 4 is taken as the last-edited column of ProjectInfo; if that
							// table's column order changes, this constant has to change too.
							resultSet.SetDateTime(LastEditedDateOrdinal, dateTime);
							UpdateResultSet(resultSet, false);
						}
					}
				}
			}
		}

		#endregion Private Methods
	}
}
