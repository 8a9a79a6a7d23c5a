// Stand-in for SQL Server Compact (System.Data.SqlServerCe), written over SQLite (System.Data.SQLite):
// a forward reader. A query's rows are read whole when it runs; a table-direct reader reads its
// table (in index order, within the command's range) at its first Read or Seek, and Seek moves it
// to the row the index names.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;

namespace System.Data.SqlServerCe
{
    public class SqlCeDataReader : IDataReader
    {
        internal string[] Names = new string[0];
        internal Type[] Types = new Type[0];
        internal List<object[]> Rows;
        internal int Position = -1;
        internal object[] Current;
        internal SqlCeConnection Connection;
        internal SqlCeTable Table;
        private List<string> _indexColumns;
        private string _range;
        private object[] _rangeValues;
        private bool _closed;

        internal SqlCeDataReader()
        {
        }

        internal void OpenQuery(SQLiteCommand command)
        {
            try
            {
                using (var reader = command.ExecuteReader())
                {
                    Names = Enumerable.Range(0, reader.FieldCount).Select(reader.GetName).ToArray();
                    Types = Enumerable.Range(0, reader.FieldCount).Select(i => SqlCeTable.ClrType(reader.GetDataTypeName(i))).ToArray();
                    Rows = new List<object[]>();
                    while (reader.Read())
                    {
                        var row = new object[Names.Length];
                        for (int i = 0; i < row.Length; i++)
                        {
                            row[i] = SqlCeTable.ToClr(RawValue(reader, i), Types[i]);
                        }
                        Rows.Add(row);
                    }
                    RecordsAffected = reader.RecordsAffected;
                }
            }
            catch (SQLiteException exception)
            {
                throw SqlCeException.From(exception);
            }
        }

        internal void OpenTable(SqlCeConnection connection, SqlCeTable table, List<string> indexColumns, KeyValuePair<string, object[]> range)
        {
            Connection = connection;
            Table = table;
            Names = table.Columns.Select(c => c.Name).ToArray();
            Types = table.Columns.Select(c => c.Type).ToArray();
            _indexColumns = indexColumns;
            _range = range.Key;
            _rangeValues = range.Value;
            RecordsAffected = -1;
        }

        private static object RawValue(SQLiteDataReader reader, int ordinal)
        {
            try
            {
                return reader.GetValue(ordinal);
            }
            catch (FormatException)
            {
                return reader.GetString(ordinal);
            }
            catch (InvalidCastException)
            {
                return reader.GetString(ordinal);
            }
        }

        private string OrderBy(bool descending)
        {
            var direction = descending ? " DESC" : string.Empty;
            return " ORDER BY " + string.Join(", ", _indexColumns.Select(SqlCeTable.Quote).Concat(new[] { "rowid" }).Select(c => c + direction));
        }

        private string Where(string extra)
        {
            var conditions = new[] { _range, extra }.Where(c => !string.IsNullOrEmpty(c)).ToArray();
            return conditions.Length == 0 ? string.Empty : " WHERE " + string.Join(" AND ", conditions);
        }

        private SQLiteCommand TableCommand(string select, string extra, object[] extraValues)
        {
            var command = Connection.Inner.CreateCommand();
            command.CommandText = select + " FROM " + SqlCeTable.Quote(Table.Name) + Where(extra);
            foreach (var value in _rangeValues.Concat(extraValues ?? new object[0]))
            {
                command.Parameters.Add(new SQLiteParameter { Value = SqlCeTable.ToStorage(value) });
            }
            return command;
        }

        internal string SelectColumns
        {
            get { return "SELECT " + string.Join(", ", Names.Select(SqlCeTable.Quote)) + ", rowid"; }
        }

        private void EnsureLoaded()
        {
            if (Rows != null || Table == null)
            {
                return;
            }
            Rows = new List<object[]>();
            try
            {
                using (var command = TableCommand(SelectColumns, null, null))
                {
                    command.CommandText += OrderBy(false);
                    using (var reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            Rows.Add(ReadTableRow(reader));
                        }
                    }
                }
            }
            catch (SQLiteException exception)
            {
                throw SqlCeException.From(exception);
            }
        }

        internal object[] ReadTableRow(SQLiteDataReader reader)
        {
            var row = new object[Names.Length + 1];
            for (int i = 0; i < Names.Length; i++)
            {
                row[i] = SqlCeTable.ToClr(RawValue(reader, i), Types[i]);
            }
            row[Names.Length] = reader.GetInt64(Names.Length);
            return row;
        }

        /// <summary>
        /// Places the reader so that the next Read returns the row the index values name; returns
        /// whether such a row exists. Without one, FirstEqual leaves the reader before the next
        /// row in index order.
        /// </summary>
        public bool Seek(DbSeekOptions dbSeekOptions, params object[] index)
        {
            if (Table == null || _indexColumns.Count == 0)
            {
                throw new InvalidOperationException("Seek needs a table-direct command with an index.");
            }
            EnsureLoaded();
            var key = SqlCeCommand.RowValue(_indexColumns, index.Length);
            var values = SqlCeCommand.Placeholders(index.Length);
            string comparison;
            bool descending = false;
            switch (dbSeekOptions)
            {
                case DbSeekOptions.LastEqual: comparison = " = "; descending = true; break;
                case DbSeekOptions.AfterEqual: comparison = " >= "; break;
                case DbSeekOptions.After: comparison = " > "; break;
                case DbSeekOptions.BeforeEqual: comparison = " <= "; descending = true; break;
                case DbSeekOptions.Before: comparison = " < "; descending = true; break;
                default: comparison = " = "; break;
            }
            var rowId = FindRowId(key + comparison + values, index, descending);
            var found = rowId != null;
            if (rowId == null && dbSeekOptions == DbSeekOptions.FirstEqual)
            {
                rowId = FindRowId(key + " > " + values, index, false);
            }
            var position = rowId == null ? Rows.Count : Rows.FindIndex(r => (long)r[Names.Length] == rowId.Value);
            if (position < 0)
            {
                // The table changed since it was read: read it again.
                Rows = null;
                EnsureLoaded();
                position = Rows.FindIndex(r => (long)r[Names.Length] == rowId.Value);
            }
            Position = position - 1;
            Current = null;
            return found;
        }

        private long? FindRowId(string condition, object[] index, bool descending)
        {
            try
            {
                using (var command = TableCommand("SELECT rowid", condition, index))
                {
                    command.CommandText += OrderBy(descending) + " LIMIT 1";
                    var result = command.ExecuteScalar();
                    return result == null || result is DBNull ? (long?)null : Convert.ToInt64(result);
                }
            }
            catch (SQLiteException exception)
            {
                throw SqlCeException.From(exception);
            }
        }

        public virtual bool Read()
        {
            EnsureLoaded();
            if (Position + 1 >= Rows.Count)
            {
                Position = Rows.Count;
                Current = null;
                return false;
            }
            Position++;
            Current = Rows[Position];
            return true;
        }

        public bool HasRows
        {
            get
            {
                EnsureLoaded();
                return Rows.Count > 0;
            }
        }

        protected internal virtual object ValueAt(int ordinal)
        {
            if (Current == null)
            {
                throw new InvalidOperationException("No data exists for the row/column.");
            }
            if (ordinal < 0 || ordinal >= Names.Length)
            {
                throw new IndexOutOfRangeException("The ordinal is out of range: " + ordinal);
            }
            return Current[ordinal];
        }

        public object this[int ordinal]
        {
            get { return GetValue(ordinal); }
        }

        public object this[string name]
        {
            get { return GetValue(GetOrdinal(name)); }
        }

        public int FieldCount
        {
            get { return Names.Length; }
        }

        public int Depth
        {
            get { return 0; }
        }

        public bool IsClosed
        {
            get { return _closed; }
        }

        public int RecordsAffected { get; private set; }

        public void Close()
        {
            // Close only sets the flag, and Read, the getters and Seek keep working afterwards in
            // this stub, unlike SQL Server Compact, whose reader throws InvalidOperationException
            // once it is closed.
            _closed = true;
        }

        public void Dispose()
        {
            Close();
        }

        public bool NextResult()
        {
            return false;
        }

        public DataTable GetSchemaTable()
        {
            // The schema table has only the ColumnName, ColumnOrdinal and DataType columns here,
            // whereas SQL Server Compact fills many more, such as ColumnSize, AllowDBNull, IsKey
            // and BaseTableName, so code that reads those columns finds them missing.
            var table = new DataTable("SchemaTable");
            table.Columns.Add("ColumnName", typeof(string));
            table.Columns.Add("ColumnOrdinal", typeof(int));
            table.Columns.Add("DataType", typeof(Type));
            for (int i = 0; i < Names.Length; i++)
            {
                table.Rows.Add(Names[i], i, GetFieldType(i));
            }
            return table;
        }

        public string GetName(int i)
        {
            return Names[i];
        }

        public string GetDataTypeName(int i)
        {
            // A query reader returns the CLR type's name here, such as Int32, where SQL Server
            // Compact returns the provider's own type name, such as int or nvarchar.
            return Table != null ? Table.Columns[i].DeclaredType : GetFieldType(i).Name;
        }

        public Type GetFieldType(int i)
        {
            if (Types[i] != null)
            {
                return Types[i];
            }
            var value = Current != null ? Current[i] : null;
            return value == null || value is DBNull ? typeof(object) : value.GetType();
        }

        public object GetValue(int i)
        {
            return ValueAt(i);
        }

        public int GetValues(object[] values)
        {
            var count = Math.Min(values.Length, Names.Length);
            for (int i = 0; i < count; i++)
            {
                values[i] = ValueAt(i);
            }
            return count;
        }

        public int GetOrdinal(string name)
        {
            for (int i = 0; i < Names.Length; i++)
            {
                if (string.Equals(Names[i], name, StringComparison.OrdinalIgnoreCase))
                {
                    return i;
                }
            }
            throw new IndexOutOfRangeException(name);
        }

        public bool GetBoolean(int i) { return (bool)SqlCeTable.ToClr(NotNull(i), typeof(bool)); }
        public byte GetByte(int i) { return (byte)SqlCeTable.ToClr(NotNull(i), typeof(byte)); }
        public char GetChar(int i) { return Convert.ToString(NotNull(i))[0]; }
        public Guid GetGuid(int i) { return (Guid)SqlCeTable.ToClr(NotNull(i), typeof(Guid)); }
        public short GetInt16(int i) { return (short)SqlCeTable.ToClr(NotNull(i), typeof(short)); }
        public int GetInt32(int i) { return (int)SqlCeTable.ToClr(NotNull(i), typeof(int)); }
        public long GetInt64(int i) { return (long)SqlCeTable.ToClr(NotNull(i), typeof(long)); }
        public float GetFloat(int i) { return (float)SqlCeTable.ToClr(NotNull(i), typeof(float)); }
        public double GetDouble(int i) { return (double)SqlCeTable.ToClr(NotNull(i), typeof(double)); }
        public decimal GetDecimal(int i) { return (decimal)SqlCeTable.ToClr(NotNull(i), typeof(decimal)); }
        public DateTime GetDateTime(int i) { return (DateTime)SqlCeTable.ToClr(NotNull(i), typeof(DateTime)); }
        public string GetString(int i) { return (string)SqlCeTable.ToClr(NotNull(i), typeof(string)); }

        public bool IsDBNull(int i)
        {
            return ValueAt(i) is DBNull;
        }

        public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length)
        {
            return SqlCeTable.CopyPart((byte[])SqlCeTable.ToClr(NotNull(i), typeof(byte[])), fieldOffset, buffer, bufferoffset, length);
        }

        public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length)
        {
            return SqlCeTable.CopyPart(GetString(i).ToCharArray(), fieldoffset, buffer, bufferoffset, length);
        }

        public IDataReader GetData(int i)
        {
            throw new NotSupportedException();
        }

        private object NotNull(int i)
        {
            var value = ValueAt(i);
            if (value is DBNull)
            {
                throw new System.Data.SqlTypes.SqlNullValueException("Data is Null. This method or property cannot be called on Null values.");
            }
            return value;
        }
    }
}
