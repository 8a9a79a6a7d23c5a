// Stand-in for SQL Server Compact (System.Data.SqlServerCe), written over SQLite (System.Data.SQLite):
// the engine that creates, compacts and checks database files.
using System;
using System.Data.SQLite;
using System.IO;

namespace System.Data.SqlServerCe
{
    public sealed class SqlCeEngine : IDisposable
    {
        public SqlCeEngine()
        {
        }

        public SqlCeEngine(string connectionString)
        {
            LocalConnectionString = connectionString;
        }

        public string LocalConnectionString { get; set; }

        private string FileName
        {
            get { return SqlCeConnection.ReadSetting(LocalConnectionString, "Data Source"); }
        }

        /// <summary>
        /// Creates an empty database file; fails when the file exists or its folder does not.
        /// </summary>
        public void CreateDatabase()
        {
            var fileName = FileName;
            if (string.IsNullOrEmpty(fileName))
            {
                throw new SqlCeException("The database file name is not valid.", 25010);
            }
            if (File.Exists(fileName))
            {
                throw new SqlCeException("The database file already exists. [ " + fileName + " ]", SqlCeException.FileAlreadyExists);
            }
            var directory = Path.GetDirectoryName(Path.GetFullPath(fileName));
            if (!Directory.Exists(directory))
            {
                throw new SqlCeException("The path is not valid. Check the directory for the database. [ Path = " + fileName + " ]", SqlCeException.InvalidPath);
            }
            Run(fileName, "PRAGMA user_version = 0; CREATE TABLE sqlce_created (x INTEGER); DROP TABLE sqlce_created;", false);
        }

        public void Compact(string connectionString)
        {
            // The connectionString argument is ignored, and the file named by
            // LocalConnectionString is always vacuumed in place, whereas SQL Server Compact
            // compacts into the database that argument names when it is given.
            Run(FileName, "VACUUM;", true);
        }

        public void Shrink()
        {
            Run(FileName, "VACUUM;", true);
        }

        public bool Verify()
        {
            using (var connection = new SQLiteConnection(SqlCeConnection.OpenString(FileName, true)))
            {
                connection.Open();
                using (var command = connection.CreateCommand())
                {
                    command.CommandText = "PRAGMA integrity_check;";
                    return string.Equals(command.ExecuteScalar() as string, "ok", StringComparison.OrdinalIgnoreCase);
                }
            }
        }

        public void Dispose()
        {
        }

        private static void Run(string fileName, string sql, bool mustExist)
        {
            if (mustExist && !File.Exists(fileName))
            {
                throw SqlCeException.FileMissing(fileName);
            }
            try
            {
                using (var connection = new SQLiteConnection(SqlCeConnection.OpenString(fileName, mustExist)))
                {
                    connection.Open();
                    using (var command = connection.CreateCommand())
                    {
                        command.CommandText = sql;
                        command.ExecuteNonQuery();
                    }
                }
            }
            catch (SQLiteException exception)
            {
                throw SqlCeException.From(exception);
            }
        }
    }
}
