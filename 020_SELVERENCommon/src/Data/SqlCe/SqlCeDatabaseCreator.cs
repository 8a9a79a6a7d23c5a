using System.Collections.Generic;
using System.Data.SqlServerCe;
using Activator2 = SELVEREN.Common.Activator2;

namespace SELVEREN.Common.Data.SqlCe
{
    /// <summary>
    /// Creates SQL Server Compact database files, loads schema queries into them, and can return a
    /// typed database for the file.
    /// </summary>
    public class SqlCeDatabaseCreator
    {
        private readonly SqlCeErrorHandler _errorHandler = new SqlCeErrorHandler();

        /// <summary>
        /// Creates the database.
        /// </summary>
        /// <typeparam name="T">Returns the db type you want, for example,
        /// SqlCeManagementDatabase or SqlCeProjectDatabase</typeparam>
        /// <param name="fileName">Name of the file.</param>
        /// <returns>
        /// A Database
        /// </returns>
        public T CreateDatabase<T>(string fileName) where T : SqlCeDatabase
        {
            CreateDatabaseFile(fileName);

            // T needs a constructor that takes the file name, since it is created by reflection.
            var database = (T)Activator2.CreateInstance(typeof(T), fileName);

            return database;
        }

        /// <summary>
        /// Creates the database.
        /// </summary>
        /// <typeparam name="T">Returns the db type you want, for example,
        /// SqlCeManagementDatabase or SqlCeProjectDatabase</typeparam>
        /// <param name="fileName">Name of the file.</param>
        /// <param name="schemaSqlQueries">List of queries to execute to create the database</param>
        /// <returns>
        /// A Database
        /// </returns>
        public T CreateDatabase<T>(string fileName, IList<string> schemaSqlQueries) where T : SqlCeDatabase
        {
            CreateDatabaseFile(fileName);

            // The schema is loaded over a separate exclusive connection, which is closed before
            // the database object opens the file.
            LoadSchema(fileName, schemaSqlQueries);

            var database = (T)Activator2.CreateInstance(typeof(T), fileName);

            return database;
        }

        /// <summary>
        /// Creates the database. DOES NOT INSTANTIATE an <see cref="SqlCeDatabase"/>.
        /// Use this override when you're 100% certain that you don't need to create an
        /// instance of your <see cref="SqlCeDatabase"/>.
        /// <note>Database may not be fully operational until repaired after this call.</note>
        /// </summary>
        /// <param name="fileName">Name of the file.</param>
        /// <param name="schemaSqlQueries">List of queries to execute to create the database</param>
        public void CreateDatabase(string fileName, IList<string> schemaSqlQueries)
        {
            CreateDatabaseFile(fileName);

            LoadSchema(fileName, schemaSqlQueries);
        }

        private void CreateDatabaseFile(string fileName)
        {
            var parameters = new SqlCeCreationParameters {DataSource = fileName};
            var connectionString = SqlCeConnectionStringFactory.GetSqlCeCreationString(parameters);
            try
            {
                using (var engine = new SqlCeEngine(connectionString))
                {
                    engine.CreateDatabase();
                }
            }
            catch (SqlCeException exception)
            {
                // Turns the engine error into a database exception.
                _errorHandler.ThrowDatabaseException(exception);
            }
        }

        public void LoadSchema(string fileName, IEnumerable<string> schemaSqlQueries)
        {
            var parameters = new SqlCeConnectionParameters { DataSource = fileName, FileMode = SqlCeFileMode.Exclusive };
            var connectionString = SqlCeConnectionStringFactory.GetSqlCeConnectionString(parameters);

            try
            {
                using (var connection = new SqlCeConnection(connectionString))
                {
                    connection.Open();
                    foreach (var sql in schemaSqlQueries)
                    {
                        var query = sql.Trim();
                        if (string.IsNullOrEmpty(query))
                        {
                            continue;
                        }

                        try
                        {
                            using (var cmd = connection.CreateCommand())
                            {
                                cmd.CommandType = System.Data.CommandType.Text;
                                // The untrimmed text is run; trimming only decides whether the
                                // query is skipped.
                                cmd.CommandText = sql;
                                cmd.ExecuteNonQuery();
                            }
                        }
                        catch (SqlCeException exception)
                        {
                            var databaseException = _errorHandler.GetDatabaseException(exception);
                            // Queries before this one stay applied; the run stops at the first
                            // failure, with no rollback.
                            throw new Exceptions.SqlCeSchemaUpdateException(string.Format("Unable to update schema. Error occurred with the following query: {0}", query), databaseException);
                        }
                    }
                }
            }
            catch (SqlCeException exception)
            {
                _errorHandler.ThrowDatabaseException(exception);
            }
        }
    }
}
