// Stand-in for SQL Server Compact (System.Data.SqlServerCe), written over SQLite (System.Data.SQLite):
// table metadata, SQL Server Compact column types, and the translation of the SQL Server Compact
// DDL that SQLite does not take (constraints added by ALTER TABLE, IDENTITY, SET IDENTITY_INSERT,
// DROP INDEX table.index). DML is passed on as written.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace System.Data.SqlServerCe
{
    internal sealed class SqlCeColumn
    {
        public string Name;
        public string DeclaredType;
        public Type Type;
        public string DefaultValue;
        public bool IsIdentity;
        public long IdentitySeed = 1;
    }

    internal sealed class SqlCeTable
    {
        public string Name;
        public List<SqlCeColumn> Columns = new List<SqlCeColumn>();
        public List<string> PrimaryKey = new List<string>();

        public int GetOrdinal(string name)
        {
            for (int i = 0; i < Columns.Count; i++)
            {
                if (string.Equals(Columns[i].Name, name, StringComparison.OrdinalIgnoreCase))
                {
                    return i;
                }
            }
            return -1;
        }

        public static SqlCeTable Load(SqlCeConnection connection, string tableName)
        {
            var table = new SqlCeTable();
            using (var command = connection.Inner.CreateCommand())
            {
                command.CommandText = "SELECT name FROM sqlite_master WHERE type = 'table' AND name = @name COLLATE NOCASE;";
                command.Parameters.AddWithValue("@name", tableName);
                table.Name = command.ExecuteScalar() as string;
            }
            if (table.Name == null)
            {
                throw new SqlCeException("The specified table does not exist. [ " + tableName + " ]", 0, SqlCeException.NoSuchTable, null);
            }
            var keys = new SortedDictionary<long, string>();
            using (var command = connection.Inner.CreateCommand())
            {
                command.CommandText = "PRAGMA table_info(" + Quote(table.Name) + ");";
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var declared = reader.IsDBNull(2) ? string.Empty : reader.GetString(2);
                        var column = new SqlCeColumn
                        {
                            Name = reader.GetString(1),
                            DeclaredType = declared,
                            Type = ClrType(declared),
                            DefaultValue = reader.IsDBNull(4) ? null : Convert.ToString(reader.GetValue(4), CultureInfo.InvariantCulture),
                        };
                        var identity = Regex.Match(declared, @"\bIDENTITY\b\s*(\(\s*(-?\d+))?", RegexOptions.IgnoreCase);
                        if (identity.Success)
                        {
                            column.IsIdentity = true;
                            if (identity.Groups[2].Success)
                            {
                                column.IdentitySeed = long.Parse(identity.Groups[2].Value, CultureInfo.InvariantCulture);
                            }
                        }
                        table.Columns.Add(column);
                        var pk = Convert.ToInt64(reader.GetValue(5));
                        if (pk > 0)
                        {
                            keys[pk] = column.Name;
                        }
                    }
                }
            }
            table.PrimaryKey.AddRange(keys.Values);
            return table;
        }

        /// <summary>
        /// The columns of a named index of the table: a SQLite index of that name, or for a name
        /// starting with PK the table's declared primary key.
        /// </summary>
        public IList<string> GetIndexColumns(SqlCeConnection connection, string indexName)
        {
            var columns = new List<string>();
            using (var command = connection.Inner.CreateCommand())
            {
                command.CommandText = "SELECT name FROM sqlite_master WHERE type = 'index' AND name = @name COLLATE NOCASE AND tbl_name = @table COLLATE NOCASE;";
                command.Parameters.AddWithValue("@name", indexName);
                command.Parameters.AddWithValue("@table", Name);
                var found = command.ExecuteScalar() as string;
                if (found != null)
                {
                    command.Parameters.Clear();
                    command.CommandText = "PRAGMA index_info(" + Quote(found) + ");";
                    using (var reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            columns.Add(reader.GetString(2));
                        }
                    }
                    return columns;
                }
            }
            if (indexName.StartsWith("PK", StringComparison.OrdinalIgnoreCase) && PrimaryKey.Count > 0)
            {
                return PrimaryKey;
            }
            throw new SqlCeException("The specified index does not exist. [ " + indexName + " ]", SqlCeException.UnknownIndex);
        }

        public static string Quote(string identifier)
        {
            return "\"" + identifier.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// The .NET type SQL Server Compact returns for a declared column type.
        /// </summary>
        public static Type ClrType(string declaredType)
        {
            if (string.IsNullOrEmpty(declaredType))
            {
                return null;
            }
            var name = Regex.Match(declaredType, @"^\s*([A-Za-z_]+)").Groups[1].Value.ToLowerInvariant();
            switch (name)
            {
                case "int":
                case "integer":
                    return typeof(int);
                case "bigint":
                    return typeof(long);
                case "smallint":
                    return typeof(short);
                case "tinyint":
                    return typeof(byte);
                case "bit":
                    return typeof(bool);
                case "float":
                case "double":
                    return typeof(double);
                case "real":
                    return typeof(float);
                case "money":
                case "numeric":
                case "decimal":
                    return typeof(decimal);
                case "datetime":
                    return typeof(DateTime);
                case "uniqueidentifier":
                    return typeof(Guid);
                case "image":
                case "varbinary":
                case "binary":
                case "rowversion":
                case "blob":
                    return typeof(byte[]);
                case "nvarchar":
                case "nchar":
                case "ntext":
                case "varchar":
                case "char":
                case "text":
                    return typeof(string);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Turns a value read from SQLite into the type SQL Server Compact gives the column.
        /// </summary>
        public static object ToClr(object value, Type type)
        {
            if (value == null || value is DBNull)
            {
                return DBNull.Value;
            }
            if (type == null)
            {
                if (value is long && (long)value >= int.MinValue && (long)value <= int.MaxValue)
                {
                    return (int)(long)value;
                }
                return value;
            }
            if (type.IsInstanceOfType(value))
            {
                return value;
            }
            if (type == typeof(Guid))
            {
                var bytes = value as byte[];
                return bytes != null ? new Guid(bytes) : new Guid(Convert.ToString(value, CultureInfo.InvariantCulture));
            }
            if (type == typeof(DateTime))
            {
                var text = value as string;
                return text != null ? DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.None) : Convert.ToDateTime(value, CultureInfo.InvariantCulture);
            }
            if (type == typeof(byte[]))
            {
                var text = value as string;
                return text != null ? Encoding.UTF8.GetBytes(text) : value;
            }
            if (type == typeof(string))
            {
                return Convert.ToString(value, CultureInfo.InvariantCulture);
            }
            if (type == typeof(bool))
            {
                return Convert.ToInt64(value, CultureInfo.InvariantCulture) != 0;
            }
            return Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Copies part of a binary or text value as IDataRecord.GetBytes and GetChars do; without
        /// a buffer, gives the whole length.
        /// </summary>
        public static long CopyPart<T>(T[] data, long offset, T[] buffer, int bufferOffset, int length)
        {
            if (buffer == null)
            {
                return data.Length;
            }
            var count = (int)Math.Max(0, Math.Min(length, data.Length - offset));
            Array.Copy(data, offset, buffer, bufferOffset, count);
            return count;
        }

        /// <summary>
        /// Turns a value into one that SQLite binds the way this stand-in reads it back.
        /// </summary>
        public static object ToStorage(object value)
        {
            if (value == null)
            {
                return DBNull.Value;
            }
            if (value is Enum)
            {
                return Convert.ChangeType(value, Enum.GetUnderlyingType(value.GetType()), CultureInfo.InvariantCulture);
            }
            if (value is char)
            {
                return value.ToString();
            }
            if (value is char[])
            {
                return new string((char[])value);
            }
            if (value is float)
            {
                return (double)(float)value;
            }
            return value;
        }
    }

    /// <summary>
    /// Rewrites SQL Server Compact DDL for SQLite.
    /// </summary>
    internal static class SqlCeDdl
    {
        private const string Name = @"(?:\[[^\]]+\]|""[^""]+""|[A-Za-z_][\w]*)";

        private static readonly Regex AddKey = new Regex(@"^\s*ALTER\s+TABLE\s+(?<t>" + Name + @")\s+ADD\s+CONSTRAINT\s+(?<n>" + Name + @")\s+(?:PRIMARY\s+KEY|UNIQUE)(?:\s+(?:NONCLUSTERED|CLUSTERED))?\s*\((?<c>[^)]*)\)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex AddForeignKey = new Regex(@"^\s*ALTER\s+TABLE\s+(?<t>" + Name + @")\s+ADD\s+(?<fk>CONSTRAINT\s+(?<n>" + Name + @")\s+FOREIGN\s+KEY.*?)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex DropConstraint = new Regex(@"^\s*ALTER\s+TABLE\s+(?<t>" + Name + @")\s+DROP\s+CONSTRAINT\s+(?<n>" + Name + @")\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex DropIndex = new Regex(@"^\s*DROP\s+INDEX\s+(?<t>" + Name + @")\s*\.\s*(?<n>" + Name + @")\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex IdentityInsert = new Regex(@"^\s*SET\s+IDENTITY_INSERT\s+(?<t>" + Name + @")\s+(?<v>ON|OFF)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex CreateTable = new Regex(@"^\s*CREATE\s+TABLE\s+(?<t>" + Name + @")\s*\((?<body>.*)\)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex AddColumn = new Regex(@"^\s*ALTER\s+TABLE\s+(?<t>" + Name + @")\s+ADD\s+(?!CONSTRAINT\b)(?:COLUMN\s+)?(?<def>.*?)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);

        /// <summary>
        /// Runs a statement that SQLite cannot take as written; returns false for any other
        /// statement, which the caller then runs unchanged.
        /// </summary>
        public static bool TryExecute(SqlCeConnection connection, string sql, out int result)
        {
            result = 0;
            Match match;
            if ((match = IdentityInsert.Match(sql)).Success)
            {
                connection.SetIdentityInsert(Unquote(match.Groups["t"].Value), match.Groups["v"].Value.Equals("ON", StringComparison.OrdinalIgnoreCase));
                return true;
            }
            if ((match = AddKey.Match(sql)).Success)
            {
                // A primary key or unique constraint becomes a plain SQLite unique index, which
                // lets any number of rows hold NULL in those columns. SQL Server Compact refuses
                // NULL in primary key columns and, under a unique constraint, treats NULLs as
                // equal, so it allows only one row with NULL. The same holds for the constraints
                // that CREATE TABLE turns into indexes below.
                connection.Execute("CREATE UNIQUE INDEX " + match.Groups["n"].Value + " ON " + match.Groups["t"].Value + " (" + match.Groups["c"].Value + ");");
                return true;
            }
            if ((match = AddForeignKey.Match(sql)).Success)
            {
                var table = Unquote(match.Groups["t"].Value);
                var definition = GetTableSql(connection, table);
                var end = definition.LastIndexOf(')');
                RewriteTableSql(connection, table, definition.Substring(0, end) + ", " + match.Groups["fk"].Value + definition.Substring(end));
                return true;
            }
            if ((match = DropConstraint.Match(sql)).Success)
            {
                var table = Unquote(match.Groups["t"].Value);
                var name = Unquote(match.Groups["n"].Value);
                if (IndexExists(connection, name))
                {
                    connection.Execute("DROP INDEX " + SqlCeTable.Quote(name) + ";");
                    return true;
                }
                var definition = GetTableSql(connection, table);
                var constraint = new Regex(@",\s*CONSTRAINT\s+(?:\[" + Regex.Escape(name) + @"\]|""" + Regex.Escape(name) + @"""|" + Regex.Escape(name) + @")\s+FOREIGN\s+KEY\s*\([^)]*\)\s*REFERENCES\s+" + Name + @"\s*\([^)]*\)(?:\s+ON\s+(?:DELETE|UPDATE)\s+(?:CASCADE|NO\s+ACTION|SET\s+NULL|SET\s+DEFAULT|RESTRICT))*", RegexOptions.IgnoreCase);
                if (!constraint.IsMatch(definition))
                {
                    throw new SqlCeException("The constraint does not exist. [ " + name + " ]", SqlCeException.ParseError);
                }
                RewriteTableSql(connection, table, constraint.Replace(definition, string.Empty, 1));
                return true;
            }
            if ((match = DropIndex.Match(sql)).Success)
            {
                connection.Execute("DROP INDEX " + match.Groups["n"].Value + ";");
                return true;
            }
            if ((match = CreateTable.Match(sql)).Success)
            {
                var parts = SplitTopLevel(match.Groups["body"].Value);
                var indexes = new List<string>();
                var columns = new List<string>();
                foreach (var part in parts)
                {
                    var key = Regex.Match(part, @"^\s*CONSTRAINT\s+(?<n>" + Name + @")\s+(?:PRIMARY\s+KEY|UNIQUE)(?:\s+(?:NONCLUSTERED|CLUSTERED))?\s*\((?<c>[^)]*)\)\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                    if (key.Success)
                    {
                        indexes.Add("CREATE UNIQUE INDEX " + key.Groups["n"].Value + " ON " + match.Groups["t"].Value + " (" + key.Groups["c"].Value + ");");
                    }
                    else
                    {
                        columns.Add(TranslateColumn(part));
                    }
                }
                connection.Execute("CREATE TABLE " + match.Groups["t"].Value + " (" + string.Join(", ", columns) + ");");
                foreach (var index in indexes)
                {
                    connection.Execute(index);
                }
                return true;
            }
            if ((match = AddColumn.Match(sql)).Success)
            {
                connection.Execute("ALTER TABLE " + match.Groups["t"].Value + " ADD COLUMN " + TranslateColumn(match.Groups["def"].Value) + ";");
                return true;
            }
            return false;
        }

        /// <summary>
        /// Keeps IDENTITY in the declared type (SQLite takes several words as a type name) so the
        /// stand-in can number new rows, drops what SQLite does not know, and compares text
        /// without regard to case as SQL Server Compact does by default.
        /// </summary>
        private static string TranslateColumn(string definition)
        {
            var match = Regex.Match(definition, @"^\s*(?<n>" + Name + @")\s+(?<type>[A-Za-z_]+(?:\s*\([^)]*\))?)(?<rest>.*)$", RegexOptions.Singleline);
            if (!match.Success || Regex.IsMatch(definition, @"^\s*(CONSTRAINT|PRIMARY|FOREIGN|UNIQUE|CHECK)\b", RegexOptions.IgnoreCase))
            {
                return definition.Trim();
            }
            var type = match.Groups["type"].Value;
            var rest = match.Groups["rest"].Value;
            var identity = Regex.Match(rest, @"\bIDENTITY\b(\s*\([^)]*\))?", RegexOptions.IgnoreCase);
            if (identity.Success)
            {
                rest = rest.Remove(identity.Index, identity.Length);
                type += " " + identity.Value.Trim();
            }
            rest = Regex.Replace(rest, @"\bROWGUIDCOL\b", string.Empty, RegexOptions.IgnoreCase);
            // getdate() becomes CURRENT_TIMESTAMP, which SQLite fills with UTC time as text such
            // as 'YYYY-MM-DD HH:MM:SS'. In SQL Server Compact, getdate() gives local time, so
            // defaults made this way differ from it by the machine's UTC offset.
            rest = Regex.Replace(rest, @"\(\s*getdate\s*\(\s*\)\s*\)|\bgetdate\s*\(\s*\)", "(CURRENT_TIMESTAMP)", RegexOptions.IgnoreCase);
            rest = Regex.Replace(rest, @"\bNONCLUSTERED\b|\bCLUSTERED\b", string.Empty, RegexOptions.IgnoreCase);
            // SQLite's NOCASE folds only the ASCII letters A to Z. Unlike SQL Server Compact's
            // default case-insensitive collation, it still compares accented and other non-ASCII
            // letters with regard to case.
            var collate = Regex.IsMatch(type, @"^n?(var)?char|^n?text", RegexOptions.IgnoreCase) && rest.IndexOf("COLLATE", StringComparison.OrdinalIgnoreCase) < 0
                ? " COLLATE NOCASE" : string.Empty;
            return (match.Groups["n"].Value + " " + type + collate + " " + rest.Trim()).Trim();
        }

        private static List<string> SplitTopLevel(string body)
        {
            var parts = new List<string>();
            int depth = 0, start = 0;
            for (int i = 0; i < body.Length; i++)
            {
                var c = body[i];
                if (c == '(') depth++;
                else if (c == ')') depth--;
                else if (c == ',' && depth == 0)
                {
                    parts.Add(body.Substring(start, i - start));
                    start = i + 1;
                }
            }
            parts.Add(body.Substring(start));
            return parts.Where(p => p.Trim().Length > 0).ToList();
        }

        private static string Unquote(string name)
        {
            name = name.Trim();
            if ((name.StartsWith("[") && name.EndsWith("]")) || (name.StartsWith("\"") && name.EndsWith("\"")))
            {
                return name.Substring(1, name.Length - 2);
            }
            return name;
        }

        private static bool IndexExists(SqlCeConnection connection, string name)
        {
            using (var command = connection.Inner.CreateCommand())
            {
                command.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type = 'index' AND name = @name COLLATE NOCASE;";
                command.Parameters.AddWithValue("@name", name);
                return Convert.ToInt64(command.ExecuteScalar()) > 0;
            }
        }

        private static string GetTableSql(SqlCeConnection connection, string table)
        {
            using (var command = connection.Inner.CreateCommand())
            {
                command.CommandText = "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = @name COLLATE NOCASE;";
                command.Parameters.AddWithValue("@name", table);
                var sql = command.ExecuteScalar() as string;
                if (sql == null)
                {
                    throw new SqlCeException("The specified table does not exist. [ " + table + " ]", 0, SqlCeException.NoSuchTable, null);
                }
                return sql;
            }
        }

        /// <summary>
        /// Changes a table's stored definition in place: SQLite's own way for constraints that do
        /// not change how rows are stored (here foreign keys). It runs inside any open transaction.
        /// </summary>
        private static void RewriteTableSql(SqlCeConnection connection, string table, string sql)
        {
            try
            {
                using (var command = connection.Inner.CreateCommand())
                {
                    command.CommandText = "PRAGMA schema_version;";
                    var version = Convert.ToInt64(command.ExecuteScalar());
                    command.CommandText = "PRAGMA writable_schema = ON;";
                    command.ExecuteNonQuery();
                    try
                    {
                        command.CommandText = "UPDATE sqlite_master SET sql = @sql WHERE type = 'table' AND name = @name COLLATE NOCASE;";
                        command.Parameters.AddWithValue("@sql", sql);
                        command.Parameters.AddWithValue("@name", table);
                        command.ExecuteNonQuery();
                        command.Parameters.Clear();
                        command.CommandText = "PRAGMA schema_version = " + (version + 1).ToString(CultureInfo.InvariantCulture) + ";";
                        command.ExecuteNonQuery();
                    }
                    finally
                    {
                        command.Parameters.Clear();
                        command.CommandText = "PRAGMA writable_schema = OFF;";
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
