// Stand-in for SQL Server Compact (System.Data.SqlServerCe), written over SQLite (System.Data.SQLite):
// a command. Text commands run on SQLite as written (DDL that SQLite lacks is translated first);
// table-direct commands read a table in the order of an index, limited by SetRange, and give
// seekable readers and updatable result sets.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;

namespace System.Data.SqlServerCe
{
    public sealed class SqlCeCommand : IDisposable
    {
        private readonly SqlCeParameterCollection _parameters = new SqlCeParameterCollection();
        private DbRangeOptions _rangeOptions;
        private object[] _rangeStart;
        private object[] _rangeEnd;

        public SqlCeCommand()
        {
            CommandType = CommandType.Text;
        }

        public SqlCeCommand(string commandText) : this()
        {
            CommandText = commandText;
        }

        public SqlCeCommand(string commandText, SqlCeConnection connection) : this(commandText)
        {
            Connection = connection;
        }

        public string CommandText { get; set; }

        public CommandType CommandType { get; set; }

        public int CommandTimeout { get; set; }

        public SqlCeConnection Connection { get; set; }

        public SqlCeTransaction Transaction { get; set; }

        /// <summary>
        /// The index a table-direct command reads in; null reads in table order.
        /// </summary>
        public string IndexName { get; set; }

        public SqlCeParameterCollection Parameters
        {
            get { return _parameters; }
        }

        /// <summary>
        /// Limits a table-direct command to the rows whose index columns lie in the given range;
        /// with <see cref="DbRangeOptions.Match"/> to the rows whose leading index columns equal
        /// <paramref name="startData"/>.
        /// </summary>
        public void SetRange(DbRangeOptions dbRangeOptions, object[] startData, object[] endData)
        {
            if (CommandType != CommandType.TableDirect || string.IsNullOrEmpty(IndexName))
            {
                throw new InvalidOperationException("SetRange needs a table-direct command with an index.");
            }
            _rangeOptions = dbRangeOptions;
            _rangeStart = startData;
            _rangeEnd = endData;
        }

        /// <summary>
        /// Does nothing in this stub, while SqlCeCommand.Prepare in SQL Server Compact creates a
        /// prepared version of the command on the data source.
        /// </summary>
        public void Prepare()
        {
        }

        public void Cancel()
        {
        }

        /// <summary>
        /// Releases nothing in this stub; the SQLite commands it creates are disposed where they
        /// are used.
        /// </summary>
        public void Dispose()
        {
        }

        public int ExecuteNonQuery()
        {
            var connection = OpenConnection();
            if (CommandType == CommandType.TableDirect)
            {
                throw new InvalidOperationException("ExecuteNonQuery is not supported for table-direct commands.");
            }
            int result;
            if (_parameters.Count == 0 && SqlCeDdl.TryExecute(connection, CommandText ?? string.Empty, out result))
            {
                return result;
            }
            using (var command = CreateTextCommand(connection))
            {
                try
                {
                    return command.ExecuteNonQuery();
                }
                catch (SQLiteException exception)
                {
                    throw SqlCeException.From(exception);
                }
            }
        }

        public object ExecuteScalar()
        {
            using (var reader = ExecuteReader())
            {
                return reader.Read() ? reader.GetValue(0) : null;
            }
        }

        public SqlCeDataReader ExecuteReader()
        {
            return ExecuteReader(CommandBehavior.Default);
        }

        /// <summary>
        /// The behavior argument is ignored in this stub, so CommandBehavior.CloseConnection, for
        /// example, does not close the connection when the reader is closed, as it does in ADO.NET
        /// providers.
        /// </summary>
        public SqlCeDataReader ExecuteReader(CommandBehavior behavior)
        {
            var reader = new SqlCeDataReader();
            Fill(reader);
            return reader;
        }

        public SqlCeResultSet ExecuteResultSet(ResultSetOptions options)
        {
            var resultSet = new SqlCeResultSet(options);
            Fill(resultSet);
            return resultSet;
        }

        /// <summary>
        /// The options argument is ignored in this stub, and the given result set is filled with
        /// the options it was created with.
        /// </summary>
        public SqlCeResultSet ExecuteResultSet(ResultSetOptions options, SqlCeResultSet resultSet)
        {
            Fill(resultSet);
            return resultSet;
        }

        private void Fill(SqlCeDataReader reader)
        {
            var connection = OpenConnection();
            if (CommandType == CommandType.TableDirect)
            {
                var table = SqlCeTable.Load(connection, CommandText);
                var indexColumns = string.IsNullOrEmpty(IndexName) ? new List<string>() : table.GetIndexColumns(connection, IndexName).ToList();
                reader.OpenTable(connection, table, indexColumns, BuildRange(indexColumns));
            }
            else
            {
                using (var command = CreateTextCommand(connection))
                {
                    reader.OpenQuery(command);
                }
            }
        }

        /// <summary>
        /// The WHERE condition of the range set on this command, with its parameter values.
        /// </summary>
        private KeyValuePair<string, object[]> BuildRange(IList<string> indexColumns)
        {
            if (_rangeStart == null && _rangeEnd == null)
            {
                return new KeyValuePair<string, object[]>(null, new object[0]);
            }
            var conditions = new List<string>();
            var values = new List<object>();
            if ((_rangeOptions & DbRangeOptions.Match) != 0 || (_rangeOptions & DbRangeOptions.Prefix) != 0)
            {
                for (int i = 0; i < _rangeStart.Length; i++)
                {
                    if (_rangeStart[i] == null || _rangeStart[i] is DBNull)
                    {
                        conditions.Add(SqlCeTable.Quote(indexColumns[i]) + " IS NULL");
                    }
                    else
                    {
                        conditions.Add(SqlCeTable.Quote(indexColumns[i]) + " = ?");
                        values.Add(_rangeStart[i]);
                    }
                }
            }
            else
            {
                if (_rangeStart != null)
                {
                    conditions.Add(RowValue(indexColumns, _rangeStart.Length) + ((_rangeOptions & DbRangeOptions.ExclusiveStart) != 0 ? " > " : " >= ") + Placeholders(_rangeStart.Length));
                    values.AddRange(_rangeStart);
                }
                if (_rangeEnd != null)
                {
                    conditions.Add(RowValue(indexColumns, _rangeEnd.Length) + ((_rangeOptions & DbRangeOptions.ExclusiveEnd) != 0 ? " < " : " <= ") + Placeholders(_rangeEnd.Length));
                    values.AddRange(_rangeEnd);
                }
            }
            if ((_rangeOptions & DbRangeOptions.ExcludeNulls) != 0)
            {
                conditions.AddRange(indexColumns.Select(c => SqlCeTable.Quote(c) + " IS NOT NULL"));
            }
            return new KeyValuePair<string, object[]>(string.Join(" AND ", conditions), values.ToArray());
        }

        internal static string RowValue(IList<string> columns, int count)
        {
            return "(" + string.Join(", ", columns.Take(count).Select(SqlCeTable.Quote)) + ")";
        }

        internal static string Placeholders(int count)
        {
            return "(" + string.Join(", ", Enumerable.Repeat("?", count)) + ")";
        }

        private SQLiteCommand CreateTextCommand(SqlCeConnection connection)
        {
            var command = connection.Inner.CreateCommand();
            command.CommandText = CommandText;
            foreach (SqlCeParameter parameter in _parameters)
            {
                var name = parameter.ParameterName;
                if (!string.IsNullOrEmpty(name) && name[0] != '@' && name[0] != ':' && name[0] != '$')
                {
                    name = "@" + name;
                }
                command.Parameters.AddWithValue(name, SqlCeTable.ToStorage(parameter.Value));
            }
            return command;
        }

        private SqlCeConnection OpenConnection()
        {
            if (Connection == null || Connection.State != ConnectionState.Open)
            {
                throw new InvalidOperationException("The command needs an open connection.");
            }
            if (string.IsNullOrEmpty(CommandText))
            {
                throw new InvalidOperationException("The command text has not been set.");
            }
            return Connection;
        }
    }

    public sealed class SqlCeParameter
    {
        public SqlCeParameter()
        {
        }

        public SqlCeParameter(string parameterName, object value)
        {
            ParameterName = parameterName;
            Value = value;
        }

        public SqlCeParameter(string parameterName, SqlDbType dbType)
        {
            ParameterName = parameterName;
            SqlDbType = dbType;
        }

        public string ParameterName { get; set; }

        public object Value { get; set; }

        public SqlDbType SqlDbType { get; set; }

        public DbType DbType { get; set; }
    }

    public sealed class SqlCeParameterCollection : IEnumerable
    {
        private readonly List<SqlCeParameter> _items = new List<SqlCeParameter>();

        public int Count
        {
            get { return _items.Count; }
        }

        public SqlCeParameter this[int index]
        {
            get { return _items[index]; }
        }

        public SqlCeParameter this[string parameterName]
        {
            get { return _items.First(p => p.ParameterName == parameterName); }
        }

        public SqlCeParameter Add(SqlCeParameter parameter)
        {
            _items.Add(parameter);
            return parameter;
        }

        public SqlCeParameter Add(string parameterName, object value)
        {
            return Add(new SqlCeParameter(parameterName, value));
        }

        public SqlCeParameter Add(string parameterName, SqlDbType dbType)
        {
            return Add(new SqlCeParameter(parameterName, dbType));
        }

        public SqlCeParameter AddWithValue(string parameterName, object value)
        {
            return Add(new SqlCeParameter(parameterName, value));
        }

        public void Clear()
        {
            _items.Clear();
        }

        public IEnumerator GetEnumerator()
        {
            return _items.GetEnumerator();
        }
    }
}
